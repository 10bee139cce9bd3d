Imports System.Net
Public Class Form1
    ''' <summary>
    ''' Flag values passed to the Win32 SetThreadExecutionState call; they are combined with Or, so
    ''' each value is a separate bit.
    ''' </summary>
    Public Enum Execution_State As Integer
        ES_SYSTEM_REQUIRED = &H1
        ES_DISPLAY_REQUIRED = &H2
        ES_USER_PRESENT = &H4
        ''' <summary>
        ''' Bit 31 makes the other flags persist until the next call that includes it, instead of
        ''' only resetting the idle timer once. As an Integer literal this value is negative, but
        ''' the bit pattern is what the API reads.
        ''' </summary>
        ES_CONTINUOUS = &H80000000
        ES_AWAYMODE_REQUIRED = &H40
    End Enum

''' <summary>
''' Declared as a Sub, so the previous execution state that the API returns is discarded and cannot
''' be restored later.
''' </summary>
Public Declare Sub SetThreadExecutionState Lib "kernel32" (ByVal esFlags _
As Execution_State)
    Private picValue As Integer = 0
    ''' <summary>
    ''' Runs the whole maintenance sequence synchronously on the UI thread as the form loads. It
    ''' keeps the machine awake, checks a feed for a newer release, and then runs each external tool
    ''' in turn, waiting for each to exit. After that it re-registers browser-related libraries,
    ''' enables automatic updates, schedules a boot-time disk check and, on older systems, runs a
    ''' page-file defrag. Finally it releases the stay-awake request and forces a restart. Every
    ''' stage advances the progress bar once and updates the status label, so the user can see which
    ''' step is running.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Windows Update Agent COM object; it is only created inside the later Try block, so a
        ' failure to create it is swallowed there.
        Dim updateapp As WUApiLib.AutomaticUpdates
        ' A single Process instance is reused for every external tool: each stage rewrites
        ' StartInfo and starts it again.
        Dim xproc As New Process
        ' Starts as the full OSVersion string and is then overwritten with one of three labels
        ' ("7", "Vista", "XP") that select the defrag arguments and the registry-defrag step.
        Dim OSname As String
        Dim esFlags As Execution_State
        OSname = System.Environment.OSVersion.ToString
        Dim myPath = Application.StartupPath
        Dim oWebClient As WebClient = New WebClient
        ' ES_CONTINUOUS Or ES_SYSTEM_REQUIRED keeps the system from sleeping for the entire run;
        ' it is cleared again just before the restart.
        esFlags = Execution_State.ES_CONTINUOUS Or Execution_State.ES_SYSTEM_REQUIRED
        SetThreadExecutionState(esFlags)

        ' Any NT version at or above 6.1 counts as "7", so later releases also take this branch.
        ' Example: 6.1.7601 gives "7"; a string containing "NT 6.0" gives "Vista"; 5.1 falls
        ' through to "XP".
        If System.Environment.OSVersion.Platform = PlatformID.Win32NT And System.Environment.OSVersion.Version >= New Version(6, 1) Then
            OSname = "7"
        ElseIf InStr(OSname, "NT 6.0") Then
            OSname = "Vista"
        Else
            OSname = "XP"
        End If

        ' Load normally runs before the form is first shown, so Show plus DoEvents forces the
        ' window and label to paint before the long blocking work starts.
        Me.Show()
        Application.DoEvents()
        lblStatus.Text = "Checking for Updates..."
        Application.DoEvents()
        ' Blocks the UI thread for one second so the status text stays readable before the next
        ' step begins.
        System.Threading.Thread.Sleep(1000)
        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            Dim versionNew As Double
            ' The running version is hard-coded here; the feed's version is compared against it as
            ' a Double.
            Dim versionCurrent As Double = 1.4
            Dim downloadURL As String = ""
            versionNew = 0
            ' With no resolver, DTD or external entity references inside the feed are not fetched.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(My.Settings.UpdateFeedURL)
            ' Val reads the leading numeric part of the text: "1.5" gives 1.5, which is greater
            ' than 1.4 and triggers the prompt, while non-numeric text gives 0 and no prompt. If
            ' the element is missing, the indexer yields Nothing, InnerText throws, and the Catch
            ' skips the update check entirely.
            versionNew = Val(xmlDoc.GetElementsByTagName("version")(0).InnerText)
            downloadURL = xmlDoc.GetElementsByTagName("latest_url")(0).InnerText

            If versionCurrent < versionNew Then
                If MsgBox("There is an update available. Do you wish to download it?", vbYesNo, "Update Available") = vbYes Then
                    ' Only http and https addresses are launched; any other scheme silently skips
                    ' the download even after the user answers Yes.
                    If downloadURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Or downloadURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                        xproc.StartInfo.FileName = downloadURL
                        xproc.StartInfo.Arguments = ""
                        ' Starting a URL as the file name hands it to the shell's default browser.
                        ' End then terminates the application at once, so none of the maintenance
                        ' steps run.
                        xproc.Start()
                        End
                    End If
                End If
            End If
        Catch ex As Exception
        End Try


        ' This is one of nine PerformStep calls, one per stage, each moving the bar by its
        ' configured step.
        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Clearing Junk Files..."
        Application.DoEvents()
        System.Threading.Thread.Sleep(1000)

        ' Hidden window style applies to every later start because StartInfo is reused.
        xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        xproc.StartInfo.FileName = myPath + "\CCleaner\CCleaner.exe"
        xproc.StartInfo.Arguments = "/AUTO"
        xproc.Start()
        ' Polls instead of blocking so the message loop keeps running and the form repaints while
        ' the tool works. The loop spins until the process exits and has no timeout.
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        ' Close releases the process handle but keeps StartInfo, which the next stage overwrites.
        xproc.Close()


        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Scanning for Spyware/Adware..."
        ' Runs the bundled scanner from the application folder with switches that scan, fix and
        ' close it without user interaction.
        xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        xproc.StartInfo.FileName = myPath + "\Spybot\SpybotSD.exe"
        xproc.StartInfo.Arguments = "/autocheck /autofix /autoclose /autoimmunize /taskbarhide"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.Close()

        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Defragmenting Hard Drives..."
        ' Defrag switches differ by OS label; the "7" branch uses /C to cover every volume in one
        ' run.
        If OSname = "7" Then
            xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\defrag.exe"
            xproc.StartInfo.Arguments = "/C /H"
            xproc.Start()
            While xproc.HasExited = False
                Application.DoEvents()
            End While
            xproc.Close()
        ElseIf OSname = "Vista" Then
            xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\defrag.exe"
            ' The Vista syntax takes all volumes with -c, so a single run is enough.
            xproc.StartInfo.Arguments = "-c -w -f"
            xproc.Start()
            While xproc.HasExited = False
                Application.DoEvents()
            End While
            xproc.Close()
        Else
            xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\defrag.exe"
            ' The XP branch defragments one drive per run, so C: and D: each get their own start
            ' and wait. A missing D: only makes the second run fail, and its exit code is not
            ' checked.
            xproc.StartInfo.Arguments = "C: /f "
            xproc.Start()
            While xproc.HasExited = False
                Application.DoEvents()
            End While
            xproc.Close()

            xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\defrag.exe"
            xproc.StartInfo.Arguments = "D: /f "
            xproc.Start()
            While xproc.HasExited = False
                Application.DoEvents()
            End While
            xproc.Close()
        End If
        Me.pbProgress.PerformStep()
        Application.DoEvents()
        ' The status label shown for the library re-registration that follows.
        lblStatus.Text = "Refreshing Internet Explorer..."
        ' Each of the following arguments re-registers one library with regsvr32 in silent mode,
        ' so no dialog appears even when a library is absent on this OS. The runs are strictly
        ' sequential: each starts only after the previous one has exited. The same handle is
        ' reused without Close until the end of the list.
        xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\regsvr32.exe"
        xproc.StartInfo.Arguments = "/s actxprxy.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s axaltocm.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s basecsp.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s Browseui.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s cryptdlg.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s cryptext.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s cryptnet.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s cryptui.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s dmocx.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s dssenh.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s dsuiext.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s explorerFrame.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s extmgr.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s gpkcsp.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s helpPaneProxy.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s hlink.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s hotStartUserAgent.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s ieapfltr.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s iedkcs32.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s iepeers.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s ifxcardm.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s imapi.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s imapi2.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s imapi2fs.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s infocardapi.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s initpki.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mimefilt.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s Mshtml.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mshtmled.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mssign32.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mssip32.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mstime.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s msvbvm60.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s mSVidCtl.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s nlhtml.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s nvapi.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s objsel.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s occache.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s offfilt.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s Oleaut32.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s photoMetadataHandler.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s propsys.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s regCtrl.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s rsaenh.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s rtffilt.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s sccbase.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s shell32.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s Shdocvw.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s shsvcs.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s slbcsp.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s softpub.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s thumbcache.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s tvratings.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s urlmon.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s winethc.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s winhttp.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s wintrust.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        xproc.StartInfo.Arguments = "/s wvc.dll"
        xproc.Start()
        While xproc.HasExited = False
            Application.DoEvents()
        End While
        ' The only Close for the whole registration batch.
        xproc.Close()

        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Enabling Windows Automatic Updates..."

        ' Any COM or permission failure while changing update settings is swallowed, and the run
        ' continues.
        Try
            updateapp = New WUApiLib.AutomaticUpdates
            updateapp.EnableService()
            ' Sets the level to notify before installation; the change takes effect only when
            ' Settings.Save runs.
            updateapp.Settings.NotificationLevel = WUApiLib.AutomaticUpdatesNotificationLevel.aunlNotifyBeforeInstallation
            updateapp.Settings.Save()
        Catch ex As Exception
        End Try
        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Initiating Disk Check..."
        Application.DoEvents()
        ' Replaces the whole BootExecute multi-string. The first entry runs autochk with /r on C:
        ' at the next boot, which the forced restart at the end triggers. The second entry keeps
        ' the standard check of all drives. Any other entries already present are lost.
        My.Computer.Registry.SetValue _
            ("HKEY_LOCAL_MACHINE\SYSTEM\CURRENTCONTROLSET\CONTROL\Session Manager", "BootExecute", New String() {"autocheck autochk /r \??\C:", "autocheck autochk *"}, Microsoft.Win32.RegistryValueKind.MultiString)

        Me.pbProgress.PerformStep()
        Application.DoEvents()
        lblStatus.Text = "Initiating Registry Defrag..."
        Application.DoEvents()
        ' Runs only for the "XP" label, which covers everything not recognised as 7 or Vista.
        If OSname <> "7" And OSname <> "Vista" Then
            ' Pre-sets the tool's EulaAccepted value as a DWORD of 1 so it can run without
            ' stopping for a prompt.
            My.Computer.Registry.SetValue _
            ("HKEY_CURRENT_USER\SOFTWARE\Sysinternals\PageDefrag", "EulaAccepted", "1", Microsoft.Win32.RegistryValueKind.DWord)
            Application.DoEvents()
            xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            xproc.StartInfo.FileName = myPath + "\PageDefrag\pagedfrg.exe"
            xproc.StartInfo.Arguments = "-o -t 0"
            xproc.Start()
            While xproc.HasExited = False
                Application.DoEvents()
            End While
            xproc.Close()
        End If
        Me.pbProgress.PerformStep()
        ' ES_CONTINUOUS alone clears the system-required bit set at the start, so the machine may
        ' sleep normally again.
        esFlags = Execution_State.ES_CONTINUOUS
        SetThreadExecutionState(esFlags)
        lblStatus.Text = "Restarting Computer..."
        xproc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        xproc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("SystemRoot") + "\System32\shutdown.exe"
        ' Restarts the computer and forces open applications to close. This process is not waited
        ' on: Close only drops the handle.
        xproc.StartInfo.Arguments = "-r -f"
        xproc.Start()
        xproc.Close()
        xproc = Nothing

        ' The final step advances the bar to the end while the restart is already under way.
        Me.pbProgress.PerformStep()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicks on the status label have no effect.
    ''' </summary>
    Private Sub lblStatus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStatus.Click
    End Sub
End Class
