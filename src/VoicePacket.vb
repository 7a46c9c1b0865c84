Imports System.Net

''' <summary>
''' A packet on the wire, written and read through the Serializer
''' </summary>
<Serializable()> Public Class sVoicePacket_t
    Public packetno As Integer
    Public command As String = ""
    Public samples_encoded As Byte() = {}
    Public playback_channel As Byte = 255 'no mixer slot

    Public Sub New()
    End Sub

    Public Sub New(ByVal data As Byte())
        Dim packet As sVoicePacket_t = Serializer.DataToObject(data)
        Me.packetno = packet.packetno
        Me.command = packet.command
        Me.samples_encoded = packet.samples_encoded
        Me.playback_channel = packet.playback_channel
    End Sub

    Public Function ToArray() As Byte()
        Return Serializer.ObjectToData(Me)
    End Function
End Class

Public Class sIncomingPacket_t
    Public from As IPEndPoint
    Public packet As sVoicePacket_t
    Public timestamp As Double
End Class

Public Class sClient_t
    Public client_id As String
    Public name As String = ""
    Public current_channel As String 'Nothing until a channel command
    Public muted_ids As New List(Of String)
    Public lastrecv_packetno As Integer
    Public lastsent_packetno As Integer
    Public lastrecv_time As Double
End Class

Public Class sChannel_t
    Public mixerchannels As New Dictionary(Of String, Byte) 'client key to mixer slot
    Public last_ping As Double
End Class
