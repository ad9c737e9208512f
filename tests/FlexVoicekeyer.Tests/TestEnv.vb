Imports System.IO
Imports System.Reflection
Imports NAudio.Wave

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts settings, the radio file and the sound devices of the stand-ins into a temporary folder,
''' and helps the tests drive the windows: pumping, private members, and the modal message boxes.
''' </summary>
Friend Module TestEnv
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "vk-tests-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly RadiosFile As String = Path.Combine(Root, "radios.txt")
    Friend ReadOnly SoundDir As String = Path.Combine(Root, "sound")
    Private _stamp As New DateTime(2030, 1, 1)

    Friend Const RemoteRadio As String = "radio serial=WAN-1 model=FLEX-8600 ip=127.0.0.2 remote=yes" & vbLf &
        "client id=R handle=7" & vbLf & "slice handle=7 freq=7.15 dax=1 tx=yes"
    Friend Const ReadyRadio As String = "radio serial=LAN-1 model=FLEX-6600 ip=127.0.0.1 bound=A" & vbLf &
        "client id=A handle=1" & vbLf & "slice handle=1 freq=14.2 dax=1 tx=yes" & vbLf & RemoteRadio

    Sub New()
        Directory.CreateDirectory(SoundDir)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Environment.SetEnvironmentVariable("TMPDIR", Root)
        Environment.SetEnvironmentVariable("FLEX_RADIOS_FILE", RadiosFile)
        Environment.SetEnvironmentVariable("SOUNDCARD_DIR", SoundDir)
        ' The update check fails at once on a closed port of this machine instead of waiting for DNS.
        Environment.SetEnvironmentVariable("HTTPS_PROXY", "http://127.0.0.1:9")
        File.WriteAllText(Path.Combine(SoundDir, "devices.txt"),
            "render|speakers|Speakers" & vbLf & "render|daxtx|DAX TX" & vbLf & "capture|mic|Microphone" & vbLf)
        WriteWav(Path.Combine(SoundDir, "mic.wav"), 0.5F, 0.4)
        WriteRadios(ReadyRadio)
    End Sub

    ''' <summary>Replaces the radio file; each version gets a newer time so the stand-in rereads it.</summary>
    Friend Sub WriteRadios(text As String)
        ' The stand-in may be reading the file this moment.
        Do Until WaitFor(Function()
                             Try
                                 File.WriteAllText(RadiosFile, text)
                                 Return True
                             Catch ex As IOException
                                 Return False
                             End Try
                         End Function, 50)
        Loop
        _stamp = _stamp.AddSeconds(1)
        File.SetLastWriteTimeUtc(RadiosFile, _stamp)
    End Sub

    ''' <summary>
    ''' Takes the local radios off the network and brings them back as new radios, so that discovery
    ''' announces them again to the managers that a test has started. The remote radio stays: SmartLink
    ''' lists it at sign-in, which a window may already have done and connected it.
    ''' </summary>
    Friend Sub Rediscover(Optional text As String = ReadyRadio)
        WriteRadios(RemoteRadio)
        Threading.Thread.Sleep(1200)
        WriteRadios(text)
    End Sub

    ''' <summary>A mono 48 kHz 16-bit tone of the given peak and length.</summary>
    Friend Sub WriteWav(path As String, peak As Single, seconds As Double)
        Using writer As New WaveFileWriter(path, New WaveFormat(48000, 16, 1))
            For i = 0 To CInt(48000 * seconds) - 1
                writer.WriteSample(CSng(peak * Math.Sin(2 * Math.PI * 440 * i / 48000)))
            Next
        End Using
    End Sub

    Friend Function NewRuntime() As AppRuntime
        Dim runtime As New AppRuntime With {.GlobalConf = New GlobalConfig(), .ProfileName = "P" & Guid.NewGuid().ToString("N").Substring(0, 8)}
        runtime.ProfilePath = Path.Combine(runtime.GlobalConf.BasePath, "Profiles", runtime.ProfileName)
        runtime.Config = New IniConfig(runtime.ProfilePath)
        Return runtime
    End Function

    ''' <summary>Lets the awaits in the windows continue on this thread.</summary>
    Private Sub UseFormsContext()
        Threading.SynchronizationContext.SetSynchronizationContext(New ThreadContext())
    End Sub

    ''' <summary>
    ''' Posts to the message queue of the thread that made it.
    ''' </summary>
    Private Class ThreadContext
        Inherits Threading.SynchronizationContext

        Private ReadOnly _control As New Control()

        Public Sub New()
            _control.CreateControl()
        End Sub

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            _control.BeginInvoke(d, state)
        End Sub

        Public Overrides Function CreateCopy() As Threading.SynchronizationContext
            Return Me
        End Function
    End Class

    Private ReadOnly _uiWork As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>
    ''' Runs a test's windows on the one thread that all tests share, as a program has one: forms, their
    ''' timers and the posts of their awaits stay on it. Exceptions come back to the test.
    ''' </summary>
    Friend Sub RunUi(work As Action)
        Static ui As Threading.Thread
        If ui Is Nothing Then
            ui = New Threading.Thread(Sub()
                                          ' Closes a message box that comes up between tests.
                                          Dim stray As New Dialogs(fallback:=True)
                                          For Each item In _uiWork.GetConsumingEnumerable()
                                              item()
                                          Next
                                      End Sub) With {.IsBackground = True}
            ui.SetApartmentState(Threading.ApartmentState.STA)
            ui.Start()
        End If
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Using done As New Threading.ManualResetEventSlim()
            _uiWork.Add(Sub()
                            Try
                                UseFormsContext()
                                work()
                            Catch ex As Exception
                                failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                            Finally
                                done.Set()
                            End Try
                        End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>Runs the message loop until the condition holds or the time is up.</summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 5000) As Boolean
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.ElapsedMilliseconds > milliseconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Friend Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    Friend Function CallShared(type As Type, name As String, ParamArray args As Object()) As Object
        Return type.GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, args)
    End Function

    Friend Function GetPrivate(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    Friend Function ConnectedSession(serial As String) As RadioSession
        Dim radio As Flex.Smoothlake.FlexLib.Radio = Nothing
        Dim lan As New LanManager()
        AddHandler lan.LocalRadiosUpdated, Sub(radios, searching) radio = If(radio, radios.FirstOrDefault(Function(r) r.Serial = serial))
        lan.StartDiscovery()
        Rediscover()
        Assert.True(WaitFor(Function() radio IsNot Nothing))
        lan.ConnectToRadio(radio)
        Dim session As New RadioSession()
        session.Attach(radio)
        Return session
    End Function
End Module

''' <summary>
''' While it lives, closes each message box that a modal loop shows and keeps its text; other
''' dialogs go to the handler given.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Private Shared _open As Integer
    Private ReadOnly _fallback As Boolean
    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Friend ReadOnly Messages As New List(Of String)

    ''' <param name="fallback">Acts only while no other instance is open.</param>
    Friend Sub New(Optional handler As Action(Of Form) = Nothing, Optional fallback As Boolean = False)
        _fallback = fallback
        If Not fallback Then _open += 1
        AddHandler _timer.Tick, Sub()
                                    If _fallback AndAlso _open > 0 Then Return
                                    For Each form In Application.OpenForms.Cast(Of Form).ToList()
                                        If form.GetType().Name = "MessageBoxForm" Then
                                            Messages.Add(CStr(GetPrivate(form, "msgbox_text")))
                                            form.Close()
                                        ElseIf form.Modal AndAlso handler IsNot Nothing Then
                                            handler(form)
                                        End If
                                    Next
                                End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _fallback Then _open -= 1
        _timer.Dispose()
    End Sub
End Class
