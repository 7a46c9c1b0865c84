Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Module Serializer
    ''' <summary>
    ''' Converts an object into an array of bytes
    ''' </summary>
    ''' <param name="obj">The object to be converted into an array of bytes</param>
    ''' <returns>The object converted into an array of bytes</returns>
    Public Function ObjectToData(ByVal obj As Object) As Byte()
        If obj Is Nothing Then
            Return Nothing
        End If
        Dim BF As New BinaryFormatter()
        Dim MS As New MemoryStream()
        BF.Serialize(MS, obj)
        Return MS.ToArray()
    End Function
    ''' <summary>
    ''' Converts an array of bytes into an object
    ''' </summary>
    ''' <param name="arrBytes">The array of bytes to be converted into an object</param>
    ''' <returns>The object read from the array of bytes</returns>
    Public Function DataToObject(ByVal arrBytes() As Byte) As Object
        Dim BF As New BinaryFormatter()
        Dim MS As New MemoryStream()
        MS.Write(arrBytes, 0, arrBytes.Length)
        MS.Seek(0, SeekOrigin.Begin)
        Return BF.Deserialize(MS)
    End Function
End Module
