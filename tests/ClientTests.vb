Imports System.Threading
Imports NAudio.Wave
Imports NightfireVOICE
Imports Xunit

Public Class ClientTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own server on a fresh port.
    ''' </summary>
    Private port As Integer = Peer.FreePort()
    Private server As New VoiceServer(port)

    <Fact>
    Public Sub ClientJoinsUnderItsName()
        Dim observer As New Peer(port, "channel|")
        Using client As New VoiceClient("127.0.0.1", port, "", "Bob", 0, 0)
            ' The test waits for a user list naming Bob, which the observer gets because both are
            ' in the empty channel; the count of 2 is the two of them.
            Assert.NotNull(observer.Receive(Function(p) p.command.Contains(Peer.Base64("Bob") & ":")))
            Assert.Equal(2, server.GetClientCount())
            Assert.False(client.IsStreamActive())
        End Using
    End Sub

    <Fact>
    Public Sub ToggledStreamSendsTheMicrophoneOpusCoded()
        Dim observer As New Peer(port, "channel|")
        Using client As New VoiceClient("127.0.0.1", port, "", "Bob", 0, 0)
            Assert.Null(observer.Voice())
            client.ToggleStream()
            Assert.True(client.IsStreamActive())
            Dim packet As sVoicePacket_t = observer.Voice()
            Assert.Equal(SoundQuality.sound_framesamples * 2, New OpusCodec().Decode(packet.samples_encoded).Length)
            client.ToggleStream()
            Assert.False(client.IsStreamActive())
            ' A never-matching filter drains packets for 200 ms, so voice still in flight is not
            ' taken as sent after the toggle.
            observer.Receive(Function(p) False, 200)
            Assert.Null(observer.Voice())
        End Using
    End Sub

    <Fact>
    Public Sub AnotherClientHearsTheTalkerAndTheTalkerDoesNotHearItself()
        ' The stub WaveInEvent reads wavein1.wav as input device 1: three seconds of a 440 Hz tone
        ' at half amplitude.
        Using tone As New WaveFileWriter("wavein1.wav", New WaveFormat(SoundQuality.sound_samplerate, SoundQuality.sound_bitspersample, SoundQuality.sound_channels))
            For i As Integer = 0 To SoundQuality.sound_samplerate * 3
                tone.WriteSample(CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / SoundQuality.sound_samplerate)))
            Next
        End Using
        Dim talker As New VoiceClient("127.0.0.1", port, "", "Ann", 1, 1)
        Dim listener As New VoiceClient("127.0.0.1", port, "", "Bob", 2, 2)
        talker.ToggleStream()
        Thread.Sleep(2000)
        talker.Dispose()
        listener.Dispose()

        ' waveout2.wav is what the listener on device 2 played.
        Assert.InRange(Crossings("waveout2.wav"), 420, 460) 'the 440 Hz tone, per second
        ' The talker does not hear itself, so its output never gets loud and Crossings returns 0.
        Assert.Equal(0, Crossings("waveout1.wav"))
    End Sub

    ''' <summary>Upward zero crossings per second of the loud part of a file's first channel</summary>
    Private Function Crossings(ByVal file As String) As Double
        Dim samples As New List(Of Single)
        Using reader As New WaveFileReader(file)
            Dim frame As Single() = reader.ReadNextSampleFrame()
            While frame IsNot Nothing
                ' Collection starts at the first sample louder than 0.05 and then keeps every
                ' sample, so leading silence is skipped.
                If Math.Abs(frame(0)) > 0.05 OrElse samples.Count > 0 Then samples.Add(frame(0))
                frame = reader.ReadNextSampleFrame()
            End While
        End Using
        If samples.Count < SoundQuality.sound_samplerate Then Return 0
        Dim count As Integer = 0
        ' Only the first second, 48000 samples, is counted, so the count is per second.
        For i As Integer = 1 To SoundQuality.sound_samplerate - 1
            If samples(i - 1) < 0 AndAlso samples(i) >= 0 Then count += 1
        Next
        Return count
    End Function

    <Fact>
    Public Sub DisposeDisconnectsAtOnce()
        Dim client As New VoiceClient("127.0.0.1", port, "", "Bob", 0, 0)
        Peer.WaitFor(Function() server.GetClientCount() = 1)
        client.Dispose()
        ' The 300 ms limit tests that the disconnect packet drops the client, not a timeout;
        ' WaitFor does not fail on its own.
        Peer.WaitFor(Function() server.GetClientCount() = 0, 300)
        Assert.Equal(0, server.GetClientCount())
    End Sub
End Class
