' Stand-in for NAudio's WASAPI capture and output on the sound card of CoreAudioApi.vb. Both run
' in real time on a thread of their own.
Imports System.IO
Imports System.Threading
Imports NAudio.CoreAudioApi
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave
    Friend Module RealTime
        ''' <summary>The whole blocks that the clock says are due, less those already handled.</summary>
        Friend Function BytesDue(clock As Stopwatch, done As Long, format As WaveFormat) As Integer
            Dim due = CLng(clock.Elapsed.TotalSeconds * format.AverageBytesPerSecond) - done
            Return CInt(due - due Mod format.BlockAlign)
        End Function
    End Module

    Public Class WasapiCapture
        Implements IDisposable

        Private ReadOnly _device As MMDevice
        Private _thread As Thread
        Private _stop As Boolean

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)

        ''' <summary>
        ''' Fixed at 48 kHz, 16-bit stereo in this stub, unlike NAudio's WasapiCapture, which takes
        ''' its initial format from the device's mix format.
        ''' </summary>
        Public Property WaveFormat As WaveFormat = New WaveFormat(48000, 16, 2)

        Public Sub New(captureDevice As MMDevice)
            _device = captureDevice
        End Sub

        Public Sub StartRecording()
            ' Samples come from a WAV file kept for the device, or are silence when there is none,
            ' rather than from the capture endpoint as in NAudio.
            Dim microphone = _device.FilePath(".wav")
            Dim source As IWaveProvider = Nothing
            If File.Exists(microphone) Then source = Convert(New WaveFileReader(microphone), WaveFormat)
            _stop = False
            _thread = New Thread(Sub() Run(source)) With {.IsBackground = True}
            _thread.Start()
        End Sub

        ''' <summary>Turns the microphone file into the caller's rate and channels, 16-bit.</summary>
        Private Shared Function Convert(reader As WaveFileReader, format As WaveFormat) As IWaveProvider
            Dim samples As ISampleProvider = reader.ToSampleProvider()
            If samples.WaveFormat.Channels = 2 AndAlso format.Channels = 1 Then samples = New StereoToMonoSampleProvider(samples)
            If samples.WaveFormat.Channels = 1 AndAlso format.Channels = 2 Then samples = New MonoToStereoSampleProvider(samples)
            If samples.WaveFormat.SampleRate <> format.SampleRate Then samples = New WdlResamplingSampleProvider(samples, format.SampleRate)
            Return New SampleToWaveProvider16(samples)
        End Function

        Private Sub Run(source As IWaveProvider)
            Dim clock = Stopwatch.StartNew()
            Dim sent As Long = 0
            Do Until _stop
                Thread.Sleep(20)
                Dim count = BytesDue(clock, sent, WaveFormat)
                If count <= 0 Then Continue Do
                Dim buffer(count - 1) As Byte
                Dim read = If(source Is Nothing, 0, source.Read(buffer, 0, count))
                ' After the end of the microphone file the device records silence until stopped.
                If read < count Then Array.Clear(buffer, read, count - read)
                sent += count
                If Not _stop Then RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, count))
            Loop
        End Sub

        Public Sub StopRecording()
            _stop = True
            If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join()
            _thread = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopRecording()
        End Sub
    End Class

    Public Class WasapiOut
        Implements IDisposable

        Private ReadOnly _device As MMDevice
        Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current
        Private _source As IWaveProvider
        Private _thread As Thread
        Private _stop As Boolean
        Private _playing As Integer

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>
        ''' The share mode, event sync and latency arguments are ignored here, whereas NAudio's
        ''' WasapiOut uses them to set up its audio client.
        ''' </summary>
        Public Sub New(device As MMDevice, shareMode As AudioClientShareMode, useEventSync As Boolean, latency As Integer)
            _device = device
        End Sub

        Public Sub Init(waveProvider As IWaveProvider)
            _source = waveProvider
        End Sub

        Public Sub Play()
            If _source Is Nothing Then Throw New InvalidOperationException("Must call Init first")
            If Interlocked.Exchange(_playing, 1) = 1 Then Return
            _stop = False
            _thread = New Thread(AddressOf Run) With {.IsBackground = True}
            _thread.Start()
        End Sub

        Private Sub Run()
            Dim failure As Exception = Nothing
            Try
                Dim format = _source.WaveFormat
                Using writer As New WaveFileWriter(_device.FilePath(".played.wav"), format)
                    Dim clock = Stopwatch.StartNew()
                    Dim played As Long = 0
                    Do Until _stop
                        Thread.Sleep(20)
                        Dim count = BytesDue(clock, played, format)
                        If count <= 0 Then Continue Do
                        Dim buffer(count - 1) As Byte
                        Dim read = _source.Read(buffer, 0, count)
                        writer.Write(buffer, 0, read)
                        played += count
                        If read = 0 Then Exit Do
                    Loop
                End Using
            Catch ex As Exception
                failure = ex
            End Try
            Interlocked.Exchange(_playing, 0)
            Dim args As New StoppedEventArgs(failure)
            If _context Is Nothing Then
                RaiseEvent PlaybackStopped(Me, args)
            Else
                _context.Post(Sub() RaiseEvent PlaybackStopped(Me, args), Nothing)
            End If
        End Sub

        Public Sub [Stop]()
            _stop = True
            If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join()
            _thread = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class
End Namespace
