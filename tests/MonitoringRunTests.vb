''' <summary>
''' Runs ProcessMonitor end to end against real sleep processes through TestRun.RunMonitor, then
''' checks the MonitoringResult and the events raised. Handlers attached before Run capture event
''' data: the located process and the wait time while searching. The loop event's flags are set to
''' cancel monitoring or to kill the process.
''' </summary>
Public Class MonitoringRunTests

    <Fact>
    Sub RunFindsChildByNameAndEndsWhenItEnds()
        ' sleep 1 is a child of the test runner, so processName together with parentProcessId must
        ' pick it out even if other sleep processes are running.
        Dim child = Process.Start("sleep", "1")
        Dim monitor As New ProcessMonitor
        Dim located As Process = Nothing
        AddHandler monitor.ProcessLocated, Sub(s, e) located = e.LocatedProcess
        Dim result = RunMonitor(monitor, "--processName", "sleep", "--parentProcessId", Environment.ProcessId.ToString, "--runtimeLimitSeconds", "30")
        Assert.Equal(MonitoringEndType.ProcessEnded, result.EndType)
        Assert.Equal(child.Id, located.Id)
        ' The 30 s limit outlasts the child, so the run ends as ProcessEnded; it is the only
        ' condition set, so exactly one condition line is reported.
        Assert.Contains(" - Runtime limit.....: ", monitor.MonitorConditionsInfo.Single())
    End Sub

    <Fact>
    Sub MissingProcessIsNotFoundOnceTheWaitHasPassed()
        Dim watch = Stopwatch.StartNew()
        ' A process id that should not exist, with no wait, must give ProcessNotFound within a
        ' second.
        Assert.Equal(MonitoringEndType.ProcessNotFound, RunMonitor(New ProcessMonitor, "--processId", "2147483000").EndType)
        Assert.True(watch.ElapsedMilliseconds < 1000)
        Dim waited As TimeSpan
        Dim monitor As New ProcessMonitor
        AddHandler monitor.SearchingForProcess, Sub(s, e) waited = e.WaitTime
        ' waitForProcess 1500 ms reaches SearchingForProcess as a WaitTime of 1.5 s, and Run must
        ' not return before that time has passed.
        Assert.Equal(MonitoringEndType.ProcessNotFound, RunMonitor(monitor, "--processName", "pmNeverThere", "--waitForProcess", "1500").EndType)
        Assert.Equal(1.5, waited.TotalSeconds)
        Assert.True(watch.ElapsedMilliseconds >= 1500)
    End Sub

    <Fact>
    Sub StaleResultFileIsDeletedAndResultSavedAsXml()
        Dim path = IO.Path.Combine(NewFolder(), "result.xml")
        IO.File.WriteAllText(path, "stale")
        ' Run is given the result path and is expected to delete the old file there, even though
        ' no process is found.
        Dim result = New ProcessMonitor().Run(ConfigurationFactory.BuildConfiguration(Parse("--processId", "2147483000")), Nothing, path)
        Assert.False(IO.File.Exists(path))
        ' ToFile writes XML that XmlSerializer reads back, with EndType restored by its name.
        result.KillProcessResult = "ended 1/x"
        result.ToFile(path)
        Dim saved As MonitoringResult = New Xml.Serialization.XmlSerializer(GetType(MonitoringResult)).Deserialize(New IO.StringReader(IO.File.ReadAllText(path)))
        Assert.Equal({"ProcessNotFound", "ended 1/x"}, {saved.EndType.ToString, saved.KillProcessResult})
    End Sub

    <Fact>
    Sub LoopRequestsCancelOrKillTheProcess()
        Dim sleeper = Process.Start("sleep", "30")
        Dim monitor As New ProcessMonitor
        ' CancelMonitoring stops monitoring without touching the process, so sleep 30 still runs
        ' and is reused for the kill case.
        AddHandler monitor.ProcessMonitoringLoop, Sub(s, e) e.CancelMonitoring = True
        Assert.Equal(MonitoringEndType.MonitoringCanceled, RunMonitor(monitor, "--processId", sleeper.Id.ToString).EndType)
        Assert.False(sleeper.HasExited)

        monitor = New ProcessMonitor
        AddHandler monitor.ProcessMonitoringLoop, Sub(s, e) e.KillMonitoredProcess = True
        Dim result = RunMonitor(monitor, "--processId", sleeper.Id.ToString)
        Assert.Equal({"ProcessKilled", "killed by user"}, {result.EndType.ToString, result.TerminateReason})
        Assert.True(sleeper.WaitForExit(2000))
    End Sub

End Class
