Imports VALSALOR.Tools.ProcessMonitoring.Configuration

Namespace AbortConditionMonitoring

    ''' <summary>
    ''' Carries one change of a monitor's state to event handlers. ConditionIsMet is the monitor's
    ''' new IsMet value, so handlers see both the rule becoming met and the rule ceasing to be met.
    ''' </summary>
    Public Class AbortConditionMonitorTriggeredEventArgs
        Inherits EventArgs
        Public Property ConditionIsMet As Boolean
        Public Property SourceFriendlyName As String
        Public Property SourceMonitoringConditions As String
    End Class

    ''' <summary>
    ''' One termination rule: met once its test has held without a break for holdTime, reset when
    ''' the test fails.
    ''' </summary>
    Public Class AbortConditionMonitor
        Public ReadOnly Property FriendlyName As String
        Public ReadOnly Property MonitoringConditions As String
        Public Property IsMet As Boolean
        ''' <summary>
        ''' Zero for rules whose test already measures a duration itself (runtime, file age). Such a
        ''' rule is met on the first check its test passes.
        ''' </summary>
        Private ReadOnly holdTime As TimeSpan
        Private ReadOnly test As Func(Of Boolean)
        ''' <summary>
        ''' MaxValue means the test is not holding. Otherwise it is the time of the first passing
        ''' test in the current unbroken run. While it is MaxValue, the comparison in Check stays
        ''' False.
        ''' </summary>
        Private heldSince As DateTime = DateTime.MaxValue

        Public Sub New(friendlyName As String, monitoringConditions As String, holdTime As TimeSpan, test As Func(Of Boolean))
            Me.FriendlyName = friendlyName
            Me.MonitoringConditions = monitoringConditions
            Me.holdTime = holdTime
            Me.test = test
        End Sub

        ''' <summary>
        ''' tests once and returns whether IsMet changed. A test that fails to read (the process or a
        ''' file is going away) changes nothing.
        ''' </summary>
        Public Function Check() As Boolean
            ' Read once, so the run start and the comparison below use the same instant.
            Dim now = DateTime.Now
            Try
                ' A failing test ends the run. A passing test sets the start only when no run is
                ' open, so consecutive passes keep the earliest time.
                If Not test() Then
                    heldSince = DateTime.MaxValue
                ElseIf heldSince = DateTime.MaxValue Then
                    heldSince = now
                End If
            Catch ex As Exception
                ' heldSince and IsMet are left untouched, so one unreadable sample neither starts
                ' nor breaks a run.
                Return False
            End Try
            ' Example: holdTime is 30 s and the test first passes at 10:00:00. At 10:00:29 the
            ' check is 10:00:00 <= 09:59:59, which is False. At 10:00:30 it is True.
            Dim met = heldSince <= now - holdTime
            ' Only transitions are reported, so the caller raises one event per change rather than
            ' one per check.
            If met = IsMet Then Return False
            IsMet = met
            Return True
        End Function

        ''' <summary>
        ''' one monitor for every active rule.
        ''' </summary>
        Public Shared Function Build(rules As TerminationTriggerRules, process As Process) As List(Of AbortConditionMonitor)
            Dim monitors As New List(Of AbortConditionMonitor)
            If rules.runtimeLimit > TimeSpan.Zero Then
                ' StartTime is read anew on every test, and elapsed time only grows. Once met,
                ' this rule stays met.
                monitors.Add(New AbortConditionMonitor("Runtime limit", $"runtime >= {rules.runtimeLimit}", TimeSpan.Zero, Function() DateTime.Now - process.StartTime >= rules.runtimeLimit))
            End If
            If rules.NoRespondingGuiTimespan > TimeSpan.Zero Then
                ' The hold time is the rule's own timespan, so Responding must be False on every
                ' check for that whole span.
                monitors.Add(New AbortConditionMonitor("GUI not responding", $"not responding for {rules.NoRespondingGuiTimespan}", rules.NoRespondingGuiTimespan, Function() Not process.Responding))
            End If

            Dim cpu = rules.CpuUsage
            ' The divisor turns percent of one core into percent of the chosen cores. Example: a 2
            ' s CPU gain over 1 s is 200 % of a core, which is 50 % with 4 cores.
            Dim cores = If(cpu.Cores > 0, cpu.Cores, Environment.ProcessorCount)
            ' A factory, not a measure. Each AddUsageRule call invokes it, so every active CPU
            ' rule gets its own BusiestCorePercent closure and its own previous reading. A shared
            ' closure would let one rule's reading reset another rule's baseline.
            Dim cpuPercent = Function() As Func(Of Double)
                                 ' The process total sits under the single key 0, so "busiest" is
                                 ' simply the whole process.
                                 Dim corePercent = BusiestCorePercent(Function() New Dictionary(Of Integer, TimeSpan) From {{0, process.TotalProcessorTime}})
                                 Return Function() corePercent() / cores
                             End Function
            AddUsageRule(monitors, "CPU usage", "%", cpu.HighPercent, ">", cpuPercent)
            AddUsageRule(monitors, "CPU usage", "%", cpu.LowPercent, "<", cpuPercent)
            AddUsageRule(monitors, "CPU usage", "%", cpu.StaticPercentOffset, "+-", cpuPercent)
            AddUsageRule(monitors, "Thread CPU", "% of a core", cpu.ThreadCpuCoreHighPercent, ">",
                         Function() BusiestCorePercent(Function() process.Threads.Cast(Of ProcessThread).ToDictionary(Function(t) t.Id, Function(t) t.TotalProcessorTime)))

            Dim usePrivate = rules.MemoryUsage.UsePrivateWorkingSet
            Dim megabytes = Function() As Func(Of Double)
                                ' 1048576 bytes per MB. The flag chooses PrivateMemorySize64 or
                                ' WorkingSet64, and the value is read fresh on each call.
                                Return Function() If(usePrivate, process.PrivateMemorySize64, process.WorkingSet64) / 1048576
                            End Function
            AddUsageRule(monitors, "Memory", "MB", rules.MemoryUsage.HighMb, ">", megabytes)
            AddUsageRule(monitors, "Memory", "MB", rules.MemoryUsage.LowMb, "<", megabytes)
            AddUsageRule(monitors, "Memory", "MB", rules.MemoryUsage.StaticMbOffset, "+-", megabytes)

            ' monitoringStart is fixed when the monitors are built. Both file rules measure file
            ' ages against it.
            Dim files = rules.FileMonitoring, monitoringStart = DateTime.Now
            ' The directory is enumerated anew on each call. A missing directory throws, and Check
            ' then reports no change.
            Dim written = Function(rule As FileRule) New IO.DirectoryInfo(rule.Path).EnumerateFiles(rule.FileMask).Where(Function(f) files.IncludingExistingFiles OrElse f.LastWriteTime >= monitoringStart)
            Dim modified = files.LastModifiedDateChanges
            ' TriggerData holds the seconds as an Object. The rule exists only with a mask and a
            ' positive number of seconds.
            If Not String.IsNullOrEmpty(modified.FileMask) AndAlso CInt(modified.TriggerData) > 0 Then
                Dim unchanged = TimeSpan.FromSeconds(CInt(modified.TriggerData))
                monitors.Add(New AbortConditionMonitor("File last modified", $"no {modified.FileMask} in {modified.Path} written for {unchanged.TotalSeconds} sec", TimeSpan.Zero,
                    Function() DateTime.Now - written(modified).Select(Function(f) f.LastWriteTime).DefaultIfEmpty(monitoringStart).Max() >= unchanged))
            End If
            ' TryCast yields Nothing unless TriggerData is a String array, which leaves the rule
            ' off.
            Dim containing = files.ContainingText, strings = TryCast(containing.TriggerData, String())
            If Not String.IsNullOrEmpty(containing.FileMask) AndAlso strings IsNot Nothing AndAlso strings.Length > 0 Then
                monitors.Add(New AbortConditionMonitor("File contains text", $"a {containing.FileMask} in {containing.Path} holds {String.Join(" or ", strings)}", TimeSpan.Zero,
                    Function() written(containing).Select(Function(f) ReadShared(f.FullName)).Any(Function(text) strings.Any(Function(s) text.Contains(s)))))
            End If
            Return monitors
        End Function

        ''' <summary>
        ''' High (">"): the mean is above units; Low ("<"): below; Static ("+-"): it stays within
        ''' units of the mean where the run began, and a larger move starts a new run. The mean is
        ''' taken over the samples of the last averagingTimespan seconds, the last sample when 0.
        ''' </summary>
        Private Shared Sub AddUsageRule(monitors As List(Of AbortConditionMonitor), figure As String, unit As String, rule As UsageRule, comparison As String, newMeasure As Func(Of Func(Of Double)))
            If Not rule.IsActive Then Return
            ' Built here, once per rule. For CPU rules this takes the first reading now, at build
            ' time.
            Dim measure = newMeasure()
            Dim samples As New List(Of (Time As DateTime, Value As Double))
            ' NaN makes the first static comparison False, because any difference with NaN is NaN.
            ' That first test fails and sets the baseline.
            Dim runStart = Double.NaN
            Dim test = Function()
                           Dim now = DateTime.Now
                           ' The new sample is added before pruning, so the list is never empty
                           ' for Average. With averagingTimespan 0, only samples timed exactly now
                           ' survive.
                           samples.Add((now, measure()))
                           samples.RemoveAll(Function(s) s.Time < now.AddSeconds(-rule.averagingTimespan))
                           Dim value = samples.Average(Function(s) s.Value)
                           If comparison = ">" Then Return value > rule.units
                           If comparison = "<" Then Return value < rule.units
                           ' Example: units 5 and baseline 40. A mean of 43 holds. A mean of 46
                           ' fails, becomes the new baseline, and makes Check restart the hold
                           ' time.
                           If Math.Abs(value - runStart) <= rule.units Then Return True
                           runStart = value
                           Return False
                       End Function
            Dim name = figure & If(comparison = ">", " high", If(comparison = "<", " low", " static"))
            ' The rule's timespan becomes the hold time. The mean must stay past the threshold for
            ' that many seconds without a break.
            monitors.Add(New AbortConditionMonitor(name, $"{comparison} {rule.units} {unit} for {rule.timespan} sec" & If(rule.averagingTimespan > 0, $", mean of {rule.averagingTimespan} sec", ""), TimeSpan.FromSeconds(rule.timespan), test))
        End Sub

        ''' <summary>
        ''' Percent of one core gained since the previous call by the busiest of the CPU times that
        ''' read gives, keyed by thread id.
        ''' </summary>
        Private Shared Function BusiestCorePercent(read As Func(Of Dictionary(Of Integer, TimeSpan))) As Func(Of Double)
            ' The baseline is taken when the measure is created. The first call measures the gain
            ' since then.
            Dim last = read(), lastTime = DateTime.Now
            Return Function()
                       Dim current = read(), now = DateTime.Now
                       ' A key missing from the last reading, such as a new thread, counts from
                       ' zero. Threads that have ended drop out. With no entries, the result is 0.
                       Dim gained = current.Select(Function(t) (t.Value - If(last.ContainsKey(t.Key), last(t.Key), TimeSpan.Zero)).TotalSeconds).DefaultIfEmpty().Max()
                       Dim percent = gained / (now - lastTime).TotalSeconds * 100
                       last = current
                       ' The baseline advances on every call, so each call covers only the
                       ' interval since the previous one.
                       lastTime = now
                       Return percent
                   End Function
        End Function

        Private Shared Function ReadShared(path As String) As String
            ' Sharing ReadWrite and Delete lets the file be read while another process keeps
            ' writing to it or removes it.
            Using reader As New IO.StreamReader(New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete))
                Return reader.ReadToEnd()
            End Using
        End Function

    End Class

End Namespace
