Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

''' <summary>
''' Run raises these events in order. SearchingForProcess comes first, then ProcessLocated, then
''' ProcessMonitoringStarted. After that, ProcessMonitoringLoop fires on every pass,
''' AbortConditionMonitorTriggered on each rule change, and KillingProcess before any termination.
''' </summary>
Public Interface IProcessMonitor
    Event SearchingForProcess(sender As Object, e As SearchingForProcessEventArgs)
    Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs)
    Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs)
    Event ProcessMonitoringLoop(sender As Object, e As ProcessMonitoringLoopEventArgs)
    Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs)
    Event KillingProcess(sender As Object, e As KillingProcessEventArgs)
    ReadOnly Property MonitoredProcessInfo As Process
    ReadOnly Property MonitorConditionsInfo As List(Of String)
    Function Run(settings As MonitoringSettings, fileMonitor As IFileMonitor, resultsFile As String) As MonitoringResult
End Interface

''' <summary>
''' Finds the process, watches it against the active rules and ends it when one is met.
''' </summary>
Public Class ProcessMonitor
    Implements IProcessMonitor

    Public Event SearchingForProcess(sender As Object, e As SearchingForProcessEventArgs) Implements IProcessMonitor.SearchingForProcess
    Public Event ProcessLocated(sender As Object, e As ProcessLocatedEventArgs) Implements IProcessMonitor.ProcessLocated
    Public Event ProcessMonitoringStarted(sender As Object, e As ProcessMonitoringStartedEventArgs) Implements IProcessMonitor.ProcessMonitoringStarted
    Public Event ProcessMonitoringLoop(sender As Object, e As ProcessMonitoringLoopEventArgs) Implements IProcessMonitor.ProcessMonitoringLoop
    Public Event AbortConditionMonitorTriggered(sender As Object, e As AbortConditionMonitorTriggeredEventArgs) Implements IProcessMonitor.AbortConditionMonitorTriggered
    Public Event KillingProcess(sender As Object, e As KillingProcessEventArgs) Implements IProcessMonitor.KillingProcess

    ''' <summary>
    ''' Stays Nothing until a search finds the process.
    ''' </summary>
    Public ReadOnly Property MonitoredProcessInfo As Process Implements IProcessMonitor.MonitoredProcessInfo

    ''' <summary>
    ''' Empty until Run finds the process, so MonitorConditionsInfo lists nothing before then.
    ''' </summary>
    Private ruleMonitors As New List(Of AbortConditionMonitor)

    Public ReadOnly Property MonitorConditionsInfo As List(Of String) Implements IProcessMonitor.MonitorConditionsInfo
        Get
            ' One line per rule: the friendly name passed through StringFixLen with 18 and '.',
            ' followed by the condition text.
            Return ruleMonitors.Select(Function(r) $" - {Tools_cls.StringFixLen(r.FriendlyName, 18, "."c)}: {r.MonitoringConditions}").ToList()
        End Get
    End Property

    Public Function Run(settings As MonitoringSettings, fileMonitor As IFileMonitor, resultsFile As String) As MonitoringResult Implements IProcessMonitor.Run
        ' Deleted at the start so that a file from an earlier run does not stay in place.
        If Not String.IsNullOrEmpty(resultsFile) AndAlso IO.File.Exists(resultsFile) Then IO.File.Delete(resultsFile)
        Dim result As New MonitoringResult
        Dim spec = settings.ProcessSpecification
        RaiseEvent SearchingForProcess(Me, New SearchingForProcessEventArgs With {.WaitTime = spec.waitForProcess})
        ' A zero, negative or MinValue wait leaves searchEnd at now, so only the single search
        ' below runs.
        Dim searchEnd = DateTime.Now + If(spec.waitForProcess > TimeSpan.Zero, spec.waitForProcess, TimeSpan.Zero)
        _MonitoredProcessInfo = FindProcess(spec)
        ' Polls every 100 ms until the process is found or searchEnd passes.
        Do While MonitoredProcessInfo Is Nothing AndAlso DateTime.Now < searchEnd
            Threading.Thread.Sleep(100)
            _MonitoredProcessInfo = FindProcess(spec)
        Loop
        If MonitoredProcessInfo Is Nothing Then
            result.EndType = MonitoringEndType.ProcessNotFound
            Return result
        End If
        ' The file monitor is only handed to handlers. Run itself neither starts nor stops it.
        RaiseEvent ProcessLocated(Me, New ProcessLocatedEventArgs With {.LocatedProcess = MonitoredProcessInfo, .FileMonitor = fileMonitor})

        ' The monitors are built only after the process is found. The CPU baselines and the file
        ' rules' start time date from here.
        ruleMonitors = AbortConditionMonitor.Build(settings.TerminationTriggerRules, MonitoredProcessInfo)
        RaiseEvent ProcessMonitoringStarted(Me, New ProcessMonitoringStartedEventArgs)
        ' Passes run about every 100 ms, but rules are checked at most once a second. The first
        ' check comes one second in, so the first CPU sample spans at least a second.
        Dim nextCheck = DateTime.Now.AddSeconds(1)
        Do
            Dim loopArgs As New ProcessMonitoringLoopEventArgs
            ' Handlers set flags on loopArgs. Cancel is examined first, so it wins when both are
            ' set.
            RaiseEvent ProcessMonitoringLoop(Me, loopArgs)
            If loopArgs.CancelMonitoring Then
                result.EndType = MonitoringEndType.MonitoringCanceled
                Return result
            End If
            ' Terminate returns False when only simulating, so the loop goes on.
            If loopArgs.KillMonitoredProcess AndAlso Terminate(settings, result, "killed by user") Then Return result

            ' Process caches its values until Refresh. Without it, HasExited and the Responding
            ' and memory readings used by the rules would stay stale.
            MonitoredProcessInfo.Refresh()
            If MonitoredProcessInfo.HasExited Then
                result.EndType = MonitoringEndType.ProcessEnded
                Return result
            End If
            If DateTime.Now >= nextCheck Then
                nextCheck = DateTime.Now.AddSeconds(1)
                ' Rules are checked in list order. When one is met and termination is real, the
                ' rules after it are not checked in that pass.
                For Each rule In ruleMonitors
                    If Not rule.Check() Then Continue For
                    RaiseEvent AbortConditionMonitorTriggered(Me, New AbortConditionMonitorTriggeredEventArgs With {.ConditionIsMet = rule.IsMet, .SourceFriendlyName = rule.FriendlyName, .SourceMonitoringConditions = rule.MonitoringConditions})
                    ' With simulation, a met rule stays met and Check reports no change. Terminate
                    ' runs again only after the rule resets and is met anew.
                    If rule.IsMet AndAlso Terminate(settings, result, $"{rule.FriendlyName}: {rule.MonitoringConditions}") Then Return result
                Next
            End If
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' Ends the process as the settings say. Returns False when the termination is only simulated,
    ''' so that monitoring goes on.
    ''' </summary>
    Private Function Terminate(settings As MonitoringSettings, result As MonitoringResult, reason As String) As Boolean
        Dim monitored = MonitoredProcessInfo
        ' Raised before anything is ended, and also when only simulating.
        RaiseEvent KillingProcess(Me, New KillingProcessEventArgs With {.Process = monitored, .SimulateKilling = settings.simulateProcessTermination, .IncludingChildProcesses = settings.killChildProcesses})
        ' The reason is recorded even for a simulation.
        result.TerminateReason = reason
        If settings.simulateProcessTermination Then
            result.KillProcessResult = $"simulated: nothing was ended ({reason})"
            Return False
        End If

        Dim ended As New List(Of String)
        ' Collected before the parent is ended. ChildProcesses matches on the recorded parent id,
        ' which no longer points to the monitored process once it has gone.
        Dim children = If(settings.killChildProcesses, ChildProcesses(monitored.Id), New List(Of Process))
        If settings.UseCMMStopMethod Then
            Try
                ' Runs through the shell and waits without a time limit for the batch file to
                ' exit. A failure is recorded in the list and does not stop termination.
                Process.Start(New ProcessStartInfo(settings.CMMStopBatFile) With {.UseShellExecute = True}).WaitForExit()
                ended.Add($"ran {settings.CMMStopBatFile}")
            Catch ex As Exception
                ended.Add($"{settings.CMMStopBatFile} failed: {ex.Message}")
            End Try
            ' Refreshed so that HasExited shows whether the batch file ended the process.
            monitored.Refresh()
        End If
        If Not monitored.HasExited Then Kill(monitored, ended)

        ' With 0 seconds, the deadline is already reached and the children are not waited for.
        Dim childrenEnd = DateTime.Now.AddSeconds(settings.childProcessesWaitForEndTimeSec)
        Do While children.Any(Function(c) Not c.HasExited) AndAlso DateTime.Now < childrenEnd
            Threading.Thread.Sleep(100)
        Loop
        ' ToList fixes the set of children still running at this moment.
        Dim others As IEnumerable(Of Process) = children.Where(Function(c) Not c.HasExited).ToList()
        ' Processes named here are ended whether or not they relate to the monitored process.
        If settings.UseCMMStopMethod AndAlso settings.CMMStopSolidWorksOnEnd Then others = others.Concat(Process.GetProcessesByName("SLDWORKS"))
        If settings.KillTCServerProcessOnEnd Then others = others.Concat(Process.GetProcessesByName("tcserver"))
        For Each other In others
            Kill(other, ended)
        Next

        ' ProcessKilled is set even when some kills failed. The details are in KillProcessResult
        ' as a comma-separated list.
        result.EndType = MonitoringEndType.ProcessKilled
        result.KillProcessResult = String.Join(", ", ended)
        Return True
    End Function

    Private Shared Sub Kill(process As Process, ended As List(Of String))
        Try
            ' The name is read before Kill, since ProcessName cannot be read once the process has
            ' exited.
            Dim name = $"{process.Id}/{process.ProcessName}"
            process.Kill()
            ended.Add($"ended {name}")
        Catch ex As Exception
            ' Only the id goes into the message, because the name was never read.
            ended.Add($"{process.Id} failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' ProcessId first; else ProcessName, among the children of parentProcessId when that is set;
    ''' else the first child of parentProcessId.
    ''' </summary>
    Private Shared Function FindProcess(spec As ProcessSpecification) As Process
        ' A positive ProcessId overrides name and parent.
        If spec.ProcessId > 0 Then
            Try
                ' GetProcessById throws ArgumentException when no such process runs. Nothing is
                ' returned instead, so Run keeps polling.
                Return Process.GetProcessById(spec.ProcessId)
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End If
        ' With a parent set, the lowest-id child is returned. It must match the name when one is
        ' given, and any child qualifies otherwise.
        If spec.parentProcessId > 0 Then Return ChildProcesses(spec.parentProcessId, spec.ProcessName).FirstOrDefault()
        If String.IsNullOrEmpty(spec.ProcessName) Then Return Nothing
        Return Process.GetProcessesByName(spec.ProcessName).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The children of parentId, by name when one is given. The parent id is the 4th field of
    ''' /proc/[id]/stat, counted after the ")" that closes the name.
    ''' </summary>
    Private Shared Function ChildProcesses(parentId As Integer, Optional processName As String = Nothing) As List(Of Process)
        Dim candidates = If(String.IsNullOrEmpty(processName), Process.GetProcesses(), Process.GetProcessesByName(processName))
        Return candidates.Where(
            Function(p)
                Try
                    ' Reads the Linux /proc stat line. Example: "1234 (my app) S 567 ..." becomes
                    ' "S 567 ..." after the last ")" and its space, and field 1 is 567. Taking the
                    ' last ")" copes with names that hold spaces or parentheses.
                    Dim stat = IO.File.ReadAllText($"/proc/{p.Id}/stat")
                    Return CInt(stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1)) = parentId
                Catch ex As IO.IOException
                    Return False
                End Try
            End Function).OrderBy(Function(p) p.Id).ToList()
    End Function

End Class

''' <summary>
''' ProcessNotFound means the search timed out. ProcessEnded means the process exited by itself.
''' ProcessKilled means a real termination ran. MonitoringCanceled means a loop handler asked to
''' stop.
''' </summary>
Public Enum MonitoringEndType
    ProcessNotFound
    ProcessEnded
    ProcessKilled
    MonitoringCanceled
End Enum

Public Class MonitoringResult
    Public Property EndType As MonitoringEndType
    Public Property TerminateReason As String
    Public Property KillProcessResult As String

    ''' <summary>
    ''' StreamWriter replaces any existing file. XmlSerializer writes the public properties.
    ''' </summary>
    Public Sub ToFile(path As String)
        Using writer As New IO.StreamWriter(path)
            Call New Xml.Serialization.XmlSerializer(GetType(MonitoringResult)).Serialize(writer, Me)
        End Using
    End Sub
End Class

#Region "Event args"
Public Class ProcessMonitoringStartedEventArgs
    Inherits EventArgs
End Class

Public Class ProcessMonitoringLoopEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Set by a ProcessMonitoringLoop handler and read by Run after the event returns. A new
    ''' instance is made for each pass, so the flags never carry over.
    ''' </summary>
    Public Property CancelMonitoring As Boolean
    Public Property KillMonitoredProcess As Boolean
End Class

Public Class KillingProcessEventArgs
    Inherits EventArgs
    Public Property Process As Process
    ''' <summary>
    ''' Copied from the settings, so handlers can tell that nothing will be ended.
    ''' </summary>
    Public Property SimulateKilling As Boolean
    Public Property IncludingChildProcesses As Boolean
End Class

Namespace ProcessLocation
    Public Class SearchingForProcessEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Copied from waitForProcess. It may be MinValue, which means no wait.
        ''' </summary>
        Public Property WaitTime As TimeSpan
    End Class

    Public Class ProcessLocatedEventArgs
        Inherits EventArgs
        Public Property LocatedProcess As Process
        Public Property FileMonitor As IFileMonitor
    End Class
End Namespace
#End Region
