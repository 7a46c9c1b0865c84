' Stand-in for NAudio.WinMM's WaveOutEvent: output device N pulls from its provider in real time
' and writes what it plays to the file waveout<N>.wav of the working folder.
Imports System.Threading

Namespace NAudio.Wave
    Public Class WaveOutEvent
        Public Property DeviceNumber As Integer
        Private provider As IWaveProvider
        Private playing As Boolean
        Private thread1 As Thread

        Public Sub Init(ByVal provider As IWaveProvider)
            Me.provider = provider
        End Sub

        Public Sub Play()
            playing = True
            thread1 = New Thread(AddressOf Playback) With {.IsBackground = True}
            thread1.Start()
        End Sub

        ''' <summary>
        ''' Unlike NAudio's, this Stop blocks until the playback thread has closed
        ''' waveout&lt;N&gt;.wav, and throws if Play never ran.
        ''' </summary>
        Public Sub [Stop]()
            playing = False
            thread1.Join()
        End Sub

        Private Sub Playback()
            Dim format As WaveFormat = provider.WaveFormat
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim written As Long = 0

            Using writer As New WaveFileWriter("waveout" & DeviceNumber & ".wav", format)
                While playing
                    Thread.Sleep(10)
                    Dim due As Long = clock.ElapsedMilliseconds * format.AverageBytesPerSecond \ 1000
                    Dim buffer(CInt(((due - written) \ format.BlockAlign) * format.BlockAlign) - 1) As Byte
                    Dim count As Integer = provider.Read(buffer, 0, buffer.Length)
                    writer.Write(buffer, 0, count)
                    written += buffer.Length
                End While
            End Using
        End Sub
    End Class
End Namespace
