''' <summary>
''' Runs the program against a fresh temporary feed folder per test, passed through MOT_FEED_DIR,
''' and ends each run's process group when its Using block closes. With a feed of version 2.0 the
''' "Update Available" window must appear and no CCleaner.exe line may follow within two seconds;
''' pressing Tab then Return in that window must still let the run reach shutdown.exe. With a folder
''' holding no MOTver.xml, the run must reach shutdown.exe as well.
''' </summary>
Public Class UpdateCheckTests

    ' A folder to serve as the feed, holding MOTver.xml when xml is given.
    Private Shared Function FeedDir(Optional xml As String = Nothing) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "motfeed-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        If xml IsNot Nothing Then File.WriteAllText(Path.Combine(dir, "MOTver.xml"), xml)
        Return dir
    End Function

    <Fact>
    Public Sub NewerFeed_AsksAndHoldsTheStepsUntilAnsweredNo()
        Using run As New ProgramRun(FeedDir("<MOTver><version>2.0</version><latest_url>http://127.0.0.1:8470/</latest_url></MOTver>"))
            Assert.True(ProgramRun.Poll(Function() ProgramRun.WindowShown("Update Available"), 120))
            Threading.Thread.Sleep(2000)
            Assert.DoesNotContain(run.Lines, Function(l) l.StartsWith("CCleaner.exe"))
            ProgramRun.XDoTool("search --name ""^Update Available$"" windowfocus --sync key Tab Return")
            Assert.True(run.WaitFor("shutdown.exe", 60))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableFeed_TheStepsRun()
        Using run As New ProgramRun(FeedDir())
            Assert.True(run.WaitFor("shutdown.exe", 120))
        End Using
    End Sub
End Class
