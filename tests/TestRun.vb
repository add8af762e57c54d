<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parses and runs as Main does, against real processes.
''' </summary>
Friend Module TestRun

    Function Parse(ParamArray args As String()) As CommandlineArguments
        Dim clArgs As New CommandlineArguments
        Assert.True(New Parser(New ParserSettings With {.CaseSensitive = False, .MutuallyExclusive = True}).ParseArguments(args, clArgs))
        Return clArgs
    End Function

    Function RunMonitor(monitor As ProcessMonitor, ParamArray args As String()) As MonitoringResult
        Return monitor.Run(ConfigurationFactory.BuildConfiguration(Parse(args)), Nothing, "")
    End Function

    Function RunOn(process As Process, ParamArray args As String()) As MonitoringResult
        Return RunMonitor(New ProcessMonitor, {"--processId", process.Id.ToString}.Concat(args).ToArray())
    End Function

    Function BusyLoop() As Process
        Return Process.Start("sh", {"-c", "while :; do :; done"})
    End Function

    ''' <summary>
    ''' ended: no longer in /proc, or a zombie nobody reaps.
    ''' </summary>
    Function IsGone(processId As Integer) As Boolean
        Dim stat = $"/proc/{processId}/stat"
        Return Not IO.File.Exists(stat) OrElse IO.File.ReadAllText(stat).Contains(") Z ")
    End Function

    Function NewFolder() As String
        Return IO.Directory.CreateTempSubdirectory("pm").FullName
    End Function

End Module
