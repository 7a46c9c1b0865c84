Imports Concentus.Enums
Imports Concentus.Structs

''' <summary>
''' Opus-codes frames of 16-bit PCM in SoundQuality's format
''' </summary>
Public Class OpusCodec
    ''' <summary>
    ''' Encoder and decoder carry state between frames, so each stream needs its own OpusCodec, as
    ''' VoiceClient's one decoder per mixer slot shows.
    ''' </summary>
    Private encoder As New OpusEncoder(SoundQuality.sound_samplerate, SoundQuality.sound_channels, OpusApplication.OPUS_APPLICATION_VOIP)
    Private decoder As New OpusDecoder(SoundQuality.sound_samplerate, SoundQuality.sound_channels)

    Public Function Encode(ByVal pcm As Byte()) As Byte()
        Dim samples(pcm.Length \ 2 - 1) As Short
        Dim encoded(1275 - 1) As Byte 'the largest Opus packet
        Buffer.BlockCopy(pcm, 0, samples, 0, pcm.Length)
        ' Frame size counts samples per channel: a 20 ms mono frame of 1920 bytes is 960 shorts,
        ' and the result is cut to the bytes the encoder wrote.
        Dim length As Integer = encoder.Encode(samples, 0, samples.Length \ SoundQuality.sound_channels, encoded, 0, encoded.Length)
        Array.Resize(encoded, length)
        Return encoded
    End Function

    Public Function Decode(ByVal encoded As Byte()) As Byte()
        Dim samples(SoundQuality.sound_framesamples * SoundQuality.sound_channels - 1) As Short
        Dim length As Integer = decoder.Decode(encoded, 0, encoded.Length, samples, 0, SoundQuality.sound_framesamples, False)
        ' A full decoded frame gives 960 × 1 × 2 = 1920 bytes.
        Dim pcm(length * SoundQuality.sound_channels * 2 - 1) As Byte
        Buffer.BlockCopy(samples, 0, pcm, 0, pcm.Length)
        Return pcm
    End Function
End Class
