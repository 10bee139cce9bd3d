Imports Microsoft.Win32

' The program runs one at a time: each run drives the same display, registry and feed port.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One run of the start command with the stand-in feed of stubs/feed (version 1.4, not newer), held until the restart step.
Public Class DefaultRun
    Implements IDisposable

    Public Const SessionManager = "SYSTEM\CURRENTCONTROLSET\CONTROL\Session Manager"
    Public Const PageDefrag = "SOFTWARE\Sysinternals\PageDefrag"
    Public ReadOnly Run As ProgramRun
    Public ReadOnly SawFirstStep As Boolean
    Public ReadOnly SawLastStep As Boolean

    ''' <summary>
    ''' Both values are cleared first, so a value read afterwards can only come from this run. The
    ''' constructor then waits for the shutdown.exe line for up to 120 seconds, so every test in
    ''' MaintenanceTests sees the finished output.
    ''' </summary>
    Public Sub New()
        ClearValue(Registry.LocalMachine, SessionManager, "BootExecute")
        ClearValue(Registry.CurrentUser, PageDefrag, "EulaAccepted")
        Run = New ProgramRun()
        ' Both window titles must be found in the same poll. After 120 seconds without that, the
        ' result is False.
        SawFirstStep = ProgramRun.Poll(Function() ProgramRun.WindowShown("Computer MOT") AndAlso
                                                  ProgramRun.WindowShown("Checking for Updates..."), 120)
        ' The result of WaitFor is ignored here. If shutdown.exe never appears, the failure shows
        ' up in the tests' own assertions instead.
        Run.WaitFor("shutdown.exe", 120)
        ' This is checked once, right after the shutdown line appears, and is not polled.
        SawLastStep = ProgramRun.WindowShown("Restarting Computer...")
        ' Mono writes registry values out three seconds after they are set.
        ProgramRun.Poll(Function() ReadValue(Registry.LocalMachine, SessionManager, "BootExecute") IsNot Nothing AndAlso
                                   ReadValue(Registry.CurrentUser, PageDefrag, "EulaAccepted") IsNot Nothing, 15)
    End Sub

    ''' <summary>
    ''' The key is opened writable, and a missing key is left alone. Passing False to DeleteValue
    ''' means an absent value does not throw.
    ''' </summary>
    Private Shared Sub ClearValue(hive As RegistryKey, keyName As String, valueName As String)
        Using key = hive.OpenSubKey(keyName, True)
            If key Is Nothing Then Return
            key.DeleteValue(valueName, False)
            key.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when either the key or the value is missing. Otherwise it returns whatever
    ''' GetValue yields, such as a string array for BootExecute or an integer for EulaAccepted.
    ''' </summary>
    Public Shared Function ReadValue(hive As RegistryKey, keyName As String, valueName As String) As Object
        Using key = hive.OpenSubKey(keyName)
            Return If(key Is Nothing, Nothing, key.GetValue(valueName))
        End Using
    End Function

    ''' <summary>
    ''' Disposing the run kills the program's whole process group, so no child keeps running into
    ''' the next test class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Run.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one DefaultRun for the whole class, so every test checks the output of a single
''' program run.
''' </summary>
Public Class MaintenanceTests
    Implements IClassFixture(Of DefaultRun)

    Private ReadOnly fixture As DefaultRun
    Private ReadOnly lines As List(Of String)

    Public Sub New(fixture As DefaultRun)
        Me.fixture = fixture
        ' Lines returns a copy taken after the fixture's waits, so this list does not change while
        ' the tests read it.
        lines = fixture.Run.Lines
    End Sub

    ''' <summary>
    ''' The program name is matched together with a trailing space. For example, "defrag.exe C: /f"
    ''' is kept for defrag.exe, while "pagedfrg.exe -o -t 0" is not.
    ''' </summary>
    Private Function LinesOf(program As String) As String()
        Return lines.Where(Function(l) l.StartsWith(program & " ")).ToArray()
    End Function

    <Fact>
    Public Sub Start_OpensTheWindowAndReachesTheUpdateCheck()
        Assert.True(fixture.SawFirstStep)
    End Sub

    <Fact>
    Public Sub FeedNotNewer_NoQuestionAndEveryStepRunsInOrder()
        ' Keeps the first word of each line and drops it when it equals the first word of the line
        ' before. The 58 regsvr32.exe lines therefore become one entry, while
        ' SetThreadExecutionState appears twice because other steps lie between its two lines.
        Dim steps = lines.Select(Function(l) l.Split(" "c)(0)).Where(Function(s, i) i = 0 OrElse s <> lines(i - 1).Split(" "c)(0))
        Assert.Equal({"SetThreadExecutionState", "CCleaner.exe", "SpybotSD.exe", "defrag.exe", "regsvr32.exe", "WUApiLib",
                      "pagedfrg.exe", "SetThreadExecutionState", "shutdown.exe"}, steps)
    End Sub

    <Fact>
    Public Sub KeepAwake_AsksForTheSystemAtStartAndSetsContinuousBeforeTheRestart()
        Assert.Equal({"SetThreadExecutionState 0x80000001", "SetThreadExecutionState 0x80000000"}, LinesOf("SetThreadExecutionState"))
        Assert.Equal("SetThreadExecutionState 0x80000001", lines.First())
    End Sub

    <Fact>
    Public Sub ClearJunkFiles_RunsCCleanerAuto()
        Assert.Equal({"CCleaner.exe /AUTO"}, LinesOf("CCleaner.exe"))
    End Sub

    <Fact>
    Public Sub SpywareScan_RunsSpybotWithItsFiveSwitches()
        Assert.Equal({"SpybotSD.exe /autocheck /autofix /autoclose /autoimmunize /taskbarhide"}, LinesOf("SpybotSD.exe"))
    End Sub

    <Fact>
    Public Sub Defragment_TakesTheThirdBranchForDrivesCThenD()
        Assert.Equal({"defrag.exe C: /f", "defrag.exe D: /f"}, LinesOf("defrag.exe"))
    End Sub

    <Fact>
    Public Sub RefreshInternetExplorer_RegistersEachOfThe58DllsSilently()
        Dim registered = LinesOf("regsvr32.exe")
        ' Counting distinct lines means a repeated DLL does not make up the 58. The pattern on the
        ' next line requires a silent registration of one .dll name on every line.
        Assert.Equal(58, registered.Distinct().Count())
        Assert.All(registered, Sub(l) Assert.Matches("^regsvr32\.exe /s \w+\.dll$", l))
        Assert.Equal("regsvr32.exe /s actxprxy.dll", registered.First())
        Assert.Equal("regsvr32.exe /s wvc.dll", registered.Last())
    End Sub

    <Fact>
    Public Sub AutomaticUpdates_EnablesTheServiceAndSavesNotifyBeforeInstallation()
        Assert.Equal({"WUApiLib EnableService", "WUApiLib Settings.Save NotificationLevel=aunlNotifyBeforeInstallation"}, LinesOf("WUApiLib"))
    End Sub

    <Fact>
    Public Sub DiskCheck_AddsTheRepairCheckToBootExecuteAndKeepsTheDefault()
        ' The order of the string array matters: the repair check must come before the default
        ' autocheck entry.
        Assert.Equal({"autocheck autochk /r \??\C:", "autocheck autochk *"}, DefaultRun.ReadValue(Registry.LocalMachine, DefaultRun.SessionManager, "BootExecute"))
    End Sub

    <Fact>
    Public Sub RegistryDefrag_AcceptsTheEulaThenRunsPageDefrag()
        ' The value is compared as a boxed Object, so it must be stored as the integer 1, not as
        ' the string "1".
        Assert.Equal(1, DefaultRun.ReadValue(Registry.CurrentUser, DefaultRun.PageDefrag, "EulaAccepted"))
        Assert.Equal({"pagedfrg.exe -o -t 0"}, LinesOf("pagedfrg.exe"))
    End Sub

    <Fact>
    Public Sub Restart_RunsShutdownLast()
        ' The restart line must be the very last line of all output.
        Assert.Equal("shutdown.exe -r -f", lines.Last())
        Assert.True(fixture.SawLastStep)
    End Sub
End Class
