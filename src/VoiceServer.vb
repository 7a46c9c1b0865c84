Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Timers

Public Class VoiceServer

    ''' <summary>
    ''' Both tables are keyed by strings: clients by the sender endpoint text "ip:port", channels by
    ''' their trimmed, lowercased name.
    ''' </summary>
    Private client_table As New Dictionary(Of String, sClient_t)
    Private channel_table As New Dictionary(Of String, sChannel_t)
    Private opus As OpusCodec
    Private udp As UdpClient
    Private thread1 As Thread
    Private hash As System.Security.Cryptography.MD5
    Private timer_frequency = Stopwatch.Frequency
    Private WithEvents cleanup As System.Timers.Timer

    ''' <summary>
    ''' Each datagram is enqueued and then dequeued by ProcessPacket within the same lock, so the
    ''' queue holds at most one item between calls.
    ''' </summary>
    Private buffer_receive As New Queue(Of sIncomingPacket_t)

    ''' <summary>
    ''' Binds the UDP socket on the given port, starts the one-second cleanup timer, then starts the
    ''' receive thread; that is a foreground thread, so it keeps the process running.
    ''' </summary>
    Public Sub New(ByVal port As Integer)
        Me.opus = New OpusCodec
        Me.udp = New UdpClient(port)
        Me.hash = System.Security.Cryptography.MD5.Create
        Me.cleanup = New System.Timers.Timer(1000)
        Me.cleanup.Start()
        Me.thread1 = New Thread(AddressOf ServerThread)
        Me.thread1.Start()
    End Sub

    Private Sub ServerThread()
        On Error GoTo e

n:
        While True
            Dim packetcapsule As New sIncomingPacket_t
            ' Receive blocks until a datagram arrives and writes the sender's endpoint into
            ' packetcapsule.from, whose text becomes the client key.
            Dim data_raw As Byte() = udp.Receive(packetcapsule.from)
            Dim client As sClient_t

            If data_raw.Length = 0 Then Continue While
            Me.packet_inkb += data_raw.Length
            Me.packet_in += 1
            packetcapsule.packet = New sVoicePacket_t(data_raw)
            packetcapsule.timestamp = CurrentTime()

            SyncLock client_table 'the cleanup timer walks the same tables
                ' ClientPing must run first: it creates the table entry that the next line looks
                ' up, and its result marks the first datagram from an endpoint.
                Dim client_newjoin As Boolean = ClientPing(packetcapsule.from.ToString, packetcapsule)
                client = client_table(packetcapsule.from.ToString)

                Dim client_lostpacket As Boolean = False

                If Not client_newjoin Then 'check for packet loss
                    ' A gap larger than one counts as loss, e.g. a last number of 5 and a new
                    ' number of 8 gives 3; the stored number is overwritten either way.
                    If packetcapsule.packet.packetno - client.lastrecv_packetno > 1 Then
                        client_lostpacket = True
                        Console.WriteLine("Packet lost")
                    End If
                Else
                    ' A new arrival triggers a user-list send to every client.
                    BroadcastUsers()
                End If
                client.lastrecv_packetno = packetcapsule.packet.packetno

                buffer_receive.Enqueue(packetcapsule)
                ProcessPacket()
            End SyncLock
        End While
e:
        Resume n 'drop the datagram that failed, and wait for the next
    End Sub

    Private Sub ProcessPacket()
        On Error Resume Next
        Dim capsule As sIncomingPacket_t = buffer_receive.Dequeue
        Dim clientkey As String = capsule.from.ToString

        ' Commands run before forwarding, so a channel command in the same datagram changes where
        ' the voice is relayed and registers that channel for GetMixerId.
        ProcessCommands(capsule.packet.command, clientkey)

        If capsule.packet.samples_encoded.Length = 0 Then
            Exit Sub 'bail out, no voice data transmitted
        End If

        Dim clientsource As sClient_t = client_table(clientkey)

        ' Voice goes to every other client in the sender's channel unless that listener has muted
        ' the sender's client_id; mute lists belong to the listener.
        For Each kvp As KeyValuePair(Of String, sClient_t) In client_table
            Dim channel As String = kvp.Value.current_channel

            If kvp.Value.muted_ids.Contains(clientsource.client_id) Then Continue For
            If kvp.Key = clientkey Then Continue For

            If clientsource.current_channel = channel Then
                Dim parts() As String = kvp.Key.Split(":"c)
                Dim ip As String = parts(0)
                Dim port As String = parts(1)
                Dim packet As New sVoicePacket_t
                ' Each listener gets its own copy of the encoded samples.
                Dim data_copy(capsule.packet.samples_encoded.Length - 1) As Byte
                capsule.packet.samples_encoded.CopyTo(data_copy, 0)
                packet.samples_encoded = data_copy
                ' Sequence numbers are counted per destination and shared with user-list packets,
                ' so each client sees one rising series.
                packet.packetno = kvp.Value.lastsent_packetno + 1
                kvp.Value.lastsent_packetno = packet.packetno
                ' The slot is tied to the speaker rather than the listener, so every listener in
                ' the channel hears this speaker on the same mixer slot.
                packet.playback_channel = GetMixerId(clientkey)

                ' 255 ends the whole loop, so listeners not yet reached get nothing for this
                ' datagram.
                If packet.playback_channel = 255 Then
                    Exit For
                End If

                Dim data As Byte() = packet.ToArray
                udp.Send(data, data.Length, ip, port)
                Me.packet_outkb += data.Length
                Me.packet_out += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hands out the lowest free slot from 0 to sound_mixerchannels - 1 in the speaker's current
    ''' channel and reuses it on later calls; e.g. with slots 0 and 2 taken, a new speaker gets 1.
    ''' The channel must already be in channel_table.
    ''' </summary>
    Public Function GetMixerId(ByVal clientkey As String) As Byte
        Dim client As sClient_t = client_table(clientkey)
        Dim channel As sChannel_t = channel_table(client.current_channel)

        If channel.mixerchannels.ContainsKey(clientkey) = False Then
            For i As Integer = 0 To SoundQuality.sound_mixerchannels - 1
                If Not channel.mixerchannels.ContainsValue(CByte(i)) Then
                    channel.mixerchannels.Add(clientkey, CByte(i))
                    Return CByte(i)
                End If
            Next
        Else
            Return channel.mixerchannels(clientkey)
        End If

        ' Reached only when every slot in the channel is taken.
        Return 255 'do not mix, assume infinite capacity
    End Function

    ''' <summary>
    ''' Commands are "subject|param0|param1". TryDequeue turns missing fields into empty strings,
    ''' and unknown subjects are ignored. For example, "mute|true|abc" adds abc to the sender's mute
    ''' list.
    ''' </summary>
    Private Sub ProcessCommands(ByVal command As String, ByVal clientkey As String)
        If command.Length = 0 Then Exit Sub
        Dim commandarray() As String = command.Split("|"c)
        Dim fifo As New Queue(Of String)
        Dim client As sClient_t

        For Each q As String In commandarray
            fifo.Enqueue(q)
        Next

        client = client_table(clientkey)
        Dim command_subject As String = TryDequeue(fifo)
        Dim command_param_0 As String = TryDequeue(fifo)
        Dim command_param_1 As String = TryDequeue(fifo)

        Select Case command_subject
            Case "channel"
                ' Trimming and lowercasing means " Lobby" and "lobby" name the same channel.
                command_param_0 = command_param_0.Trim.ToLower
                If client.current_channel Is Nothing OrElse client.current_channel <> command_param_0 Then 'it moved channels
                    RemoveClientFromMixer(clientkey) 'free his mixer channel so other users can use it
                    client.current_channel = command_param_0
                End If
                ' Every channel command refreshes the channel's ping time, and cleanup drops
                ' channels that have not been refreshed for more than two seconds.
                ChannelPing(command_param_0)
            Case "disconnect"
                RemoveClient(clientkey)
            Case "name"
                ' Names arrive as Base64-encoded UTF-8 and are stored decoded.
                client.name = DecodeBase64(command_param_0)
            Case "mute"
                If command_param_0 = "true" Then
                    If client.muted_ids.Contains(command_param_1) = False Then
                        ' Caps each mute list at 1024 ids; further mutes are dropped silently.
                        If client.muted_ids.Count < 1024 Then
                            client.muted_ids.Add(command_param_1)
                        End If
                    End If
                ElseIf client.muted_ids.Contains(command_param_1) Then
                    client.muted_ids.Remove(command_param_1)
                End If
            Case "users"
                BroadcastUsers(clientkey)
        End Select
    End Sub

    ''' <summary>
    ''' With no target, every client gets a list; with a target, only that key gets one. Each list
    ''' is built for the receiver's own channel, and a playback_channel of 255 marks the packet as
    ''' carrying no voice.
    ''' </summary>
    Private Sub BroadcastUsers(Optional ByVal toclient As String = "")
        On Error Resume Next
        Dim client As sClient_t
        Dim packet As sVoicePacket_t
        Dim parts() As String
        Dim data As Byte()
        Dim ip As String
        Dim port As String

        For Each kvp As KeyValuePair(Of String, sClient_t) In client_table
            If toclient <> "" Then
                If kvp.Key <> toclient Then Continue For
            End If

            packet = New sVoicePacket_t
            client = client_table(kvp.Key)
            packet.packetno = client.lastsent_packetno + 1
            client.lastsent_packetno = packet.packetno
            packet.playback_channel = 255
            packet.command = GetUserStringForChannel(client.current_channel, kvp.Key)
            parts = kvp.Key.Split(":"c)
            ip = parts(0)
            port = parts(1)
            data = packet.ToArray()
            udp.Send(data, data.Length, ip, port)
        Next
    End Sub

    ''' <summary>
    ''' Builds "users|name:id|name:id..." with each name and id Base64-encoded, so a ':' or '|'
    ''' inside a name cannot break the separators. The list includes the receiver itself.
    ''' </summary>
    Private Function GetUserStringForChannel(ByVal channel As String, Optional ByVal exclude As String = "") As String
        Dim str As String = "users"

        For Each kvp As KeyValuePair(Of String, sClient_t) In client_table
            If kvp.Value.current_channel = channel Then
                str &= "|" & Base64(kvp.Value.name) & ":" & Base64(kvp.Value.client_id)
            End If
        Next

        Return str
    End Function

    Private Function Base64(ByVal data As String)
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
        Return Convert.ToBase64String(byteArray)
    End Function

    Private Function DecodeBase64(ByVal base64 As String)
        Dim byteArray As Byte() = Convert.FromBase64String(base64)
        Return System.Text.Encoding.UTF8.GetString(byteArray)
    End Function

    ''' <summary>
    ''' Each missing piece (client, channel name or channel entry) just ends the call. It reads
    ''' current_channel, so it must run while that still names the old channel.
    ''' </summary>
    Private Sub RemoveClientFromMixer(ByVal clientkey As String)
        If client_table.ContainsKey(clientkey) = False Then Exit Sub
        Dim client As sClient_t = client_table(clientkey)
        If client.current_channel Is Nothing Then Exit Sub
        If channel_table.ContainsKey(client.current_channel) = False Then Exit Sub
        Dim channel As sChannel_t = channel_table(client.current_channel)
        If channel.mixerchannels.ContainsKey(clientkey) Then
            channel.mixerchannels.Remove(clientkey)
        End If
    End Sub

    Private Sub ChannelPing(ByVal channel As String)
        If channel_table.ContainsKey(channel) = False Then
            Dim c As New sChannel_t
            channel_table.Add(channel, c)
        End If

        channel_table(channel).last_ping = CurrentTime()
    End Sub

    ''' <summary>
    ''' Returns True only when the key is new. A new client's id is the lowercase hex MD5 of its key
    ''' plus a fixed salt, so the id stays the same as long as the endpoint does. For a known key
    ''' the capsule is read without a null check, so callers must pass one.
    ''' </summary>
    Private Function ClientPing(ByVal clientkey As String, Optional ByVal capsule As sIncomingPacket_t = Nothing) As Boolean
        Dim newjoin As Boolean = False

        If client_table.ContainsKey(clientkey) = False Then
            Dim client As New sClient_t

            If capsule IsNot Nothing Then
                client.lastrecv_packetno = capsule.packet.packetno
                client.lastrecv_time = capsule.timestamp
            End If

            client.client_id = MD5(clientkey & "nightfire_client_id_salt")
            client_table.Add(clientkey, client)
            newjoin = True
        Else
            Dim client As sClient_t = client_table(clientkey)
            client.lastrecv_time = capsule.timestamp
            client = Nothing
        End If

        Return newjoin
    End Function

    Public Function GetClientCount() As Integer
        Return client_table.Count
    End Function

    ''' <summary>
    ''' Frees the mixer slot first, because RemoveClientFromMixer needs the table entry to find the
    ''' channel.
    ''' </summary>
    Private Sub RemoveClient(ByVal clientkey As String)
        RemoveClientFromMixer(clientkey)
        client_table.Remove(clientkey)
    End Sub

    ''' <summary>
    ''' Converts the Stopwatch counter to seconds as a Double; e.g. a frequency of 10,000,000 and a
    ''' count of 25,000,000 gives 2.5.
    ''' </summary>
    Private Function CurrentTime() As Double
        Dim frequency As Double = Stopwatch.Frequency
        Dim counter As Double = Stopwatch.GetTimestamp()
        Return counter / frequency
    End Function

    ''' <summary>
    ''' Runs every second on a timer thread, hence the lock shared with ServerThread. Clients silent
    ''' for over two seconds, and channels not pinged for over two seconds, are removed. Keys are
    ''' collected first because a Dictionary cannot change while it is being enumerated. Every
    ''' remaining client then gets a fresh user list.
    ''' </summary>
    Private Sub cleanup_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles cleanup.Elapsed
        SyncLock client_table
            Dim now As Double = CurrentTime()
            Dim removearray As New List(Of String)

            For Each kvp As KeyValuePair(Of String, sClient_t) In client_table
                If now - kvp.Value.lastrecv_time > 2 Then
                    removearray.Add(kvp.Key)
                End If
            Next

            For Each key As String In removearray
                RemoveClient(key)
            Next

            removearray.Clear()

            For Each kvp As KeyValuePair(Of String, sChannel_t) In channel_table
                If now - kvp.Value.last_ping > 2 Then
                    removearray.Add(kvp.Key)
                End If
            Next

            For Each key As String In removearray
                channel_table.Remove(key)
            Next

            BroadcastUsers()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns an empty string instead of throwing when the queue is empty.
    ''' </summary>
    Private Function TryDequeue(ByRef queue As Queue(Of String))
        If queue.Count = 0 Then Return ""
        Return queue.Dequeue
    End Function

    ''' <summary>
    ''' Uses the shared hash instance; its only caller, ClientPing, runs under the client_table
    ''' lock.
    ''' </summary>
    Private Function MD5(ByVal input As String) As String
        Dim byteArray As Byte() = Me.hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))
        Dim md5_hash As New StringBuilder

        ' Writes two lowercase hex digits per byte, so a 16-byte digest gives 32 characters.
        For i = 0 To byteArray.Length - 1
            'Append to stringbuilder.
            md5_hash.Append(byteArray(i).ToString("x2"))
        Next

        Return md5_hash.ToString
    End Function

    ''' <summary>
    ''' packet_in and packet_out count datagrams, and the two Double fields add up their byte
    ''' lengths. Only received datagrams and relayed voice are counted, not user-list sends.
    ''' </summary>
    Public packet_in As UInteger = 0
    Public packet_out As UInteger = 0
    Public packet_outkb As Double = 0
    Public packet_inkb As Double = 0

End Class
