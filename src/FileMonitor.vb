Public Interface IFileMonitor
    Inherits IDisposable
    Event FileMonitoringEvent(sender As Object, e As FileMonitoringEventArgs)
    Sub StartMonitoring(readExistingContent As Boolean, forceReadMilliseconds As Integer, fileWaitTimeSec As Integer, notBefore As DateTime)
    Sub StopMonitoring()
End Interface

Public Enum FileMonitoringEventKind
    WaitingForFile
    WaitingForFileWithinTimespan
    WaitingForFileCanceled
    MonitoringStarted
    MonitoringStopped
    NewContent
    Failure
End Enum

Public Class FileMonitoringEventArgs
    Inherits EventArgs
    Public Property EventKind As FileMonitoringEventKind
    Public Property FilePath As String
    Public Property FileWaitTimeSec As Integer
    Public Property AddedLines As String()
    Public Property FailureMessage As String
End Class

''' <summary>
''' Tails a text file on a background thread and raises an event for every complete line added.
''' </summary>
Public Class FileMonitor
    Implements IFileMonitor

    Public Event FileMonitoringEvent(sender As Object, e As FileMonitoringEventArgs) Implements IFileMonitor.FileMonitoringEvent

    Private ReadOnly filePath As String
    Private ReadOnly useCMMStopMethod As Boolean
    Private ReadOnly killTCServerProcessOnEnd As Boolean
    Private ReadOnly stopRequested As New Threading.ManualResetEventSlim(False)
    Private worker As Threading.Thread
    Private readPosition As Long
    Private tailing As Boolean
    Private lastFailure As String

    Public Sub New(filePath As String, useCMMStopMethod As Boolean, killTCServerProcessOnEnd As Boolean)
        Me.filePath = filePath
        Me.useCMMStopMethod = useCMMStopMethod
        Me.killTCServerProcessOnEnd = killTCServerProcessOnEnd
    End Sub

    ''' <summary>
    ''' Reading starts at the file's current end, so older lines are not shown, unless
    ''' readExistingContent is set or the file is missing. A file last written before notBefore is
    ''' left from an earlier run and is waited for like a missing one.
    ''' </summary>
    Public Sub StartMonitoring(readExistingContent As Boolean, forceReadMilliseconds As Integer, fileWaitTimeSec As Integer, notBefore As DateTime) Implements IFileMonitor.StartMonitoring
        readPosition = If(readExistingContent OrElse Not IO.File.Exists(filePath), 0, New IO.FileInfo(filePath).Length)
        worker = New Threading.Thread(Sub() Tail(forceReadMilliseconds, fileWaitTimeSec, notBefore)) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Tail(forceReadMilliseconds As Integer, fileWaitTimeSec As Integer, notBefore As DateTime)
        Dim isCurrent = Function() IO.File.Exists(filePath) AndAlso IO.File.GetLastWriteTime(filePath) >= notBefore
        If Not isCurrent() Then
            Raise(New FileMonitoringEventArgs With {.EventKind = If(fileWaitTimeSec <= 0, FileMonitoringEventKind.WaitingForFile, FileMonitoringEventKind.WaitingForFileWithinTimespan), .FileWaitTimeSec = fileWaitTimeSec})
            Dim waitEnd = If(fileWaitTimeSec > 0, DateTime.Now.AddSeconds(fileWaitTimeSec), DateTime.MaxValue)
            Do Until isCurrent()
                If stopRequested.Wait(100) OrElse DateTime.Now > waitEnd Then
                    Raise(New FileMonitoringEventArgs With {.EventKind = FileMonitoringEventKind.WaitingForFileCanceled})
                    Return
                End If
            Loop
        End If
        tailing = True
        Raise(New FileMonitoringEventArgs With {.EventKind = FileMonitoringEventKind.MonitoringStarted})
        Dim stopped As Boolean
        Do
            stopped = stopRequested.Wait(forceReadMilliseconds)
            ReadAddedLines()
        Loop Until stopped
    End Sub

    ''' <summary>
    ''' raises NewContent with the complete lines added since the last read; a file that shrank is
    ''' read again from its start. A failure is raised once until a read succeeds again.
    ''' </summary>
    Private Sub ReadAddedLines()
        Try
            Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                If stream.Length < readPosition Then readPosition = 0
                stream.Position = readPosition
                Dim bytes(CInt(stream.Length - readPosition) - 1) As Byte
                Dim count = stream.Read(bytes, 0, bytes.Length)
                Dim lastBreak = If(count > 0, Array.LastIndexOf(bytes, CByte(10), count - 1), -1)
                lastFailure = Nothing
                If lastBreak < 0 Then Return
                readPosition += lastBreak + 1
                Dim lines = Text.Encoding.UTF8.GetString(bytes, 0, lastBreak).Split(ChrW(10)).Select(Function(l) l.TrimEnd(ChrW(13))).ToArray()
                Raise(New FileMonitoringEventArgs With {.EventKind = FileMonitoringEventKind.NewContent, .AddedLines = lines})
            End Using
        Catch ex As Exception
            If ex.Message <> lastFailure Then Raise(New FileMonitoringEventArgs With {.EventKind = FileMonitoringEventKind.Failure, .FailureMessage = ex.Message})
            lastFailure = ex.Message
        End Try
    End Sub

    Private Sub Raise(e As FileMonitoringEventArgs)
        e.FilePath = filePath
        RaiseEvent FileMonitoringEvent(Me, e)
    End Sub

    ''' <summary>
    ''' ends the thread after a last read; MonitoringStopped is raised once, when tailing had started.
    ''' </summary>
    Public Sub StopMonitoring() Implements IFileMonitor.StopMonitoring
        stopRequested.Set()
        worker?.Join()
        If tailing Then
            tailing = False
            Raise(New FileMonitoringEventArgs With {.EventKind = FileMonitoringEventKind.MonitoringStopped})
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopMonitoring()
        stopRequested.Dispose()
    End Sub

End Class
