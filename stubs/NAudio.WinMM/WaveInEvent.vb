' Stand-in for NAudio.WinMM's WaveInEvent: input device N is the file wavein<N>.wav of the working folder
' (16-bit 48 kHz mono; silence where there is none), played in real time, one DataAvailable each BufferMilliseconds.
Imports System.Threading

Namespace NAudio.Wave
    Public Class WaveInEvent
        Public Property DeviceNumber As Integer
        Public Property WaveFormat As WaveFormat
        Public Property BufferMilliseconds As Integer
        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)
        Private recording As Boolean

        Public Sub StartRecording()
            recording = True
            Dim thread1 As New Thread(AddressOf Record) With {.IsBackground = True}
            thread1.Start()
        End Sub

        Public Sub StopRecording()
            recording = False
        End Sub

        Private Sub Record()
            Dim file As String = "wavein" & DeviceNumber & ".wav"
            Dim reader As WaveFileReader = If(IO.File.Exists(file), New WaveFileReader(file), Nothing)
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim frames As Long = 0

            While recording
                Dim buffer(WaveFormat.AverageBytesPerSecond * BufferMilliseconds \ 1000 - 1) As Byte
                If reader IsNot Nothing Then reader.Read(buffer, 0, buffer.Length)
                RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, buffer.Length))
                frames += 1
                Thread.Sleep(CInt(Math.Max(0, frames * BufferMilliseconds - clock.ElapsedMilliseconds)))
            End While
            If reader IsNot Nothing Then reader.Dispose()
        End Sub
    End Class
End Namespace
