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
    ''' ended within 2 s: no longer in /proc, or a zombie nobody reaps. A killed process takes a moment to end.
    ''' </summary>
    Function IsGone(processId As Integer) As Boolean
        Dim stat = $"/proc/{processId}/stat"
        Return Threading.SpinWait.SpinUntil(
            Function()
                Try
                    Return IO.File.ReadAllText(stat).Contains(") Z ")
                Catch ex As IO.IOException
                    Return True
                End Try
            End Function, 2000)
    End Function

    Function NewFolder() As String
        Return IO.Directory.CreateTempSubdirectory("pm").FullName
    End Function

End Module
