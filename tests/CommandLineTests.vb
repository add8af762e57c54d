''' <summary>
''' Checks command-line handling: the usage text Main prints for bad input, and how
''' ConfigurationFactory turns parsed options into settings. The first test captures console output
''' by swapping Console.Out around a Main.Main call, then compares that output with the property
''' names of CommandlineArguments. The second test parses one long argument list through
''' TestRun.Parse and reads each value back from the built configuration.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Sub UsageTextListsEveryOptionForNoUnknownOrExclusiveArguments()
        ' The usage text is built for a width of 60, so every line must fit within 60 characters
        ' once trailing whitespace is trimmed. The text is split on LF only, so TrimEnd also
        ' removes any CR.
        Dim text = Main.GetUsageText(60)
        Assert.StartsWith("ProcessMonitor", text)
        Assert.All(text.Split(vbLf), Sub(line) Assert.InRange(line.TrimEnd().Length, 0, 60))
        ' Three inputs are tried: no arguments, an unknown option, and processId given together
        ' with processName. The test expects each of them to print the usage text instead of
        ' monitoring.
        For Each args In {New String() {}, New String() {"--nosuchoption"}, New String() {"--processId", "1", "--processName", "sleep"}}
            Dim output As New IO.StringWriter
            Console.SetOut(output)
            Main.Main(args)
            ' Standard output is put back with AutoFlush on; otherwise later console output would
            ' still go into this StringWriter.
            Console.SetOut(New IO.StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            ' Each public property of CommandlineArguments is taken as an option name followed by
            ' a space. A new property therefore fails this test until the usage text lists it.
            For Each optionName In GetType(CommandlineArguments).GetProperties().Select(Function(p) p.Name)
                Assert.Contains($"--{optionName} ", output.ToString())
            Next
            ' Monitoring must not start for any of these inputs.
            Assert.DoesNotContain("Monitoring results", output.ToString())
        Next
    End Sub

    <Fact>
    Sub OptionsReachTheirSettingsCaseInsensitive()
        ' Option names vary in case, such as PROCESSNAME and cpuusagehightimespan, to show that
        ' case is ignored. fileContainsStringStrings takes two values. memoryUsePrivateWorkingSet,
        ' killChildProcesses and simulateTermination are flags with no value.
        Dim settings = ConfigurationFactory.BuildConfiguration(Parse(
            "--PROCESSNAME", "sleep", "--parentProcessId", "7", "--waitForProcess", "1500", "--runtimeLimitSeconds", "3",
            "--noRespondingGuiSeconds", "4", "--cpuCores", "2", "--cpuUsageHighPercent", "20", "--cpuusagehightimespan", "5",
            "--threadCpuCoreUsageAveragingTimespan", "6", "--memoryUsePrivateWorkingSet", "--memoryUsageStaticMegabytesOffset", "8",
            "--fileModifyDateStaticFilemask", "/tmp/logs/*.log", "--fileModifyDateStaticTimespan", "9",
            "--fileContainsStringFilemask", "/tmp/out/*.txt", "--fileContainsStringStrings", "ERROR", "FATAL",
            "--killChildProcesses", "--simulateTermination", "--childProcessesWaitForEndTimeSec", "10"))
        With settings
            ' waitForProcess 1500 is read as milliseconds and gives 00:00:01.5000000;
            ' parentProcessId is compared as text.
            Assert.Equal({"sleep", "7", "00:00:01.5000000"}, {.ProcessSpecification.ProcessName, .ProcessSpecification.parentProcessId.ToString, .ProcessSpecification.waitForProcess.ToString})
            ' Second-based options become TimeSpans, so 3 and 4 come back as TotalSeconds.
            Assert.Equal({3.0, 4.0}, {.TerminationTriggerRules.runtimeLimit.TotalSeconds, .TerminationTriggerRules.NoRespondingGuiTimespan.TotalSeconds})
            ' The CPU and memory thresholds keep the numbers as given: 2 cores, 20 percent over
            ' timespan 5, averaging 6, and a static memory offset of 8.
            Assert.Equal({2, 20, 5, 6, 8}, {.TerminationTriggerRules.CpuUsage.Cores, .TerminationTriggerRules.CpuUsage.HighPercent.units, .TerminationTriggerRules.CpuUsage.HighPercent.timespan,
                         .TerminationTriggerRules.CpuUsage.ThreadCpuCoreHighPercent.averagingTimespan, .TerminationTriggerRules.MemoryUsage.StaticMbOffset.units})
            With .TerminationTriggerRules.FileMonitoring
                Assert.Equal({"/tmp/logs", "*.log", "/tmp/out", "*.txt"}, {.LastModifiedDateChanges.Path, .LastModifiedDateChanges.FileMask, .ContainingText.Path, .ContainingText.FileMask})
                ' TriggerData is an Object holding each rule's own data: the number 9 for
                ' last-modified, and the string array for containing-text.
                Assert.Equal(9, CInt(.LastModifiedDateChanges.TriggerData))
                Assert.Equal({"ERROR", "FATAL"}, CType(.ContainingText.TriggerData, String()))
            End With
            Assert.True(.TerminationTriggerRules.MemoryUsage.UsePrivateWorkingSet AndAlso .killChildProcesses AndAlso .simulateProcessTermination)
            Assert.Equal(10, .childProcessesWaitForEndTimeSec)
        End With

        ' A build with few options shows the defaults: a wait of 0 maps to TimeSpan.MinValue
        ' rather than Zero, an unset runtime limit is Zero, and an unset file rule has a null
        ' FileMask.
        Dim defaults = ConfigurationFactory.BuildConfiguration(Parse("--processId", "1", "--waitForProcess", "0"))
        Assert.Equal(TimeSpan.MinValue, defaults.ProcessSpecification.waitForProcess)
        Assert.Equal(TimeSpan.Zero, defaults.TerminationTriggerRules.runtimeLimit)
        Assert.Null(defaults.TerminationTriggerRules.FileMonitoring.ContainingText.FileMask)
    End Sub

End Class
