' Turns parsed command-line arguments into a MonitoringSettings object covering which process to
' watch, the termination trigger rules (runtime, unresponsive GUI, CPU, memory, file changes) and
' what to do when monitoring ends. The one shared function keeps no state: each call creates a new
' settings object and fills it field by field from the arguments. Main calls it only after parsing
' succeeds and hands the result to the process monitor's Run.
Imports VALSALOR.Tools.ProcessMonitoring.Configuration

Public Class ConfigurationFactory

    ''' <summary>
    ''' builds a configuration object from given process monitor commandline arguments.
    ''' </summary>
    Public Shared Function BuildConfiguration(ByVal clArgs As CommandlineArguments) As MonitoringSettings
        Dim Configuration = New MonitoringSettings()

        With Configuration.ProcessSpecification
            .parentProcessId = clArgs.parentProcessId
            .ProcessId = clArgs.processId
            .ProcessName = clArgs.processName
            ' The wait is read in milliseconds, while the runtime and GUI limits below are read in
            ' seconds; 5000 becomes a 5-second TimeSpan. A value of zero or less leaves the
            ' MonitoringSettings default untouched.
            If clArgs.waitForProcess > 0 Then
                .waitForProcess = TimeSpan.FromMilliseconds(clArgs.waitForProcess)
            End If
        End With

        With Configuration.TerminationTriggerRules
            ' For example, 90 becomes 00:01:30. A zero or negative limit is skipped, so the
            ' default stays in place.
            If clArgs.runtimeLimitSeconds > 0 Then
                .runtimeLimit = TimeSpan.FromSeconds(clArgs.runtimeLimitSeconds)
            End If
            If clArgs.noRespondingGuiSeconds > 0 Then
                .NoRespondingGuiTimespan = TimeSpan.FromSeconds(clArgs.noRespondingGuiSeconds)
            End If

            'set the cpu usage portion of the termination trigger rule
            .CpuUsage.Cores = clArgs.cpuCores

            ' Unlike the limits above, the CPU thresholds have no "greater than zero" check, so
            ' zeros are copied exactly as given. Each threshold is a triple of units, timespan and
            ' averagingTimespan.
            .CpuUsage.HighPercent.units = clArgs.cpuUsageHighPercent
            .CpuUsage.HighPercent.timespan = clArgs.cpuUsageHighTimespan
            .CpuUsage.HighPercent.averagingTimespan = clArgs.cpuUsageHighAveragingTimespan

            .CpuUsage.LowPercent.units = clArgs.cpuUsageLowPercent
            .CpuUsage.LowPercent.timespan = clArgs.cpuUsageLowTimespan
            .CpuUsage.LowPercent.averagingTimespan = clArgs.cpuUsageLowAveragingTimespan

            .CpuUsage.StaticPercentOffset.units = clArgs.cpuUsageStaticPercentOffset
            .CpuUsage.StaticPercentOffset.timespan = clArgs.cpuUsageStaticTimespan
            .CpuUsage.StaticPercentOffset.averagingTimespan = clArgs.cpuUsageStaticAveragingTimespan

            .CpuUsage.ThreadCpuCoreHighPercent.units = clArgs.threadCpuCoreUsagePercent
            .CpuUsage.ThreadCpuCoreHighPercent.timespan = clArgs.threadCpuCoreUsageTimespan
            .CpuUsage.ThreadCpuCoreHighPercent.averagingTimespan = clArgs.threadCpuCoreUsageAveragingTimespan

            'set the memory usage portion of the termination trigger rule
            .MemoryUsage.UsePrivateWorkingSet = clArgs.memoryUsePrivateWorkingSet

            ' The memory thresholds follow the same unguarded units, timespan and averaging triple
            ' as the CPU block.
            .MemoryUsage.HighMb.units = clArgs.memoryUsageHighMegabytes
            .MemoryUsage.HighMb.timespan = clArgs.memoryUsageHighTimespan
            .MemoryUsage.HighMb.averagingTimespan = clArgs.memoryUsageHighAveragingTimespan

            .MemoryUsage.LowMb.units = clArgs.memoryUsageLowMegabytes
            .MemoryUsage.LowMb.timespan = clArgs.memoryUsageLowTimespan
            .MemoryUsage.LowMb.averagingTimespan = clArgs.memoryUsageLowAveragingTimespan

            .MemoryUsage.StaticMbOffset.units = clArgs.memoryUsageStaticMegabytesOffset
            .MemoryUsage.StaticMbOffset.timespan = clArgs.memoryUsageStaticTimespan
            .MemoryUsage.StaticMbOffset.averagingTimespan = clArgs.memoryUsageStaticAveragingTimespan

            .FileMonitoring.IncludingExistingFiles = clArgs.monitorExistingFiles

            ' The file mask string goes through SetPathWithFileMask, not plain assignment. The
            ' trigger data is a timespan here, but for the ContainingText rule below it is the
            ' search strings.
            .FileMonitoring.LastModifiedDateChanges.SetPathWithFileMask(clArgs.fileModifyDateStaticFilemask)
            .FileMonitoring.LastModifiedDateChanges.TriggerData = clArgs.fileModifyDateStaticTimespan

            .FileMonitoring.ContainingText.SetPathWithFileMask(clArgs.fileContainsStringFilemask)
            .FileMonitoring.ContainingText.TriggerData = clArgs.fileContainsStringStrings
        End With

        With Configuration
            ' These end-of-run options are top-level settings, not trigger rules, so they are
            ' copied outside the TerminationTriggerRules block.
            .killChildProcesses = clArgs.killChildProcesses
            .simulateProcessTermination = clArgs.simulateTermination
            .UseCMMStopMethod = clArgs.UseCMMStopMethod
            .CMMStopBatFile = clArgs.CMMStopBatFile
            .CMMStopSolidWorksOnEnd = clArgs.CMMStopSolidWorksOnEnd
            .childProcessesWaitForEndTimeSec = clArgs.childProcessesWaitForEndTimeSec
            .KillTCServerProcessOnEnd = clArgs.KillTCServerProcessOnEnd
        End With

        Return Configuration
    End Function

End Class
