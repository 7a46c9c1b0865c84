Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module Main
    <DllImport("user32.dll", EntryPoint:="GetKeyState", CharSet:=CharSet.Unicode, SetLastError:=True)> Private Function GetKeyState(ByVal nVirtKey As Keys) As Short
    End Function

    ''' <summary>
    ''' Win32 reports the key as down when the high bit of the result is set; the low bit marks a
    ''' press since the previous query, so any nonzero value counts as activity.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal vKey As Integer) As UShort

    Private server_ip As Object = "203.0.113.10"
    Private port As Object = 10

    ''' <summary>
    ''' Typing exactly "server" (case and surrounding spaces ignored) starts the server dashboard;
    ''' any other input, including an empty line, starts a client.
    ''' </summary>
    <STAThread()> Public Sub Main()
        Console.WriteLine("Nightfire Voice")
        Console.WriteLine()
        Console.Write("Server or Client: ")
        Dim NFVClient As VoiceClient
        Dim NFVServer As VoiceServer
        Dim SOC As String = Console.ReadLine.Trim.ToLower

        If SOC = "server" Then
            NFVServer = New VoiceServer(port)
            Console.Clear()
            Console.WriteLine("Server now active on port " & port)
            ' Runs for the life of the process, redrawing the counters about once a second.
            While True
                Console.Clear()
                Console.WriteLine("Nightfire Voice Server")
                Console.WriteLine()
                Console.WriteLine("Connected:  " & NFVServer.GetClientCount())
                Console.WriteLine()
                Console.WriteLine("Packets/sec")
                Console.WriteLine("In :  " & NFVServer.packet_in)
                Console.WriteLine("Out:  " & NFVServer.packet_out)
                Console.WriteLine()
                Console.WriteLine("Traffic KB/s")
                ' Byte counters are divided by 1024 and rounded to two places, so 3072 bytes shows
                ' as 3.
                Console.WriteLine("In :  " & Math.Round(NFVServer.packet_inkb / 1024, 2))
                Console.WriteLine("Out:  " & Math.Round(NFVServer.packet_outkb / 1024, 2))
                ' Zeroing the counters after each display makes the next pass show only the
                ' following second's traffic, which is why the labels read per second.
                NFVServer.packet_inkb = 0
                NFVServer.packet_outkb = 0
                NFVServer.packet_out = 0
                NFVServer.packet_in = 0
                NFVServer.packet_inkb = 0
                Threading.Thread.Sleep(1000)
            End While
        Else
            Console.Clear()
            Console.Write("IP: ")
            Dim SIP As String = Console.ReadLine()
            Dim end_state As UShort
            Console.Write("Name: ")
            Dim SName As String = Console.ReadLine()
            ' The client connects to the typed address on the same port as the server branch.
            NFVClient = New VoiceClient(SIP, port, "", SName, 0, 0)

            Console.Clear()
            Console.WriteLine("Nightfire Voice Client")
            Console.WriteLine()
            Console.WriteLine("Press left-ctrl to speak")
            Console.WriteLine("Press end to close")
            Console.WriteLine()
            Console.WriteLine("# inactive #")

            Dim active As Boolean = False
            Dim save_state As Boolean = False
            ' A baseline for the End key is taken before the loop; exit later fires on any change
            ' from this value.
            end_state = GetAsyncKeyState(Keys.End)
            While True
                ' Because Not binds looser than "=", this is true only when the previous and
                ' current left-Ctrl readings differ. Pressing toggles streaming on and releasing
                ' toggles it off. The first pass, with both False, does nothing.
                save_state = Not save_state = active
                If save_state Then
                    NFVClient.ToggleStream()
                    Dim IsA As Boolean = NFVClient.IsStreamActive()
                    Console.Clear()
                    Console.WriteLine("Nightfire Voice Client")
                    Console.WriteLine()
                    Console.WriteLine("Press left-ctrl to speak")
                    Console.WriteLine("Press end to close")
                    Console.WriteLine()
                    If IsA Then
                        Console.WriteLine("#  active  #")
                    Else
                        Console.WriteLine("# inactive #")
                    End If
                End If
                ' Sets a 20 ms polling period, roughly 50 key checks a second.
                System.Threading.Thread.Sleep(20)
                save_state = active
                active = CBool(GetAsyncKeyState(Keys.LControlKey))
                If end_state <> GetAsyncKeyState(Keys.End) Then
                    ' The client is disposed before the process ends.
                    NFVClient.Dispose()
                    Environment.Exit(0)
                End If
            End While
        End If
    End Sub
End Module
