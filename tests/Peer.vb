Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports NightfireVOICE
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A UDP endpoint on loopback that talks to a VoiceServer as a client does
''' </summary>
Public Class Peer
    ''' <summary>
    ''' The socket is bound to a loopback port at once, so LocalEndPoint, which Id hashes, is known
    ''' before the first send.
    ''' </summary>
    Public udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private port As Integer
    Private packetno As Integer = 0

    Public Sub New(ByVal port As Integer, Optional ByVal command As String = "")
        Me.port = port
        ' The first packet registers this endpoint with the server as a client.
        Send(command)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick an unused port; it is freed on return, so another socket
        ' may take it before the server binds.
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Public Shared Function Base64(ByVal text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>The id the server gives this endpoint</summary>
    Public Function Id() As String
        Dim hash As Byte() = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(udp.Client.LocalEndPoint.ToString() & "nightfire_client_id_salt"))
        Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
    End Function

    Public Sub Send(ByVal command As String, Optional ByVal samples As Byte() = Nothing, Optional ByVal skip As Integer = 0)
        ' skip widens the gap: packetno 1 with skip 2 sends 4, leaving 2 and 3 missing.
        packetno += 1 + skip
        Dim packet As New sVoicePacket_t With {.packetno = packetno, .command = command}
        If samples IsNot Nothing Then packet.samples_encoded = samples
        Dim data As Byte() = packet.ToArray()
        udp.Send(data, data.Length, "127.0.0.1", port)
    End Sub

    Public Sub Talk()
        ' One silent 20 ms frame of 1920 zero bytes is encoded, so the packet has audio but no
        ' command.
        Send("", New OpusCodec().Encode(New Byte(SoundQuality.sound_framesamples * 2 - 1) {}))
    End Sub

    ''' <summary>The next packet that matches within ms milliseconds, else Nothing</summary>
    Public Function Receive(ByVal match As Func(Of sVoicePacket_t, Boolean), Optional ByVal ms As Integer = 1500) As sVoicePacket_t
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < ms
            ' Polling Available keeps a blocking Receive from outlasting the deadline.
            If udp.Available = 0 Then
                Thread.Sleep(5)
                Continue While
            End If
            Dim packet As New sVoicePacket_t(udp.Receive(Nothing))
            ' Packets that don't match are consumed and lost.
            If match(packet) Then Return packet
        End While
        Return Nothing
    End Function

    Public Function Users(Optional ByVal ms As Integer = 1500) As String
        Dim packet As sVoicePacket_t = Receive(Function(p) p.command.StartsWith("users"), ms)
        Return If(packet Is Nothing, Nothing, packet.command)
    End Function

    Public Function Voice(Optional ByVal ms As Integer = 500) As sVoicePacket_t
        Return Receive(Function(p) p.samples_encoded.Length > 0, ms)
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 1500)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' The wait returns on timeout without failing, and callers assert after it.
        While Not condition() AndAlso clock.ElapsedMilliseconds < ms
            Thread.Sleep(10)
        End While
    End Sub
End Class
