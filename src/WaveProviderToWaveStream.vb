Imports NAudio.Wave


    ''' <summary>
    ''' Provides a WaveStream for any WaveProvider to be wrapped in a WaveStream.
    ''' </summary>
Public Class WaveProviderToWaveStream
    Inherits WaveStream
#Region "Private Fields"
    ''' <summary>
    ''' The private source
    ''' </summary>
    Private ReadOnly source As IWaveProvider
    Private m_position As Long
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="WaveProviderToWaveStream" /> class.
    ''' </summary>
    ''' <param name="source">The source.</param>
    Public Sub New(source As IWaveProvider)
        Me.source = source
    End Sub
#End Region
#Region "Overridden WaveStream Members"
    ''' <summary>
    ''' Gets the WaveFormat of this Stream. (from <see cref="WaveStream.WaveFormat" />.)
    ''' </summary>
    Public Overrides ReadOnly Property WaveFormat() As WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    ''' <summary>
    ''' This is the length in bytes of data available to be read out from the <see cref="WaveStream.Read" /> method.
    ''' The source has no known end, so the largest Int32 value is reported.
    ''' </summary>
    Public Overrides ReadOnly Property Length() As Long
        Get
            Return Int32.MaxValue
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current position in the stream
    ''' </summary>
    Public Overrides Property Position() As Long
        Get
            Return m_position
        End Get
        Set(value As Long)
        End Set
    End Property

    ''' <summary>
    ''' Reads from this wave stream
    ''' </summary>
    ''' <param name="buffer"> The buffer. </param><param name="offset"> Offset in the buffer. </param><param name="count"> Number of bytes to read. </param>
    ''' <returns>
    ''' Returns 0 if we are at the end of the stream, otherwise
    ''' returns the number of bytes read from the source string
    ''' </returns>
    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        Dim bytesRead As Integer = source.Read(buffer, offset, count)
        m_position += bytesRead
        Return bytesRead
    End Function
#End Region
End Class
