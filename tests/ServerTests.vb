Imports System.IO
Imports System.Threading
Imports NightfireVOICE
Imports Xunit

Public Class ServerTests
    Private port As Integer = Peer.FreePort()
    Private server As New VoiceServer(port)

    <Fact>
    Public Sub FirstPacketRegistersAClientAndSendsTheUserList()
        Dim a As New Peer(port)
        ' A peer with no name is listed as Base64 of an empty name, a colon and Base64 of its id.
        Dim list As String = "users|" & Peer.Base64("") & ":" & Peer.Base64(a.Id())
        Assert.Equal(list, a.Users())
        Assert.Equal(1, server.GetClientCount())

        Assert.Equal(list, a.Users(1100)) 'the list again each second
        a.Send("users")
        ' A users command gets an answer well inside 300 ms, before the next timed list.
        Assert.Equal(list, a.Users(300))
    End Sub

    <Fact>
    Public Sub CommandsNameMoveMuteAndDisconnectAClient()
        Dim a As New Peer(port, "channel|Room")
        ' b names "room" and a names "Room", yet b is in a's list below, so both name one channel.
        Dim b As New Peer(port, "channel|room")
        a.Send("name|" & Peer.Base64("Ann"))
        a.Send("users")
        Assert.NotNull(a.Receive(Function(p) p.command.Contains(Peer.Base64("Ann") & ":" & Peer.Base64(a.Id())) AndAlso p.command.Contains(Peer.Base64(b.Id()))))

        ' While b mutes a by id, a's voice does not reach b; unmuting restores it.
        b.Send("mute|true|" & a.Id())
        a.Talk()
        Assert.Null(b.Voice())
        b.Send("mute|false|" & a.Id())
        a.Talk()
        Assert.NotNull(b.Voice())

        a.Receive(Function(p) False, 100) 'drop the lists that came before
        b.Send("channel|hall")
        a.Send("users")
        ' After b moves to hall, lists for a's channel leave b out.
        Assert.NotNull(a.Receive(Function(p) p.command.StartsWith("users") AndAlso Not p.command.Contains(Peer.Base64(b.Id()))))

        a.Send("disconnect")
        Peer.WaitFor(Function() server.GetClientCount() = 1, 300)
        Assert.Equal(1, server.GetClientCount())
    End Sub

    <Fact>
    Public Sub VoiceGoesToTheOthersInTheChannelWhileTheMixerHasSlots()
        Dim talkers As New List(Of Peer)
        ' Eight talkers fill the room's eight mixer slots; each gets the next slot, 0 to 7, as it
        ' first talks.
        For i As Integer = 0 To SoundQuality.sound_mixerchannels - 1
            talkers.Add(New Peer(port, "channel|room"))
        Next
        Dim listener As New Peer(port, "channel|room")
        Dim elsewhere As New Peer(port, "channel|hall")

        For i As Integer = 0 To talkers.Count - 1
            talkers(i).Talk()
            Dim packet As sVoicePacket_t = listener.Voice()
            Assert.Equal(CByte(i), packet.playback_channel)
        Next
        ' Talker 0 gets no voice back on its own slot.
        Assert.Null(talkers(0).Receive(Function(p) p.samples_encoded.Length > 0 AndAlso p.playback_channel = 0, 300))
        Assert.Null(elsewhere.Voice(300))

        Dim extra As New Peer(port, "channel|room")
        extra.Talk()
        Assert.Null(listener.Voice(300)) 'every slot is taken
    End Sub

    <Fact>
    Public Sub SilentClientsAndChannelsAreDroppedAndGapsReported()
        Dim output As New StringWriter
        ' Server log lines are captured from Console; Synchronized lets other threads write to it.
        Console.SetOut(TextWriter.Synchronized(output))
        Dim a As New Peer(port, "channel|room")
        Dim b As New Peer(port, "channel|room")
        Dim silent As New Peer(port)
        ' skip 2 leaves a gap of two packet numbers, which the server reports.
        a.Send("", Nothing, 2)
        Peer.WaitFor(Function() output.ToString().Contains("Packet lost"))
        Assert.Contains("Packet lost", output.ToString())

        For i As Integer = 1 To 30 'keep a and b, not the channel, alive
            a.Send("")
            b.Send("")
            Thread.Sleep(100)
        Next
        ' silent sent only its first packet and is dropped during the three seconds, leaving a and
        ' b.
        Assert.Equal(2, server.GetClientCount())
        a.Talk()
        ' With the channel dropped, a's voice reaches nobody until a names the channel again.
        Assert.Null(b.Voice())
        a.Send("channel|room")
        a.Talk()
        Assert.NotNull(b.Voice())
    End Sub

    <Fact>
    Public Sub ServerScreenShowsClientsAndTrafficEachSecond() 'port 10: as root
        Dim output As New StringWriter
        Console.SetIn(New StringReader("server" & vbLf))
        Console.SetOut(TextWriter.Synchronized(output))
        ' A background thread runs the program's entry point, so the test goes on and the thread
        ' dies with the process.
        Dim program As New Thread(Sub() GetType(VoiceServer).Assembly.EntryPoint.Invoke(Nothing, Nothing)) With {.IsBackground = True}
        program.Start()
        Peer.WaitFor(Function() output.ToString().Contains("Nightfire Voice Server"))
        Dim a As New Peer(10)
        a.Send("")
        Peer.WaitFor(Function() output.ToString().Contains("Connected:  1"), 2500)
        Assert.Contains("Connected:  1", output.ToString())
        Assert.Matches("Packets/sec\s+In :  [1-9]", output.ToString())
        ' The patterns accept a dot or a comma as decimal separator and need nonzero traffic below
        ' 1 KB/s.
        Assert.Matches("Traffic KB/s\s+In :  0[.,]\d*[1-9]", output.ToString())
    End Sub
End Class
