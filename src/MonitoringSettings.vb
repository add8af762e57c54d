Namespace Configuration

    Public Class MonitoringSettings
        Public ProcessSpecification As New ProcessSpecification
        Public TerminationTriggerRules As New TerminationTriggerRules
        Public killChildProcesses As Boolean
        Public simulateProcessTermination As Boolean
        Public UseCMMStopMethod As Boolean
        Public CMMStopBatFile As String
        Public CMMStopSolidWorksOnEnd As Boolean
        Public childProcessesWaitForEndTimeSec As Integer
        Public KillTCServerProcessOnEnd As Boolean
    End Class

    Public Class ProcessSpecification
        Public parentProcessId As Integer
        Public ProcessId As Integer
        Public ProcessName As String
        ''' <summary>
        ''' MinValue: the process must be running now.
        ''' </summary>
        Public waitForProcess As TimeSpan = TimeSpan.MinValue
    End Class

    ''' <summary>
    ''' A TimeSpan of Zero switches its rule off.
    ''' </summary>
    Public Class TerminationTriggerRules
        Public runtimeLimit As TimeSpan = TimeSpan.Zero
        Public NoRespondingGuiTimespan As TimeSpan = TimeSpan.Zero
        Public CpuUsage As New CpuUsage
        Public MemoryUsage As New MemoryUsage
        Public FileMonitoring As New FileMonitoring
    End Class

    Public Class CpuUsage
        ''' <summary>
        ''' 0 or less: Environment.ProcessorCount.
        ''' </summary>
        Public Cores As Integer
        Public HighPercent, LowPercent, StaticPercentOffset, ThreadCpuCoreHighPercent As New UsageRule
    End Class

    Public Class MemoryUsage
        Public UsePrivateWorkingSet As Boolean
        Public HighMb, LowMb, StaticMbOffset As New UsageRule
    End Class

    ''' <summary>
    ''' A threshold held for timespan seconds, measured as the mean over averagingTimespan seconds.
    ''' </summary>
    Public Class UsageRule
        Public units, timespan, averagingTimespan As Integer

        Public ReadOnly Property IsActive As Boolean
            Get
                Return units > 0 AndAlso timespan > 0
            End Get
        End Property
    End Class

    Public Class FileMonitoring
        Public IncludingExistingFiles As Boolean
        Public LastModifiedDateChanges, ContainingText As New FileRule
    End Class

    Public Class FileRule
        Public Path, FileMask As String
        Public TriggerData As Object

        ''' <summary>
        ''' splits "dir/*.log" into Path and FileMask; Nothing or "" leaves the rule off.
        ''' </summary>
        Public Sub SetPathWithFileMask(pathWithFileMask As String)
            If String.IsNullOrEmpty(pathWithFileMask) Then Return
            Path = IO.Path.GetDirectoryName(IO.Path.GetFullPath(pathWithFileMask))
            FileMask = IO.Path.GetFileName(pathWithFileMask)
        End Sub
    End Class

End Namespace
