''' <summary>
''' The command line options; each long name is the property's name. Times are in seconds unless
''' the help text says milliseconds.
''' </summary>
Public Class CommandlineArguments

#Region "Locating the process"
    ''' <summary>
    ''' Both options are in the "process" mutually exclusive set, so the parser rejects a command
    ''' line that gives both. An omitted Integer option stays 0.
    ''' </summary>
    <[Option]("processId", MutuallyExclusiveSet:="process", HelpText:="ID of the process to monitor.")> Public Property processId As Integer
    <[Option]("processName", MutuallyExclusiveSet:="process", HelpText:="Name of the process to monitor, without extension.")> Public Property processName As String
    ''' <summary>
    ''' 0 when omitted, which means no parent restriction.
    ''' </summary>
    <[Option]("parentProcessId", HelpText:="Only a child of this process; alone: its first child.")> Public Property parentProcessId As Integer
    ''' <summary>
    ''' Unlike the termination timespans, this value is in milliseconds. 0 when omitted.
    ''' </summary>
    <[Option]("waitForProcess", HelpText:="Milliseconds to wait for the process to come up.")> Public Property waitForProcess As Integer
#End Region

#Region "Termination rules"
    ''' <summary>
    ''' Whole seconds. When omitted, the value stays 0.
    ''' </summary>
    <[Option]("runtimeLimitSeconds", HelpText:="Terminate after the process has run this long.")> Public Property runtimeLimitSeconds As Integer
    <[Option]("noRespondingGuiSeconds", HelpText:="Terminate when the GUI does not respond this long.")> Public Property noRespondingGuiSeconds As Integer
    ''' <summary>
    ''' Example: on an 8-core machine with cpuCores 2, a process keeping two cores fully busy counts
    ''' as 100 %.
    ''' </summary>
    <[Option]("cpuCores", HelpText:="Cores that make 100 % CPU; 0: all of this machine.")> Public Property cpuCores As Integer
    ''' <summary>
    ''' This option forms one rule together with the next two: the threshold, how long it must hold,
    ''' and the window the samples are averaged over.
    ''' </summary>
    <[Option]("cpuUsageHighPercent", HelpText:="Terminate when CPU usage is above this percent...")> Public Property cpuUsageHighPercent As Integer
    <[Option]("cpuUsageHighTimespan", HelpText:="...for this long.")> Public Property cpuUsageHighTimespan As Integer
    <[Option]("cpuUsageHighAveragingTimespan", HelpText:="Average the CPU usage over this long.")> Public Property cpuUsageHighAveragingTimespan As Integer
    ''' <summary>
    ''' Paired with the next two options in the same way as the high rule, but the usage must stay
    ''' below the level.
    ''' </summary>
    <[Option]("cpuUsageLowPercent", HelpText:="Terminate when CPU usage is below this percent...")> Public Property cpuUsageLowPercent As Integer
    <[Option]("cpuUsageLowTimespan", HelpText:="...for this long.")> Public Property cpuUsageLowTimespan As Integer
    <[Option]("cpuUsageLowAveragingTimespan", HelpText:="Average the CPU usage over this long.")> Public Property cpuUsageLowAveragingTimespan As Integer
    ''' <summary>
    ''' A band width, not a level. Example: with an offset of 5, usage drifting between 40 and 45
    ''' counts as staying within it.
    ''' </summary>
    <[Option]("cpuUsageStaticPercentOffset", HelpText:="Terminate when CPU usage stays within this percent...")> Public Property cpuUsageStaticPercentOffset As Integer
    <[Option]("cpuUsageStaticTimespan", HelpText:="...for this long.")> Public Property cpuUsageStaticTimespan As Integer
    <[Option]("cpuUsageStaticAveragingTimespan", HelpText:="Average the CPU usage over this long.")> Public Property cpuUsageStaticAveragingTimespan As Integer
    ''' <summary>
    ''' Measured against one core, not against cpuCores. Example: a thread keeping one core fully
    ''' busy is at 100 whatever the machine's size.
    ''' </summary>
    <[Option]("threadCpuCoreUsagePercent", HelpText:="Terminate when one thread uses more than this percent of a core...")> Public Property threadCpuCoreUsagePercent As Integer
    <[Option]("threadCpuCoreUsageTimespan", HelpText:="...for this long.")> Public Property threadCpuCoreUsageTimespan As Integer
    <[Option]("threadCpuCoreUsageAveragingTimespan", HelpText:="Average the thread usage over this long.")> Public Property threadCpuCoreUsageAveragingTimespan As Integer
    ''' <summary>
    ''' A Boolean option is False when omitted and True when given.
    ''' </summary>
    <[Option]("memoryUsePrivateWorkingSet", HelpText:="Measure private memory instead of the working set.")> Public Property memoryUsePrivateWorkingSet As Boolean
    ''' <summary>
    ''' In megabytes, and grouped like the CPU options: a threshold, a hold time and an averaging
    ''' window.
    ''' </summary>
    <[Option]("memoryUsageHighMegabytes", HelpText:="Terminate when memory is above this many MB...")> Public Property memoryUsageHighMegabytes As Integer
    <[Option]("memoryUsageHighTimespan", HelpText:="...for this long.")> Public Property memoryUsageHighTimespan As Integer
    <[Option]("memoryUsageHighAveragingTimespan", HelpText:="Average the memory over this long.")> Public Property memoryUsageHighAveragingTimespan As Integer
    <[Option]("memoryUsageLowMegabytes", HelpText:="Terminate when memory is below this many MB...")> Public Property memoryUsageLowMegabytes As Integer
    <[Option]("memoryUsageLowTimespan", HelpText:="...for this long.")> Public Property memoryUsageLowTimespan As Integer
    <[Option]("memoryUsageLowAveragingTimespan", HelpText:="Average the memory over this long.")> Public Property memoryUsageLowAveragingTimespan As Integer
    ''' <summary>
    ''' Example: with an offset of 50, memory moving between 300 and 350 MB counts as staying within
    ''' it.
    ''' </summary>
    <[Option]("memoryUsageStaticMegabytesOffset", HelpText:="Terminate when memory stays within this many MB...")> Public Property memoryUsageStaticMegabytesOffset As Integer
    <[Option]("memoryUsageStaticTimespan", HelpText:="...for this long.")> Public Property memoryUsageStaticTimespan As Integer
    <[Option]("memoryUsageStaticAveragingTimespan", HelpText:="Average the memory over this long.")> Public Property memoryUsageStaticAveragingTimespan As Integer
    ''' <summary>
    ''' When absent, only files written after monitoring began count toward the two file rules.
    ''' </summary>
    <[Option]("monitorExistingFiles", HelpText:="File rules also count files not written since the start.")> Public Property monitorExistingFiles As Boolean
    ''' <summary>
    ''' The directory and the mask come in one value. The last path part is the mask and the rest is
    ''' the folder searched.
    ''' </summary>
    <[Option]("fileModifyDateStaticFilemask", HelpText:="Terminate when no file like dir/*.log was written...")> Public Property fileModifyDateStaticFilemask As String
    <[Option]("fileModifyDateStaticTimespan", HelpText:="...for this long.")> Public Property fileModifyDateStaticTimespan As Integer
    <[Option]("fileContainsStringFilemask", HelpText:="Terminate when a file like dir/*.log holds...")> Public Property fileContainsStringFilemask As String
    ''' <summary>
    ''' An OptionArray option accepts several values after the single option name, so more than one
    ''' string can be listed.
    ''' </summary>
    <OptionArray("fileContainsStringStrings", HelpText:="...one of these strings.")> Public Property fileContainsStringStrings As String()
#End Region

#Region "Terminating the process"
    <[Option]("killChildProcesses", HelpText:="End the child processes too.")> Public Property killChildProcesses As Boolean
    ''' <summary>
    ''' Whole seconds. At 0, nothing is waited for.
    ''' </summary>
    <[Option]("childProcessesWaitForEndTimeSec", HelpText:="Give the children this long to end by themselves.")> Public Property childProcessesWaitForEndTimeSec As Integer
    ''' <summary>
    ''' Because monitoring goes on, a met rule can be reported again after it has reset and becomes
    ''' met once more.
    ''' </summary>
    <[Option]("simulateTermination", HelpText:="Only report the termination; monitoring goes on.")> Public Property simulateTermination As Boolean
    ''' <summary>
    ''' Also a Boolean switch that stays False when omitted.
    ''' </summary>
    <[Option]("UseCMMStopMethod", HelpText:="Run CMMStopBatFile first; kill the process only if it still runs.")> Public Property UseCMMStopMethod As Boolean
    <[Option]("CMMStopBatFile", HelpText:="The stop batch file.")> Public Property CMMStopBatFile As String
    ''' <summary>
    ''' Has effect only together with UseCMMStopMethod.
    ''' </summary>
    <[Option]("CMMStopSolidWorksOnEnd", HelpText:="With UseCMMStopMethod, end every SLDWORKS process too.")> Public Property CMMStopSolidWorksOnEnd As Boolean
    <[Option]("KillTCServerProcessOnEnd", HelpText:="End every tcserver process too.")> Public Property KillTCServerProcessOnEnd As Boolean
#End Region

#Region "Tailing a text file"
    ''' <summary>
    ''' When omitted, the path stays Nothing.
    ''' </summary>
    <[Option]("tailTextFile", HelpText:="Text file to print new lines of while monitoring.")> Public Property tailTextFile As String
    <[Option]("tailTextFile_log", HelpText:="Also write the printed lines here; #tailTextFile# stands for the tailed file.")> Public Property tailTextFile_log As String
    ''' <summary>
    ''' The initializer gives 1000 when the option is absent. A value from the command line replaces
    ''' it.
    ''' </summary>
    <[Option]("tailForceMilliseconds", HelpText:="Read the tailed file every this many milliseconds.")> Public Property tailForceMilliseconds As Integer = 1000
    ''' <summary>
    ''' Whole seconds.
    ''' </summary>
    <[Option]("tailTextFileWaitTimeSec", HelpText:="Wait this long for the tailed file; 0: without end.")> Public Property tailTextFileWaitTimeSec As Integer
    ''' <summary>
    ''' Defaults to 10000 when absent.
    ''' </summary>
    <[Option]("duraTimeSpanIfGreaterThen", HelpText:="Print the duration of pauses longer than this many milliseconds; -1: never.")> Public Property duraTimeSpanIfGreaterThen As Integer = 10000
#End Region

#Region "Output"
    ''' <summary>
    ''' Both title options stay Nothing when omitted.
    ''' </summary>
    <[Option]("titlePrefix", HelpText:="Text before the console title.")> Public Property titlePrefix As String
    <[Option]("titleExtension", HelpText:="Text after ProcessMonitor in the console title.")> Public Property titleExtension As String
    ''' <summary>
    ''' The path is relative to the program, not to the working directory.
    ''' </summary>
    <[Option]("saveResultsTo", HelpText:="Save the result as XML to this file, relative to the program.")> Public Property saveResultsTo As String
    ''' <summary>
    ''' Whole seconds.
    ''' </summary>
    <[Option]("waitForReturnOnExitSeconds", HelpText:="Wait this long, or for a key, before exiting.")> Public Property waitForReturnOnExitSeconds As Integer
#End Region

    Public Function GetUsage(maximumDisplayWidth As Integer) As String
        ' The help text is built from this instance's option attributes. Lines are wrapped at
        ' maximumDisplayWidth, and option names are shown with dashes.
        Dim help As New Text.HelpText("ProcessMonitor") With {.MaximumDisplayWidth = maximumDisplayWidth, .AddDashesToOption = True}
        help.AddOptions(Me)
        Return help.ToString()
    End Function

End Class
