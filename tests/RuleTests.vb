''' <summary>
''' Checks that each termination rule ends a real process and names itself in TerminateReason.
''' AssertKilledBy runs the monitor through TestRun.RunOn and expects ProcessKilled with a reason
''' that starts with the rule name and a colon. It then waits for the process to exit. An idle sleep
''' and the busy shell loop from BusyLoop supply low and high CPU load.
''' </summary>
Public Class RuleTests

    Private Shared Sub AssertKilledBy(rule As String, process As Process, ParamArray args As String())
        Dim result = RunOn(process, args)
        Assert.Equal(MonitoringEndType.ProcessKilled, result.EndType)
        Assert.StartsWith(rule & ":", result.TerminateReason)
        ' Ending a killed process takes a moment, so up to 2 s is allowed for it to exit.
        Assert.True(process.WaitForExit(2000))
    End Sub

    <Fact>
    Sub RuntimeLimitKillsAndReportsTheRule()
        Dim monitor As New ProcessMonitor
        Dim triggered As New List(Of String)
        ' The event is expected exactly once, with ConditionIsMet true and the rule's friendly
        ' name.
        AddHandler monitor.AbortConditionMonitorTriggered, Sub(s, e) triggered.Add($"{e.ConditionIsMet} {e.SourceFriendlyName}")
        Dim sleeper = Process.Start("sleep", "30")
        Dim result = RunMonitor(monitor, "--processId", sleeper.Id.ToString, "--runtimeLimitSeconds", "1")
        Assert.Equal({"True Runtime limit"}, triggered)
        ' KillProcessResult takes the form ended id/name.
        Assert.Equal($"ended {sleeper.Id}/sleep", result.KillProcessResult)
        Assert.True(sleeper.WaitForExit(2000))
    End Sub

    <Fact>
    Sub CpuHighKillsBusyLoopButNotSleep()
        ' An idle sleep 3 stays under 20 percent CPU and ends by itself. The busy loop, checked
        ' with cpuCores 1, must be killed after 1 s above 20 percent.
        Assert.Equal(MonitoringEndType.ProcessEnded, RunOn(Process.Start("sleep", "3"), "--cpuUsageHighPercent", "20", "--cpuUsageHighTimespan", "1").EndType)
        AssertKilledBy("CPU usage high", BusyLoop(), "--cpuUsageHighPercent", "20", "--cpuUsageHighTimespan", "1", "--cpuCores", "1")
    End Sub

    <Fact>
    Sub CpuStaticKillsIdleProcess()
        ' sleep barely uses CPU, so its usage stays within a 2 percent static offset for the whole
        ' 1 s span.
        AssertKilledBy("CPU usage static", Process.Start("sleep", "30"), "--cpuUsageStaticPercentOffset", "2", "--cpuUsageStaticTimespan", "1")
    End Sub

    <Fact>
    Sub ThreadCpuKillsBusyLoop()
        ' The busy loop keeps one thread near a full core, which is above 50 percent when averaged
        ' over 2 s.
        AssertKilledBy("Thread CPU high", BusyLoop(), "--threadCpuCoreUsagePercent", "50", "--threadCpuCoreUsageTimespan", "1", "--threadCpuCoreUsageAveragingTimespan", "2")
    End Sub

    <Fact>
    Sub MemoryLowKillsSmallProcess()
        ' sleep uses far less than 100 MB, so the low-memory rule fires after 1 s.
        AssertKilledBy("Memory low", Process.Start("sleep", "30"), "--memoryUsageLowMegabytes", "100", "--memoryUsageLowTimespan", "1")
    End Sub

    <Fact>
    Sub FileNotModifiedKillsOnceMatchingWritesStop()
        Dim folder = NewFolder()
        ' Every 500 ms the writer appends to b.txt in all 12 rounds, but to a.log only in the
        ' first 6. Only *.log is watched, so the later b.txt writes must not hold off the rule.
        Dim writer = Task.Run(Sub()
                                  For i = 1 To 12
                                      If i <= 6 Then IO.File.AppendAllText(IO.Path.Combine(folder, "a.log"), "x")
                                      IO.File.AppendAllText(IO.Path.Combine(folder, "b.txt"), "x")
                                      Threading.Thread.Sleep(500)
                                  Next
                              End Sub)
        Dim watch = Stopwatch.StartNew()
        AssertKilledBy("File last modified", Process.Start("sleep", "30"), "--fileModifyDateStaticFilemask", folder & "/*.log", "--fileModifyDateStaticTimespan", "2")
        ' The last a.log write is at about 2.5 s, and adding the 2 s static span gives a kill near
        ' 4.5 s. Polling delay is allowed for by the window of 4.5 to 6.5 s.
        Assert.InRange(watch.Elapsed.TotalSeconds, 4.5, 6.5)
    End Sub

    <Fact>
    Sub FileContainingTextCountsOldFilesOnlyWhenAsked()
        Dim folder = NewFolder()
        Dim old = IO.Path.Combine(folder, "old.log")
        ' old.log already contains ERROR and is dated an hour back.
        IO.File.WriteAllText(old, "ERROR")
        IO.File.SetLastWriteTime(old, DateTime.Now.AddHours(-1))
        Dim args = {"--fileContainsStringFilemask", folder & "/*.log", "--fileContainsStringStrings", "ERROR", "FATAL"}
        Dim watch = Stopwatch.StartNew()
        ' With monitorExistingFiles the old file counts, so the kill comes within 2 s.
        AssertKilledBy("File contains text", Process.Start("sleep", "30"), args.Append("--monitorExistingFiles").ToArray())
        Assert.True(watch.Elapsed.TotalSeconds < 2)

        ' Without that option old.log is ignored, so the kill waits for new.log, which is written
        ' with FATAL after 2.5 s.
        Task.Delay(2500).ContinueWith(Sub(t) IO.File.WriteAllText(IO.Path.Combine(folder, "new.log"), "FATAL"))
        watch.Restart()
        AssertKilledBy("File contains text", Process.Start("sleep", "30"), args)
        Assert.True(watch.Elapsed.TotalSeconds > 2.5)
    End Sub

End Class
