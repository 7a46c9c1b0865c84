Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' Joins a VoiceServer: sends the microphone Opus-coded while the stream is active, and mixes the voices of the others in its channel
''' </summary>
Public Class VoiceClient
    Implements IDisposable

    Private udp As New UdpClient
    Private ip As String
    Private port As Integer
    Private channel As String
    Private name As String
    ''' <summary>
    ''' It is numbered only inside Send under the udp lock, since the constructor, the ping timer,
    ''' the capture callback and Dispose all send.
    ''' </summary>
    Private packetno As Integer = 0
    Private streaming As Boolean = False
    Private running As Boolean = True
    Private thread1 As Thread
    Private WithEvents ping As System.Timers.Timer
    Private WithEvents wavein As WaveInEvent
    Private waveout As WaveOutEvent
    Private encoder As New OpusCodec
    ''' <summary>
    ''' Slot i of decoders and buffers serves the speaker the server tags with playback_channel i.
    ''' </summary>
    Private decoders(SoundQuality.sound_mixerchannels - 1) As OpusCodec
    Private buffers(SoundQuality.sound_mixerchannels - 1) As BufferedWaveProvider

    Public Sub New(ByVal ip As String, ByVal port As Integer, ByVal channel As String, ByVal name As String, ByVal input_device As Integer, ByVal output_device As Integer)
        Me.ip = ip
        Me.port = port
        Me.channel = channel
        Me.name = name
        ' Sending first binds the UdpClient to a local port, which the receive thread's Receive
        ' needs, and registers name and channel with the server.
        SendInfo()

        Dim format As New WaveFormat(SoundQuality.sound_samplerate, SoundQuality.sound_bitspersample, SoundQuality.sound_channels)
        Dim mixer As New WaveMixerStream32
        For i As Integer = 0 To SoundQuality.sound_mixerchannels - 1
            decoders(i) = New OpusCodec
            buffers(i) = New BufferedWaveProvider(format)
            mixer.AddInputStream(New WaveChannel32(New WaveProviderToWaveStream(buffers(i))))
        Next
        Me.waveout = New WaveOutEvent With {.DeviceNumber = output_device}
        Me.waveout.Init(mixer)
        Me.waveout.Play()
        ' A buffer of one frame length makes each DataAvailable a 20 ms frame of 1920 bytes, the
        ' size Encode turns into one Opus packet.
        Me.wavein = New WaveInEvent With {.DeviceNumber = input_device, .WaveFormat = format, .BufferMilliseconds = SoundQuality.sound_framelength}
        Me.wavein.StartRecording()

        Me.thread1 = New Thread(AddressOf ClientThread) With {.IsBackground = True}
        Me.thread1.Start()
        ' Name and channel go out again every second, so the server keeps hearing from this client
        ' even while it is silent.
        Me.ping = New System.Timers.Timer(1000)
        Me.ping.Start()
    End Sub

    Private Sub ClientThread()
        Dim from As New IPEndPoint(IPAddress.Any, 0)

        While running
            Try
                Dim packet As New sVoicePacket_t(udp.Receive(from))
                ' Command and user-list packets carry no audio, and a slot of 8 or more, such as
                ' the default 255, has no buffer, so both are skipped.
                If packet.samples_encoded.Length = 0 OrElse packet.playback_channel >= SoundQuality.sound_mixerchannels Then Continue While
                Dim pcm As Byte() = decoders(packet.playback_channel).Decode(packet.samples_encoded)
                buffers(packet.playback_channel).AddSamples(pcm, 0, pcm.Length)
            Catch ex As Exception 'the socket was closed, or the packet was no voice packet
            End Try
        End While
    End Sub

    Private Sub Send(ByVal packet As sVoicePacket_t)
        ' The lock keeps numbering and sending together, so packets leave in the order of their
        ' numbers.
        SyncLock udp
            packetno += 1
            packet.packetno = packetno
            Dim data As Byte() = packet.ToArray()
            udp.Send(data, data.Length, ip, port)
        End SyncLock
    End Sub

    Private Sub SendInfo()
        Send(New sVoicePacket_t With {.command = "name|" & Convert.ToBase64String(Encoding.UTF8.GetBytes(name))})
        Send(New sVoicePacket_t With {.command = "channel|" & channel})
    End Sub

    Private Sub ping_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ping.Elapsed
        SendInfo()
    End Sub

    Private Sub wavein_DataAvailable(sender As Object, e As WaveInEventArgs) Handles wavein.DataAvailable
        ' Capture runs all the time, and frames are dropped until ToggleStream turns streaming on.
        If Not streaming Then Exit Sub
        Send(New sVoicePacket_t With {.samples_encoded = encoder.Encode(e.Buffer)})
    End Sub

    Public Sub ToggleStream()
        streaming = Not streaming
    End Sub

    Public Function IsStreamActive() As Boolean
        Return streaming
    End Function

    ''' <summary>
    ''' Capture and the timer stop first so no more sends race the disconnect, which must go out
    ''' before the socket closes; running is cleared before Close so the exception Close causes in
    ''' the blocked Receive ends the receive loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ping.Stop()
        wavein.StopRecording()
        Send(New sVoicePacket_t With {.command = "disconnect"})
        waveout.Stop()
        running = False
        udp.Close()
    End Sub
End Class
