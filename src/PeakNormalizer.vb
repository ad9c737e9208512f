' Finds the largest absolute sample in an audio file and returns a provider that scales playback
' so that peak lands at -3 dBFS. Prepare reads the whole reader once, fails on NaN or infinite
' samples, rewinds, gets the factor from GainForPeak and wraps the same reader in a volume stage.
' When disabled, the reader is returned unchanged.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Public NotInheritable Class PeakNormalizer
    Private Sub New()
    End Sub

    Public Shared Function Prepare(reader As AudioFileReader, enabled As Boolean) As IWaveProvider
        If Not enabled Then Return reader

        Dim peak As Single = 0
        Dim buffer(reader.WaveFormat.Channels * 8192 - 1) As Single
        Try
            reader.Position = 0
            Dim samples As Integer
            Do
                samples = reader.Read(buffer, 0, buffer.Length)
                If samples = 0 Then Exit Do
                For i = 0 To samples - 1
                    Dim sample = buffer(i)
                    If Single.IsNaN(sample) OrElse Single.IsInfinity(sample) Then Throw New IO.InvalidDataException("Audio contains invalid sample values.")
                    peak = Math.Max(peak, Math.Abs(sample))
                Next
            Loop
        Finally
            ' Rewinding here also runs after an exception, so the reader is back at the start for
            ' whoever plays it next.
            reader.Position = 0
        End Try

        Dim gain = GainForPeak(peak)
        Logger.Write("Peak normalization: peak=" & peak & ", gain=" & gain)
        Dim volume As New VolumeSampleProvider(reader) With {.Volume = gain}
        Return New SampleToWaveProvider(volume)
    End Function

    Public Shared Function GainForPeak(peak As Single) As Single
        If Single.IsNaN(peak) OrElse Single.IsInfinity(peak) OrElse peak < 0 Then Throw New ArgumentOutOfRangeException(NameOf(peak))
        If peak = 0 Then Return 1
        ' Scale the peak to -3 dBFS, with the gain capped at +12 dB.
        Dim targetGain = 10 ^ (-3.0 / 20)
        Dim maxGain = 10 ^ (12.0 / 20)
        ' For example, a peak of 0.5 gives 0.708 / 0.5 ≈ 1.42, while a peak of 0.1 would need 7.08
        ' and is capped at about 3.98.
        Return CSng(Math.Min(maxGain, targetGain / peak))
    End Function
End Class
