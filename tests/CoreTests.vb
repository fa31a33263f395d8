''' <summary>Start, End, Stop, Version Info and the parts under them: clsEnv, the record file (clsCriptDes3), RecCollect.</summary>
Public Class CoreTests

    <Fact>
    Public Sub StartWritesSettingsAndAnEmptyUnattendedPlayEndsTheProgram()
        ' A fresh install with an empty play file passed as the argument makes the program play
        ' unattended. With nothing to play it must close on its own within 20 seconds and exit
        ' with code 0.
        Dim dir As String = FreshInstall()
        File.WriteAllText(Path.Combine(dir, "empty.wrp"), "")
        ' With a system tray, as a user's desktop has: the tray icon must be gone before the program ends.
        Dim tray As Process = Process.Start("trayer", "--edge top --align right")
        Try
            ' The one-second wait gives the tray process time to come up, so the program starts
            ' with a tray already present.
            Threading.Thread.Sleep(1000)
            Using p As Process = StartProgram(dir, Path.Combine(dir, "empty.wrp"))
                Assert.True(p.WaitForExit(20000), "the program did not close itself")
                Assert.Equal(0, p.ExitCode)
            End Using
        Finally
            ' The tray is killed in Finally so that a failed assertion does not leave it running
            ' into later tests.
            tray.Kill()
        End Try
        ' After the run, Env.xml holds the timer value 5000 and the Dat folder exists, which shows
        ' Start wrote its settings and folders. The trace log must hold both the START and the E N
        ' D markers of clsMain.Main.
        Assert.Contains("<UrlToUrlTimer>5000</UrlToUrlTimer>", File.ReadAllText(Path.Combine(dir, "Env", "Env.xml")))
        Assert.True(Directory.Exists(Path.Combine(dir, "Dat")))
        Dim log As String = File.ReadAllText(Path.Combine(dir, "Trace.log"))
        Assert.Contains("clsMain.Main-----START-----", log)
        Assert.Contains("clsMain.Main-----E N D-----", log)
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenAndReadBackAndAnOlderFileIsRewritten()
        ' This is the same settings file under AppPath that clsEnv.serialize writes and
        ' clsEnv.initialize reads.
        Dim file As String = Path.Combine(WebRecPlay.clsMain.AppPath, "Env", "Env.xml")
        OnUi(Sub()
                 MainForm()
                 WebRecPlay.clsEnv.Fields.PlayLoopCount = 7
                 WebRecPlay.clsEnv.Fields.MsgEnt = "True"
                 WebRecPlay.clsEnv.serialize()
                 ' Putting a new clsEnvF in Fields before initialize makes the asserted 7 and
                 ' "True" come from the file, not from the object still in memory.
                 WebRecPlay.clsEnv.Fields = New WebRecPlay.clsEnv.clsEnvF
                 WebRecPlay.clsEnv.initialize()
                 Assert.Equal(7, WebRecPlay.clsEnv.Fields.PlayLoopCount)
                 Assert.Equal("True", WebRecPlay.clsEnv.Fields.MsgEnt)
                 ' Swapping the version stamp in the file for another one makes initialize rewrite
                 ' the file with the program's own stamp. The stored PlayLoopCount of 7 must
                 ' survive that rewrite.
                 IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("20100403000001", "20000101000000"))
                 WebRecPlay.clsEnv.initialize()
                 Assert.Contains("<VersionDate>20100403000001</VersionDate>", IO.File.ReadAllText(file))
                 Assert.Equal(7, WebRecPlay.clsEnv.Fields.PlayLoopCount)
                 ' These values are put back and serialized so that later tests reading Env.xml
                 ' start from them; the Play Setting test expects PlayLoopCount 1.
                 WebRecPlay.clsEnv.Fields.PlayLoopCount = 1
                 WebRecPlay.clsEnv.Fields.MsgEnt = "False"
                 WebRecPlay.clsEnv.serialize()
             End Sub)
    End Sub

    <Fact>
    Public Sub RecordFileKeepsEachRowOnOneLineWithTheValueEncrypted()
        ' A GUID in the name keeps each run's record file apart from every other run.
        Dim file As String = Path.Combine(Path.GetTempPath(), "wrpsave" & Guid.NewGuid().ToString("N") & ".wrp")
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 ' A new empty Collection starts the record with no rows, and each RecCollect call
                 ' adds to it.
                 SetPrivate(frm, "RecdCollectn", New Collection)
                 ' RecCollect takes the row kind, page title and URL, then nine more fields. In
                 ' the FORM call those are form, tag, type, name and value, here a password field
                 ' whose value mixes non-ASCII and ASCII text.
                 CallPrivate(frm, "RecCollect", "URLW", "T", "http://h/a", "", "", "", "", "", "", "", "", "")
                 CallPrivate(frm, "RecCollect", "FORM", "T", "http://h/a", "f", "INPUT", "password", "pw", "秘密 hunter2", "", "", "", "")
                 CallPrivate(frm, "RecSave", file)
                 ' The file is read back as Shift-JIS. Exactly two lines for two rows shows the
                 ' encrypted value stayed on its row's line, and the plain "hunter2" must not
                 ' appear in it.
                 Dim lines() As String = IO.File.ReadAllLines(file, Text.Encoding.GetEncoding("SHIFT-JIS"))
                 Assert.Equal(2, lines.Length)
                 Assert.DoesNotContain("hunter2", lines(1))
                 ' RecRead_Sub gives a 1-based Collection of string arrays. In the FORM row, index
                 ' 7 is the field name, 8 the decrypted value and 13 is empty. The first row
                 ' carries VersionDate2 at index 13.
                 Dim rows As Collection = CallPrivate(frm, "RecRead_Sub", file)
                 Assert.Equal("秘密 hunter2", rows(2)(8))
                 Assert.Equal("pw", rows(2)(7))
                 Assert.Equal("", rows(2)(13))
                 Assert.Equal(WebRecPlay.clsEnv.Fields.VersionDate2, rows(1)(13))
                 ' A file that can't be written is reported, not taken as saved.
                 Assert.Contains("RecSave", Answering(Sub() CallPrivate(frm, "RecSave", Path.Combine(file & ".missing", "x.wrp"))))
             End Sub)
    End Sub

    <Fact>
    Public Sub RecCollectReplacesARepeatedUrlAndACheckedFormRowByItsAction()
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 ' RecdPagesCnt is reset along with the rows, so the 2 asserted below counts only
                 ' these calls.
                 SetPrivate(frm, "RecdCollectn", New Collection)
                 SetPrivate(frm, "RecdPagesCnt", 0)
                 ' Walkthrough: URLW opens the record. URL_ for /b is replaced by URLX for the
                 ' same URL. The text FORM row stays, and the radio row checked True is replaced
                 ' by the ACTN with the same form, tag, type, name and value. That leaves four
                 ' rows and a page count of 2 for /a and /b.
                 CallPrivate(frm, "RecCollect", "URLW", "T", "http://h/a", "", "", "", "", "", "", "", "", "")
                 CallPrivate(frm, "RecCollect", "URL_", "T", "http://h/b", "", "", "", "", "", "", "", "", "")
                 CallPrivate(frm, "RecCollect", "URLX", "T", "http://h/b", "", "", "", "", "", "", "", "", "")
                 CallPrivate(frm, "RecCollect", "FORM", "T", "http://h/b", "f", "INPUT", "text", "q", "x", "", "", "", "")
                 CallPrivate(frm, "RecCollect", "FORM", "T", "http://h/b", "f", "INPUT", "radio", "r", "1", "True", "", "", "")
                 CallPrivate(frm, "RecCollect", "ACTN", "T", "http://h/b", "f", "INPUT", "radio", "r", "1", "True", "<input>", "", "http://h/c")
                 Dim rows As Collection = GetPrivate(frm, "RecdCollectn")
                 Assert.Equal("URLW,URLX,FORM,ACTN", String.Join(",", rows.Cast(Of String()).Select(Function(r) r(1))))
                 Assert.Equal(2, GetPrivate(frm, "RecdPagesCnt"))
             End Sub)
    End Sub

    <Fact>
    Public Sub StopWithNothingRecordedSaysRecordingError()
        Dim said As String = Nothing
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 ' Start followed at once by Stop, with no browser steps between, must give the
                 ' "Recording ERROR" message. CloseBrowsers then quits the window that Start
                 ' opened.
                 CallPrivate(frm, "mnuRecordStart_Click", Nothing, EventArgs.Empty)
                 said = Answering(Sub() CallPrivate(frm, "mnuRecordStop_Click", Nothing, EventArgs.Empty))
                 RecordTests.CloseBrowsers()
             End Sub)
        Assert.Contains("Recording ERROR", said)
    End Sub

    <Fact>
    Public Sub VersionInfoShowsTheFileVersion()
        Dim said As String = Nothing
        ' The version dialog must show the file version text "Ver.1.0.0.0".
        OnUi(Sub() said = Answering(Sub() CallPrivate(MainForm(), "mnuVersion_Click", Nothing, EventArgs.Empty)))
        Assert.Contains("Ver.1.0.0.0", said)
    End Sub
End Class
