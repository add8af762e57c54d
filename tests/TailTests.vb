''' <summary>
''' Checks tailing of a text file while a process is monitored. Tail sets Main.clArgs from the
''' options and lets Main's ProcessLocated handler start the FileMonitor. It then runs the monitor
''' until the process ends, stops the file monitor, and returns every FileMonitoringEvent it queued.
''' </summary>
Public Class TailTests

    ''' <summary>
    ''' runs the monitor on the process with a tail started from Main's ProcessLocated handler.
    ''' </summary>
    Private Shared Function Tail(process As Process, ParamArray args As String()) As List(Of FileMonitoringEventArgs)
        ' The ProcessLocated handler reads the shared Main.clArgs, so it must be set before Run.
        Main.clArgs = Parse(args)
        ' Events may arrive on another thread, hence a concurrent queue.
        Dim events As New Concurrent.ConcurrentQueue(Of FileMonitoringEventArgs)
        Using fileMonitor As New FileMonitor(Main.clArgs.tailTextFile, False, False)
            AddHandler fileMonitor.FileMonitoringEvent, Sub(s, e) events.Enqueue(e)
            Dim monitor As New ProcessMonitor
            AddHandler monitor.ProcessLocated, AddressOf Main.ProcessMonitorProcessLocated
            monitor.Run(ConfigurationFactory.BuildConfiguration(Parse("--processId", process.Id.ToString)), fileMonitor, "")
            fileMonitor.StopMonitoring()
        End Using
        Return events.ToList()
    End Function

    <Fact>
    Sub NewLinesAreRaisedOldOnesNot()
        Dim file = IO.Path.Combine(NewFolder(), "run.log")
        IO.File.WriteAllText(file, "old" & vbLf)
        ' The script writes one, then two with CRLF, then a partial thr that ee later completes
        ' into three. Both CRLF and LF end a line, and the existing old line must not be raised.
        Dim writer = Process.Start("sh", {"-c", $"sleep 1; echo one >> {file}; printf 'two\r\nthr' >> {file}; sleep 1; echo ee >> {file}; sleep 1"})
        Dim events = Tail(writer, "--tailTextFile", file, "--tailForceMilliseconds", "200")
        Assert.Equal({"one", "two", "three"}, events.Where(Function(e) e.EventKind = FileMonitoringEventKind.NewContent).SelectMany(Function(e) e.AddedLines))
        ' StopMonitoring raises a last MonitoringStopped event for the file.
        Assert.Equal(FileMonitoringEventKind.MonitoringStopped, events.Last().EventKind)
        Assert.Equal(file, events.Last().FilePath)
    End Sub

    <Fact>
    Sub WaitingWithinTimespanIsCanceledWhenTheFileNeverComes()
        Dim file = IO.Path.Combine(NewFolder(), "never.log")
        ' The file never appears, so waiting is canceled after the 1 s wait while sleep 3 is still
        ' running.
        Dim events = Tail(Process.Start("sleep", "3"), "--tailTextFile", file, "--tailTextFileWaitTimeSec", "1")
        Assert.Equal({FileMonitoringEventKind.WaitingForFileWithinTimespan, FileMonitoringEventKind.WaitingForFileCanceled}, events.Select(Function(e) e.EventKind))
        Assert.Equal(1, events(0).FileWaitTimeSec)
    End Sub

End Class
