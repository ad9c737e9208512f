' Writes timestamped log lines, without blocking callers, to a new file per Initialize in a Logs
' folder under the given base path. Write only enqueues a line and signals an event. A background
' task started by Initialize waits on that event and drains the queue into an auto-flushing
' writer. Write has no effect until Initialize has run. Shutdown stops the task and closes the
' file, after which Initialize can start again with a new file.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Public NotInheritable Class Logger

    Private Shared _queue As New ConcurrentQueue(Of String)()
    Private Shared _signal As New AutoResetEvent(False)

    Private Shared _cts As CancellationTokenSource
    Private Shared _writerTask As Task
    Private Shared _logFilePath As String
    Private Shared _writer As StreamWriter

    Private Shared _initialized As Boolean = False
    Private Shared _enabled As Boolean = False

    Public Shared Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property

    '=== Sagt, ob der Logger aktiv arbeitet ===
    Public Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _initialized AndAlso _enabled
        End Get
    End Property


    ' ======================================================================
    '  INITIALISIERUNG
    ' ======================================================================
    Public Shared Sub Initialize(basePath As String, enabled As Boolean)
        ' A running logger ignores later calls until Shutdown; one initialized disabled can still
        ' be started.
        If _initialized AndAlso _enabled Then Return

        _enabled = enabled
        ' A disabled logger still counts as initialized, so Write returns early and Shutdown only
        ' resets the flag.
        If Not _enabled Then
            ' Logging deaktiviert → komplett "noop"
            _initialized = True
            Return
        End If

        Dim logsDir = Path.Combine(basePath, "Logs")
        If Not Directory.Exists(logsDir) Then
            Directory.CreateDirectory(logsDir)
        End If

        ' The name holds the start time to the second, so two starts within one second share a
        ' name, and FileMode.Create then overwrites the earlier file.
        Dim logfile = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".log"
        _logFilePath = Path.Combine(logsDir, logfile)

        ' Log-File anlegen / öffnen
        _writer = New StreamWriter(
            New FileStream(_logFilePath, FileMode.Create, FileAccess.Write, FileShare.Read),
            System.Text.Encoding.UTF8)

        _writer.AutoFlush = True

        ' Hintergrund-Task starten
        _cts = New CancellationTokenSource()
        _writerTask = Task.Run(AddressOf ProcessQueue)

        ' The flag is set only after the writer and task exist, so Write never queues into a
        ' logger that has no consumer.
        _initialized = True
        Write("=== Logger started ===")
    End Sub


    ' ======================================================================
    '  ÖFFENTLICHE API: Nachricht in Queue legen (extrem schnell)
    ' ======================================================================
    Public Shared Sub Write(message As String)
        If Not _initialized Then Exit Sub
        If Not _enabled Then Exit Sub

        ' Each line is a millisecond timestamp, " | " and the message. The time is taken when the
        ' line is queued, not when it is written.
        Dim line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | " & message
        _queue.Enqueue(line)
        _signal.Set()
    End Sub


    ' ======================================================================
    '  Worker-Thread: schreibt Nachrichten
    ' ======================================================================
    Private Shared Sub ProcessQueue()
        While Not _cts.Token.IsCancellationRequested

            ' AutoResetEvent merges several Sets into one wake-up, but the inner loop drains the
            ' whole queue, so no queued line is left waiting for another signal.
            _signal.WaitOne() ' Wird gesetzt, sobald neue Events eintreffen

            Dim line As String = Nothing
            While _queue.TryDequeue(line)
                _writer.WriteLine(line)
            End While
        End While
    End Sub


    ' ======================================================================
    '  Sauberes Beenden
    ' ======================================================================
    Public Shared Sub Shutdown()
        If Not _initialized Then Exit Sub
        If Not _enabled Then
            _initialized = False
            Exit Sub
        End If

        Try
            Write("=== Logger stopping ===")

            ' Gives the worker a moment to write the stop message before cancellation.
            Thread.Sleep(50)    ' ← Damit die letzte Nachricht geschrieben wird

            _cts?.Cancel()
            ' Setting the signal wakes the worker out of WaitOne, so it drains once more, sees the
            ' cancellation and leaves its loop.
            _signal.Set()

            If _writerTask IsNot Nothing Then
                Try
                    ' Waits at most 500 ms; the writer is closed afterwards even if the task has
                    ' not finished.
                    _writerTask.Wait(500)
                Catch
                    ' Bei Unterbrechung egal
                End Try
            End If

            _writer?.Flush()
            _writer?.Close()

        Catch
            ' Logger darf absolut niemals Exceptions werfen
        End Try

        ' Reset in every case, so a later Initialize opens a new file.
        _initialized = False
    End Sub


End Class
