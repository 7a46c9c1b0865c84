''' <summary>
''' The audio format that the codec and the client share, and the size of a channel's mixer
''' </summary>
Public Module SoundQuality
    Public Const sound_mixerchannels As Integer = 8 'speakers one channel mixes
    Public Const sound_samplerate As Integer = 48000
    Public Const sound_bitspersample As Integer = 16
    Public Const sound_channels As Integer = 1
    Public Const sound_framelength As Integer = 20 'milliseconds
    Public Const sound_framesamples As Integer = sound_samplerate * sound_framelength \ 1000
End Module
