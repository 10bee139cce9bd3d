' Starts the program the way the user does, through stubs/start, in a process group of its own,
' and gathers the lines that the program and its stand-ins print.
Public Class ProgramRun
    Implements IDisposable

    Private ReadOnly proc As Process
    Private ReadOnly output As New List(Of String)

    Public Sub New(Optional feedDir As String = Nothing)
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "stubs", "start"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim info As New ProcessStartInfo("setsid", Path.Combine(root, "stubs", "start"))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        If feedDir IsNot Nothing Then info.EnvironmentVariables("MOT_FEED_DIR") = feedDir
        proc = New Process With {.StartInfo = info}
        AddHandler proc.OutputDataReceived, Sub(s, e)
                                                If e.Data IsNot Nothing Then SyncLock output : output.Add(e.Data) : End SyncLock
                                            End Sub
        proc.Start()
        proc.BeginOutputReadLine()
    End Sub

    Public ReadOnly Property Lines As List(Of String)
        Get
            SyncLock output
                Return New List(Of String)(output)
            End SyncLock
        End Get
    End Property

    ' Waits up to the given seconds for a line starting with the text; True when it came.
    Public Function WaitFor(text As String, seconds As Integer) As Boolean
        Return Poll(Function() Lines.Any(Function(l) l.StartsWith(text)), seconds)
    End Function

    Public Shared Function Poll(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    ' Runs xdotool on the program's display and returns what it prints.
    Public Shared Function XDoTool(arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    ' Whether a window with exactly this title is on the display.
    Public Shared Function WindowShown(title As String) As Boolean
        Return XDoTool("search --name ""^" & title & "$""") <> ""
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM -- -" & proc.Id).WaitForExit()
        proc.WaitForExit(10000)
    End Sub
End Class
