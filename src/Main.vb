' Console entry point. It parses the command line into the shared clArgs, builds settings through
' ConfigurationFactory, optionally creates a tail file monitor, wires event handlers to a
' ProcessMonitor, runs it, then prints the result and optionally saves it to a file. The handlers
' write events to the console and to an optional log, update the window title and read the i, q
' and Ctrl-k keys while monitoring runs. The handlers share clArgs, the first and last write times
' used for the duration ranges between tailed lines, and a log path whose placeholder is filled in
' on first use. The file monitor is started from the ProcessLocated handler, which gets it through
' the event args, and is stopped and disposed only after Run returns.
Imports VALSALOR.Tools.ProcessMonitoring.Configuration
Imports VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
Imports VALSALOR.Tools.ProcessMonitoring.ProcessLocation

Public Class Main

    ''' <summary>
    ''' The parser fills this in Main, and every handler reads it afterwards.
    ''' WriteLineToConsoleAndLog also changes tailTextFile_log on it.
    ''' </summary>
    Public Shared clArgs As New CommandlineArguments

#Region "Setting Window Console Title"
    ''' <summary>
    ''' Setting any property on this object rewrites the console window title at once.
    ''' </summary>
    Private Shared consoleTitle_obj As New ConsoleTitle()

#End Region

#Region "ProcessMonitor Program APPLICATION Commandline Usage"
    Private Class intClass
        Public value As Integer
        Public Sub New(ByVal value As Integer)
            Me.value = value
        End Sub
    End Class

#End Region

#Region "MAIN Method"
    Shared Sub Main(ByVal args As String())
        ' This is recorded before parsing and is the reference point for the Duration line in the
        ' info printout.
        Tools_cls.ProcessMonitorStartTime = DateTime.Now

        Dim res As Boolean = False
        Try

            ' With no arguments, res stays False and the usage text is printed instead.
            If args.Length > 0 Then
                Dim cpSet = New ParserSettings With
                    {
                   .CaseSensitive = False,
                   .MutuallyExclusive = True
                    }

                ' ParseArguments returning False, for example on an unknown option, also leads to
                ' the usage branch.
                Dim ClParser As Parser = New Parser(cpSet)

                res = ClParser.ParseArguments(args, clArgs)
            End If

            If res Then
                Dim Configuration = ConfigurationFactory.BuildConfiguration(clArgs)
                consoleTitle_obj.TitleExtension = clArgs.titleExtension
                consoleTitle_obj.TitlePrefix = clArgs.titlePrefix

                ' This stays Nothing when no tail file is given. Run receives the Nothing, and
                ' ProcessLocated checks for it before starting any file monitoring.
                Dim fileMonitor As IFileMonitor = Nothing
                If Not String.IsNullOrEmpty(clArgs.tailTextFile) Then
                    fileMonitor = New FileMonitor(clArgs.tailTextFile, clArgs.UseCMMStopMethod, clArgs.KillTCServerProcessOnEnd)
                    AddHandler fileMonitor.FileMonitoringEvent, AddressOf FileMonitoringEventHandler
                End If

                Dim processMonitor As IProcessMonitor = New ProcessMonitor()
                AddHandler processMonitor.SearchingForProcess, AddressOf ProcessMonitorSearchingForProcess
                AddHandler processMonitor.ProcessLocated, AddressOf ProcessMonitorProcessLocated
                AddHandler processMonitor.AbortConditionMonitorTriggered, AddressOf ProcessMonitorAbortConditionMonitorTriggered
                AddHandler processMonitor.ProcessMonitoringStarted, AddressOf ProcessMonitorProcessMonitoringStarted
                AddHandler processMonitor.ProcessMonitoringLoop, AddressOf ProcessMonitorProcessMonitoringLoop
                AddHandler processMonitor.KillingProcess, AddressOf ProcessMonitorKillingProcess

                ' The result is read right after this call. The cached results path is passed in
                ' here, which is the first time SaveResultsToFile_DPNE is evaluated.
                Dim MonResult = processMonitor.Run(Configuration, fileMonitor, SaveResultsToFile_DPNE())

                ' The monitor is stopped first, then the handler is removed, then it is disposed,
                ' so no file event reaches the handler after Dispose.
                If fileMonitor IsNot Nothing Then
                    fileMonitor.StopMonitoring()
                    RemoveHandler fileMonitor.FileMonitoringEvent, AddressOf FileMonitoringEventHandler
                    fileMonitor.Dispose()
                End If

                Console.WriteLine()
                Console.WriteLine("Monitoring results:")
                Console.WriteLine(" - EndType..........: " & MonResult.EndType.ToString)
                Console.WriteLine(" - TerminationReason: " & MonResult.TerminateReason)
                If Not String.IsNullOrEmpty(MonResult.KillProcessResult) Then
                    Console.WriteLine(" - KillProcessResult: " & MonResult.KillProcessResult)
                End If
                Console.WriteLine()

                ' In Visual Basic, Nothing compares equal to String.Empty, so a missing option
                ' also skips saving.
                If clArgs.saveResultsTo <> String.Empty Then
                    MonResult.ToFile(SaveResultsToFile_DPNE())
                End If

                ' The loop polls every 10 ms and ends on any key without reading it. A value of 5
                ' exits after about 5 seconds unless a key is pressed sooner.
                If clArgs.waitForReturnOnExitSeconds > 0 Then
                    Console.WriteLine("ProcessMonitor will exit in {0} seconds. Press any key to exit now.", clArgs.waitForReturnOnExitSeconds)
                    Dim exitTime As DateTime = DateTime.Now.AddSeconds(clArgs.waitForReturnOnExitSeconds)
                    Do
                        If Console.KeyAvailable Then
                            Exit Do
                        End If

                        System.Threading.Thread.Sleep(10)
                    Loop While DateTime.Now <= exitTime
                End If
            Else
                Dim consoleWidth As Integer = 80
                Try
                    ' Reading the window width can throw when there is no console window, for
                    ' example when output is redirected. The 80-column fallback covers that case.
                    consoleWidth = Console.WindowWidth
                Catch ex As Exception
                    consoleWidth = 80
                End Try
                Console.Write(clArgs.GetUsage(consoleWidth))
                Console.WriteLine()
            End If

        Catch ex As Exception
            ' Any exception from parsing, monitoring or saving ends up here. Only its source and
            ' message are printed.
            Console.Write("ex.Source.: {0}", ex.Source)
            Console.Write("ex.Message: {0}", ex.Message)
        End Try

    End Sub

    Public Shared Function SaveResultsToFile_DPNE() As String
        ' A Static local is initialised once, on the first call, so the path is computed once from
        ' the parsed arguments. Every later call returns the same string, which is empty when
        ' saveResultsTo is not set.
        Static resultsFile_DPNE As String = SaveResultsToFile_DPNE_get()
        Return resultsFile_DPNE
    End Function

    Private Shared Function SaveResultsToFile_DPNE_get() As String
        Dim SaveResultsToFile_DPNE_loc As String = ""
        If Not String.IsNullOrEmpty(clArgs.saveResultsTo) Then
            'write the ProcessMonitoringResults to an XML-File in the same Folder as ProcessMonitor (%temp%)
            Dim ProcessMonitorAssemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim ProcessMonitorDirectory As String = IO.Path.GetDirectoryName(ProcessMonitorAssemblyPath)
            ' The results file is resolved against the executable's folder. Path.Combine returns
            ' saveResultsTo unchanged if it is already rooted, so "C:\Tools\pm.exe" with "res.xml"
            ' gives "C:\Tools\res.xml", while an absolute path is kept as it is.
            SaveResultsToFile_DPNE_loc = IO.Path.Combine(ProcessMonitorDirectory, clArgs.saveResultsTo)
        End If
        Return SaveResultsToFile_DPNE_loc
    End Function

#End Region

    ''' <summary>
    ''' eventHandler for file monitors
    ''' </summary>
    Private Shared Sub FileMonitoringEventHandler(ByVal sender As Object, ByVal e As FileMonitoringEventArgs)
        ' The colour is saved here and restored after the Select, so each case can set its own
        ' colour freely.
        Dim prevForegroundColor As ConsoleColor = Console.ForegroundColor
        Select Case e.EventKind
            Case FileMonitoringEventKind.WaitingForFile
                Console.ForegroundColor = ConsoleColor.DarkCyan
                WriteLineToConsoleAndLog($"Waiting for {e.FilePath} to be monitored", e.FilePath)

            Case FileMonitoringEventKind.WaitingForFileWithinTimespan
                Console.ForegroundColor = ConsoleColor.DarkCyan
                WriteLineToConsoleAndLog($"Waiting for {e.FilePath} to be monitored within {e.FileWaitTimeSec.ToString} seconds", e.FilePath)

            Case FileMonitoringEventKind.WaitingForFileCanceled
                Console.ForegroundColor = ConsoleColor.DarkCyan
                WriteLineToConsoleAndLog($"Canceled waiting for {e.FilePath} to be monitored", e.FilePath)

            Case FileMonitoringEventKind.MonitoringStarted
                Console.ForegroundColor = ConsoleColor.DarkCyan
                WriteLineToConsoleAndLog($"Started tail monitoring of {e.FilePath}", e.FilePath)
                ' Each later timestamp measures the entire duration from this start time.
                firstWriteTime = DateTime.Now

            Case FileMonitoringEventKind.MonitoringStopped
                Console.ForegroundColor = ConsoleColor.DarkCyan
                WriteLineToConsoleAndLog($"Ended tail monitoring of {e.FilePath}", e.FilePath)
                Dim entireTimeSpan As TimeSpan = TimeSpan.Zero
                ' If monitoring never started, firstWriteTime is still MinValue, so the entire
                ' duration reports zero rather than a huge span.
                If firstWriteTime <> DateTime.MinValue Then
                    entireTimeSpan = DateTime.Now - firstWriteTime
                End If
                ' Zero range values are passed here, so the stop summary shows a 0000 - 0000 range
                ' with only the entire duration filled in.
                DurationAndRangeToConsoleAndLog(0, 0, TimeSpan.Zero, entireTimeSpan, e.FilePath)
                If Not String.IsNullOrEmpty(clArgs.tailTextFile_log) Then
                    WriteLineToConsoleAndLog($"Tail monitoring logfile: {clArgs.tailTextFile_log}", e.FilePath)
                End If

            Case FileMonitoringEventKind.NewContent
                Console.ForegroundColor = ConsoleColor.Cyan
                For Each line As String In e.AddedLines
                    Dim dateTimeNow As DateTime
                    'fix for datetime.now writing more than 3 digits for fraction of seconds
                    dateTimeNow = DateTime.Now
                    ' Truncating to whole milliseconds keeps each gap between lines an exact
                    ' number of milliseconds, which matches the .fff display.
                    dateTimeNow = New DateTime(dateTimeNow.Year, dateTimeNow.Month, dateTimeNow.Day, dateTimeNow.Hour, dateTimeNow.Minute, dateTimeNow.Second, dateTimeNow.Millisecond)
                    ' Before the first line, lastWriteTime is MinValue, so no gap is reported. A
                    ' threshold of -1 turns gap reporting off entirely.
                    If lastWriteTime > DateTime.MinValue _
                            AndAlso clArgs.duraTimeSpanIfGreaterThen > -1 Then
                        Dim CurrDuration As TimeSpan = dateTimeNow - lastWriteTime
                        If CurrDuration.TotalMilliseconds >= clArgs.duraTimeSpanIfGreaterThen Then
                            'only print if the durationstamp is greater than given value of commandline args (10000 ms is default)
                            Dim rangeBegin_break As Double = 0
                            Dim rangeEnd_cont As Double = 0

                            ' The boundaries overlap, so order decides ties: exactly 10 s falls in
                            ' the first case and exactly 60 s in the second. The result is a
                            ' bucket whose end is the duration rounded up to the bucket size.
                            Select Case CurrDuration.TotalSeconds
                                Case <= 10
                                    'rounds result down to the nearest full second (1.2 sec. -> 1 sec. / 4.9 sec. -> 4 sec. / 9.9 sec. -> 9 sec.)
                                    Dim CurrDuration_toFullSecond_rest As Double = CurrDuration.TotalSeconds Mod 1
                                    If CurrDuration_toFullSecond_rest = 0 Then
                                        rangeEnd_cont = CurrDuration.TotalSeconds
                                    Else
                                        ' A gap of 4.3 s has a remainder of 0.3, giving an end of
                                        ' 5 and a begin of 4. An exact 4.0 s has no remainder,
                                        ' giving 3 to 4.
                                        rangeEnd_cont = CurrDuration.TotalSeconds - CurrDuration_toFullSecond_rest + 1
                                    End If
                                    rangeBegin_break = rangeEnd_cont - 1
                                Case 10 To 60
                                    'rounds result down to the nearest full 10 seconds (11 sec. -> 10 sec. / 49 sec. -> 40 sec. / 59 sec. -> 50 sec.)
                                    Dim CurrDuration_toFull10Second_rest As Double = CurrDuration.TotalSeconds Mod 10
                                    If CurrDuration_toFull10Second_rest = 0 Then
                                        rangeEnd_cont = CurrDuration.TotalSeconds
                                    Else
                                        ' A gap of 23 s gives 30 and a begin of 20. An exact 60 s
                                        ' gives 50 to 60.
                                        rangeEnd_cont = CurrDuration.TotalSeconds - CurrDuration_toFull10Second_rest + 10
                                    End If
                                    rangeBegin_break = rangeEnd_cont - 10
                                Case > 60
                                    'rounds result down to the nearest full minute (71 sec. -> 60 sec. / 179 sec. -> 120 sec.)
                                    Dim CurrDuration_toFullMinute_rest As Double = CurrDuration.TotalSeconds Mod 60
                                    If CurrDuration_toFullMinute_rest = 0 Then
                                        rangeEnd_cont = CurrDuration.TotalSeconds
                                    Else
                                        ' A gap of 71 s has a remainder of 11, giving 120 and a
                                        ' begin of 60. An exact 120 s gives 60 to 120.
                                        rangeEnd_cont = CurrDuration.TotalSeconds - CurrDuration_toFullMinute_rest + 60
                                    End If
                                    rangeBegin_break = rangeEnd_cont - 60
                            End Select

                            Dim entireTimeSpan As TimeSpan = TimeSpan.Zero
                            If firstWriteTime <> DateTime.MinValue Then
                                entireTimeSpan = dateTimeNow - firstWriteTime
                            End If

                            DurationAndRangeToConsoleAndLog(rangeBegin_break, rangeEnd_cont, CurrDuration, entireTimeSpan, e.FilePath)

                        End If
                    End If
                    ' lastWriteTime moves on for every line, even when no range was printed. Lines
                    ' that arrive in one batch are therefore measured against each other, with
                    ' gaps near zero.
                    Dim dateTimeNow_display = dateTimeNow.ToString("yy-MM-dd HH:mm:ss.fff")
                    WriteLineToConsoleAndLog(dateTimeNow_display & " :: " & line, e.FilePath)
                    lastWriteTime = dateTimeNow
                Next

            Case FileMonitoringEventKind.Failure
                Console.ForegroundColor = ConsoleColor.Red
                ' Only the file name, not the full path, is shown in front of the failure message.
                WriteLineToConsoleAndLog($"{IO.Path.GetFileName(e.FilePath)}: {e.FailureMessage}", e.FilePath)

        End Select

        Console.ForegroundColor = prevForegroundColor
    End Sub

    ''' <summary>
    ''' CInt rounds the range bounds before they are padded to four digits. The Timespan part uses
    ''' the Hours component, so whole days are left out. For 23.5 s it prints 0020 - 0030, 0023.500
    ''' and 00:00:23.500.
    ''' </summary>
    Private Shared Sub DurationAndRangeToConsoleAndLog(rangeBegin_p As Double, rangeEnd_p As Double, timeSpanCurr_p As TimeSpan, timeSpanEntire_p As TimeSpan, FilePath_p As String)
        Dim prevForegroundColor As ConsoleColor = Console.ForegroundColor
        Console.ForegroundColor = ConsoleColor.Yellow
        WriteLineToConsoleAndLog(
                $"##Duration Range: {CInt(rangeBegin_p).ToString("0000")} - {CInt(rangeEnd_p).ToString("0000")} sec" &
                $", -//- Duration {timeSpanCurr_p.TotalSeconds.ToString("0000.000")} sec" &
                $" -//- Timespan: {timeSpanCurr_p.Hours.ToString("00")}:{timeSpanCurr_p.Minutes.ToString("00")}:{timeSpanCurr_p.Seconds.ToString("00")}.{timeSpanCurr_p.Milliseconds.ToString("000")}" &
                $" -//- Duration entire {timeSpanEntire_p.TotalSeconds.ToString("0000.000")} sec",
                 FilePath_p)
        Console.ForegroundColor = prevForegroundColor
    End Sub

    Private Shared Sub WriteLineToConsoleAndLog(ByVal line_p As String, tailTextFile_DPNE_p As String)
        Console.WriteLine(line_p)
        If Not String.IsNullOrEmpty(clArgs.tailTextFile_log) Then
            ' The #tailTextFile# placeholder is matched case-insensitively and replaced with the
            ' tail file path. The result is written back into clArgs, so the replacement happens
            ' only on the first call, and every later line goes to that same resolved path.
            If clArgs.tailTextFile_log.ToUpper.Contains("#tailTextFile#".ToUpper) Then
                clArgs.tailTextFile_log = clArgs.tailTextFile_log.Replace("#tailTextFile#", tailTextFile_DPNE_p, StringComparison.OrdinalIgnoreCase)
            End If
            ' A failed write to the log is reported but not rethrown, so tailing and console
            ' output carry on.
            Try
                System.IO.File.AppendAllLines(clArgs.tailTextFile_log, {line_p})
            Catch ex As Exception
                Console.WriteLine($"Exception on writing line to logfile [{clArgs.tailTextFile_log}]")
                Console.WriteLine(ex.ToString)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Holds the time of the most recently echoed tail line. It stays MinValue until the first line
    ''' arrives.
    ''' </summary>
    Private Shared _lastWriteTime As DateTime
    Private Shared Property lastWriteTime() As DateTime
        Get
            Return _lastWriteTime
        End Get
        Set(ByVal value As DateTime)
            _lastWriteTime = value
        End Set
    End Property
    ''' <summary>
    ''' Set when tail monitoring starts. It stays MinValue if monitoring never started.
    ''' </summary>
    Private Shared _firstWriteTime As DateTime
    Private Shared Property firstWriteTime() As DateTime
        Get
            Return _firstWriteTime
        End Get
        Set(ByVal value As DateTime)
            _firstWriteTime = value
        End Set
    End Property

    ''' <summary>
    ''' eventHandler for process monitors
    ''' </summary>
    Private Shared Sub ProcessMonitorProcessMonitoringStarted(ByVal sender As Object, ByVal e As ProcessMonitoringStartedEventArgs)
        PrintMonitoringInformations(sender)
    End Sub
    Private Shared Sub PrintMonitoringInformations(ByVal processMonitorObject As Object)
        ' The sender is taken to be the IProcessMonitor that raised the event, since its process
        ' info and conditions are read below.
        Dim processMonitor As IProcessMonitor = processMonitorObject
        Console.WriteLine()
        Console.WriteLine(" i Keys: [i] = Info; [q] = Quit; [Ctrl-k] = KillProcess")
        Console.WriteLine("   Monitoring: Process {0} (ID {1})", processMonitor.MonitoredProcessInfo.ProcessName, processMonitor.MonitoredProcessInfo.Id)
        Console.WriteLine("               with the following conditions:")
        Dim nowTime As DateTime = Date.Now
        Dim ProcessMonitorDuration As TimeSpan = nowTime - Tools_cls.ProcessMonitorStartTime
        ' Each component is shown separately, so 26 h 5 min appears as "1 d, 2 hr, 5 min, 0 sec".
        Dim ProcessMonitorDuration_display As String = String.Format("{0} d, {1} hr, {2} min, {3} sec", ProcessMonitorDuration.Days.ToString, ProcessMonitorDuration.Hours.ToString, ProcessMonitorDuration.Minutes.ToString, ProcessMonitorDuration.Seconds.ToString)
        Console.WriteLine($"    - {Tools_cls.StringFixLen("Start Time", 18, "."c)}: {Tools_cls.ProcessMonitorStartTime.ToString("dd.MM.yyyy HH:mm:ss")}")
        Console.WriteLine($"    - {Tools_cls.StringFixLen("Current Time", 18, "."c)}: {nowTime.ToString("dd.MM.yyyy HH:mm:ss")}")
        Console.WriteLine($"    - {Tools_cls.StringFixLen("Duration", 18, "."c)}: {ProcessMonitorDuration_display}")
        For Each condition As String In processMonitor.MonitorConditionsInfo
            Console.WriteLine("   " & condition)
        Next
        Console.WriteLine()
    End Sub
    Private Shared Sub ProcessMonitorProcessMonitoringLoop(ByVal sender As Object, ByVal e As ProcessMonitoringLoopEventArgs)
        ' This runs on each monitoring loop iteration. It reads a key only when one is waiting, so
        ' it never blocks. The flags set on e are how the request reaches the monitor.
        If Console.KeyAvailable Then
            Dim Cki As ConsoleKeyInfo = Console.ReadKey(True)
            If Cki.Key = ConsoleKey.I Then
                'user requests monitoring information
                PrintMonitoringInformations(sender)
            End If
            If Cki.Key = ConsoleKey.Q Then
                'user requests monitoring cancelation
                e.CancelMonitoring = True
                Console.WriteLine("requesting monitoring cancel")
            End If
            ' The modifiers must be exactly Control, so Ctrl+Shift+K is not treated as a kill
            ' request.
            If Cki.Key = ConsoleKey.K AndAlso Cki.Modifiers = ConsoleModifiers.Control Then
                'user requests monitored process killing
                e.KillMonitoredProcess = True
                Console.WriteLine("requesting process killing")
            End If
        End If
    End Sub
    Private Shared Sub ProcessMonitorAbortConditionMonitorTriggered(ByVal sender As Object, ByVal e As AbortConditionMonitorTriggeredEventArgs)
        Dim stbr As New Text.StringBuilder
        ' A plus sign marks a condition that has just become met, and a minus sign marks one that
        ' was reset.
        If e.ConditionIsMet Then
            stbr.Append(" + ")
        Else
            stbr.Append(" - ")
        End If
        stbr.Append($"{e.SourceFriendlyName}: with condition [{e.SourceMonitoringConditions}]")
        If e.ConditionIsMet Then
            stbr.Append(" is met (TRUE)")
        Else
            stbr.Append(" was reset (false)")
        End If
        Console.WriteLine(stbr.ToString)
    End Sub
    Private Shared Sub ProcessMonitorKillingProcess(ByVal sender As Object, ByVal e As KillingProcessEventArgs)
        Dim stbr As New Text.StringBuilder("")
        ' The same message is printed whether the kill is real or simulated; only the "simulate"
        ' prefix tells them apart.
        If e.SimulateKilling Then
            stbr.Append("simulate ")
        End If
        stbr.Append($"killing Process {e.Process.Id}/{e.Process.ProcessName}")
        If e.IncludingChildProcesses Then
            stbr.Append(" including children")
        End If
        Console.WriteLine(" ! " & stbr.ToString & " now !")
    End Sub
    Public Shared Sub ProcessMonitorSearchingForProcess(ByVal sender As Object, ByVal e As SearchingForProcessEventArgs)
        ' The title is updated before the console message, so the wait time appears in both
        ' places.
        consoleTitle_obj.Status = $"waiting for Process [{e.WaitTime.TotalSeconds} Sec.]"
        If e.WaitTime = TimeSpan.MinValue Then
            'no timeout is active, monitored process is currently running
            Console.WriteLine("...searching for running process...")
        Else
            Console.WriteLine($"...searching for upcoming process within {e.WaitTime.TotalSeconds} seconds...")
        End If
    End Sub
    Public Shared Sub ProcessMonitorProcessLocated(ByVal sender As Object, ByVal e As ProcessLocatedEventArgs)
        consoleTitle_obj.Status = $"monitoring Process [{e.LocatedProcess.ProcessName}] with [ID={e.LocatedProcess.Id}]"
        Console.WriteLine("   located Process [{0}] with ID [{1}]", e.LocatedProcess.ProcessName, e.LocatedProcess.Id)
        If e.FileMonitor IsNot Nothing Then
            ' File tailing starts only once the process has been found, and it receives that
            ' process's start time along with the tail timing options from the command line.
            e.FileMonitor.StartMonitoring(False, clArgs.tailForceMilliseconds, clArgs.tailTextFileWaitTimeSec, e.LocatedProcess.StartTime)
        End If
    End Sub

    ''' <summary>
    ''' client application may query for the usage help text.
    ''' </summary>
    ''' <param name="maximumDisplayWidth">how many characters wide may the output be?</param>
    Public Shared Function GetUsageText(maximumDisplayWidth As Integer) As String
        ' A fresh arguments object is used, so the usage text does not depend on anything Main has
        ' already parsed.
        Dim args As New CommandlineArguments
        Return args.GetUsage(maximumDisplayWidth)
    End Function

    ''' <summary>
    ''' Each setter stores its value and calls Update, so the whole title is rebuilt on every
    ''' change. With a prefix of A, no extension and a status of S, the title is "A - ProcessMonitor
    ''' - S  -  Keys: ...". Parts that are unset are skipped, because Nothing compares equal to "".
    ''' </summary>
    Private Class ConsoleTitle
        Public Property TitleExtension As String
            Get
                Return TitleExtension_lp
            End Get
            Set(value As String)
                TitleExtension_lp = value
                Update()
            End Set
        End Property
        Private TitleExtension_lp As String

        Public Property TitlePrefix As String
            Get
                Return TitlePrefix_lp
            End Get
            Set(value As String)
                TitlePrefix_lp = value
                Update()
            End Set
        End Property
        Private TitlePrefix_lp As String

        Public Property Status As String
            Get
                Return Status_lp
            End Get
            Set(value As String)
                Status_lp = value
                Update()
            End Set
        End Property
        Private Status_lp As String

        Public Sub Update()
            Dim stbr As New Text.StringBuilder("")
            If TitlePrefix <> "" Then
                stbr.Append(TitlePrefix).Append(" - ")
            End If
            stbr.Append("ProcessMonitor")
            If TitleExtension <> "" Then
                stbr.Append(" - ").Append(TitleExtension)
            End If
            If Status <> "" Then
                stbr.Append(" - ").Append(Status)
            End If
            stbr.Append("  -  Keys: [i] = Info; [q] = Quit; [Ctrl-k] = KillProcess")
            System.Console.Title = stbr.ToString
        End Sub

    End Class

End Class
