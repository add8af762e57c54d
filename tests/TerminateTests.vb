''' <summary>
''' Checks how a triggered runtime limit ends processes: with child processes, in simulation mode,
''' and with the stop-script option that also ends SLDWORKS and tcserver processes. Each test starts
''' real processes and runs the monitor. It then checks which processes are gone and reads the
''' KillProcessResult text.
''' </summary>
Public Class TerminateTests

    <Fact>
    Sub KillChildProcessesEndsTheChildrenToo()
        Dim shell = Process.Start("sh", {"-c", "sleep 30 & sleep 30 & wait"})
        Threading.Thread.Sleep(500)
        ' In /proc/id/stat the field after the state letter S is the parent id, which identifies
        ' the shell's children. The 500 ms pause gives the shell time to start both sleeps.
        Dim children = Process.GetProcessesByName("sleep").Where(Function(p) IO.File.ReadAllText($"/proc/{p.Id}/stat").Contains($") S {shell.Id} ")).ToList()
        Assert.Equal(2, children.Count)
        Dim result = RunOn(shell, "--runtimeLimitSeconds", "1", "--killChildProcesses")
        Assert.True(shell.WaitForExit(2000))
        Assert.All(children, Sub(c) Assert.True(IsGone(c.Id)))
        ' KillProcessResult lists each child it ended, in the form ended id/sleep.
        Assert.Contains($"ended {children(1).Id}/sleep", result.KillProcessResult)
    End Sub

    <Fact>
    Sub SimulatedTerminationEndsNothingAndMonitoringGoesOn()
        Dim monitor As New ProcessMonitor
        Dim simulated As Boolean
        AddHandler monitor.KillingProcess, Sub(s, e) simulated = e.SimulateKilling
        Dim sleeper = Process.Start("sleep", "3")
        Dim result = RunMonitor(monitor, "--processId", sleeper.Id.ToString, "--runtimeLimitSeconds", "1", "--simulateTermination")
        ' KillingProcess reports SimulateKilling, and monitoring goes on until sleep 3 ends by
        ' itself with exit code 0. The result text then starts with simulated.
        Assert.True(simulated)
        Assert.Equal(MonitoringEndType.ProcessEnded, result.EndType)
        Assert.StartsWith("simulated", result.KillProcessResult)
        Assert.Equal(0, sleeper.ExitCode)
    End Sub

    <Fact>
    Sub StopScriptRunsThenSolidWorksAndTCServerAreEnded()
        Dim folder = NewFolder()
        Dim script = IO.Path.Combine(folder, "stop.sh")
        ' The script only creates a marker file, which shows afterwards that it ran.
        IO.File.WriteAllText(script, $"#!/bin/sh{vbLf}touch {folder}/stopped{vbLf}")
        IO.File.SetUnixFileMode(script, IO.UnixFileMode.UserRead Or IO.UnixFileMode.UserWrite Or IO.UnixFileMode.UserExecute)
        Dim others = {"SLDWORKS", "tcserver"}.Select(
            Function(name)
                ' Copies of /bin/sleep give processes that run under the names SLDWORKS and
                ' tcserver.
                IO.File.Copy("/bin/sleep", IO.Path.Combine(folder, name))
                Return Process.Start(IO.Path.Combine(folder, name), "30")
            End Function).ToList()
        Dim sleeper = Process.Start("sleep", "30")
        Dim result = RunOn(sleeper, "--runtimeLimitSeconds", "1", "--UseCMMStopMethod", "--CMMStopBatFile", script, "--CMMStopSolidWorksOnEnd", "--KillTCServerProcessOnEnd")
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "stopped")))
        Assert.All(others.Append(sleeper), Sub(p) Assert.True(p.WaitForExit(2000)))
        ' The expected order is: the script run, the monitored process ended, then SLDWORKS, then
        ' tcserver.
        Assert.Equal($"ran {script}, ended {sleeper.Id}/sleep, ended {others(0).Id}/SLDWORKS, ended {others(1).Id}/tcserver", result.KillProcessResult)
    End Sub

End Class
