''' <summary>Play (playback issue): unattended play of the real program, and the rules playback rests on.</summary>
Public Class PlayTests

    ''' <summary>
    ''' Page A links to X and B. Page B has form f0, whose action is /x.html, and form f1, which
    ''' posts user and the go button to /c.html. Page C ends the walk. Any request for /x.html would
    ''' show the wrong link or form was used.
    ''' </summary>
    Private Shared Function Site() As TestHttpServer
        Return New TestHttpServer(New Dictionary(Of String, String) From {
            {"/a.html", "<html><head><title>A</title></head><body><a href=""/x.html"">to X</a> <a href=""/b.html"">to B</a></body></html>"},
            {"/b.html", "<html><head><title>B</title></head><body><form name=""f0"" action=""/x.html""><input type=""text"" name=""user""></form>" &
                "<form name=""f1"" action=""/c.html"" method=""post""><input type=""text"" name=""user""><input type=""submit"" name=""go"" value=""Send""></form></body></html>"},
            {"/c.html", "<html><head><title>C</title></head><body>done</body></html>"}})
    End Function

    ''' <summary>Runs mono WebRecPlay.exe on the given play file rows in a fresh install; returns its folder.</summary>
    Private Shared Function PlayUnattended(ByVal files As Dictionary(Of String, String()), ByVal playFile As String) As String
        Dim dir As String = FreshInstall()
        ' Short timers of 500 and 5000 keep an unattended play well inside the 90-second wait
        ' below.
        WriteSettings(dir, "UrlToUrlTimer", "500", "TimeoutTimer", "5000")
        For Each f As KeyValuePair(Of String, String()) In files
            ' Play files are written in Shift-JIS, the encoding the program's record files are
            ' read in.
            File.WriteAllLines(Path.Combine(dir, f.Key), f.Value, Text.Encoding.GetEncoding("SHIFT-JIS"))
        Next
        Using p As Process = StartProgram(dir, Path.Combine(dir, playFile))
            ' A program that has not ended is killed before the assertion fails, so no process
            ' outlives the test.
            Dim ended As Boolean = p.WaitForExit(90000)
            If Not ended Then p.Kill()
            Assert.True(ended, "the program did not close itself")
        End Using
        Return dir
    End Function

    <Fact>
    Public Sub UnattendedPlayReplaysPagesFormValuesAndClicks()
        Using web As TestHttpServer = Site()
            ' The first ACTN picks the link by its outer HTML and text "to B", not the X link. The
            ' FORM row fills user in f1, and the submit ACTN must post from f1, not f0. The
            ' expected requests are GET /a, GET /b and a POST of user=bob&go=Send to /c.
            Dim rows() As String = {
                Row("URLW", "A", web.Url("/a.html")),
                Row("ACTN", "A", web.Url("/a.html"), "F<*>", "A", "", "", "", "", "<a href=""/b.html"">to B</a>", "to B", web.Url("/b.html")),
                Row("URL_", "B", web.Url("/b.html")),
                Row("FORM", "B", web.Url("/b.html"), "f1", "INPUT", "text", "user", "bob"),
                Row("ACTN", "B", web.Url("/b.html"), "f1", "INPUT", "submit", "go", "Send", "", "<input type=""submit"" name=""go"" value=""Send"">", "", web.Url("/c.html")),
                Row("URL_", "C", web.Url("/c.html"))}
            ' The folder is returned so that the trace log can be checked for the end marker.
            Dim dir As String = PlayUnattended(New Dictionary(Of String, String()) From {{"rec.wrp", rows}}, "rec.wrp")
            Assert.Equal(New String() {"GET /a.html", "GET /b.html", "POST /c.html user=bob&go=Send"}, web.Requests)
            Dim log As String = File.ReadAllText(Path.Combine(dir, "Trace.log"))
            Assert.Contains("-----E N D-----", log)
        End Using
    End Sub

    <Fact>
    Public Sub UnattendedPlayOfAListPlaysEachFile()
        Using web As TestHttpServer = Site()
            ' The .wls file lists play files by name, one per line. Playing it must play each
            ' listed file in order, which gives one GET for each.
            Dim dir As String = PlayUnattended(New Dictionary(Of String, String()) From {
                {"one.wrp", New String() {Row("URLW", "A", web.Url("/a.html"))}},
                {"two.wrp", New String() {Row("URLW", "C", web.Url("/c.html"))}},
                {"all.wls", New String() {"one.wrp", "two.wrp"}}}, "all.wls")
            Assert.Equal(New String() {"GET /a.html", "GET /c.html"}, web.Requests)
        End Using
    End Sub

    ''' <summary>Plays three pages in process through the menu; returns the server's requests and the dialogs' texts.</summary>
    Private Shared Function PlayFromMenu(ByVal menu As String, ByVal onStep As Action(Of WebRecPlay.frmMain, TestHttpServer)) As String()
        Using web As TestHttpServer = Site()
            ' The record goes to Dat under AppPath and is made the PlayFilePath. The timer is
            ' lowered to 300 to keep the in-process play short.
            Dim file As String = Path.Combine(WebRecPlay.clsMain.AppPath, "Dat", "menu.wrp")
            IO.File.WriteAllLines(file, New String() {
                Row("URLW", "A", web.Url("/a.html")),
                Row("URL_", "B", web.Url("/b.html")),
                Row("URL_", "C", web.Url("/c.html"))}, Text.Encoding.GetEncoding("SHIFT-JIS"))
            Dim said As String = Nothing
            OnUi(Sub()
                     Dim frm As WebRecPlay.frmMain = MainForm()
                     WebRecPlay.clsEnv.Fields.PlayFilePath = file
                     WebRecPlay.clsEnv.Fields.UrlToUrlTimer = 300
                     said = Answering(Sub()
                                          CallPrivate(frm, menu, Nothing, EventArgs.Empty)
                                          ' Each check runs onStep first and then ends the wait
                                          ' once PlayStartFlg is False, meaning play has stopped,
                                          ' or after 60 seconds.
                                          PumpUntil(Function()
                                                        onStep(frm, web)
                                                        Return Not GetPrivate(frm, "PlayStartFlg")
                                                    End Function, 60000)
                                      End Sub)
                     ' initialize reloads Env.xml, undoing the in-memory PlayFilePath and timer
                     ' set above. CloseBrowsers quits the play's windows.
                     WebRecPlay.clsEnv.initialize()
                     RecordTests.CloseBrowsers()
                 End Sub)
            ' Index 0 holds the comma-joined requests and index 1 the dialog text.
            Return New String() {String.Join(",", web.Requests), said}
        End Using
    End Function

    <Fact>
    Public Sub PlayAllFrameReplaysAndSaysFinished()
        ' An empty step lets the play run through without interference.
        Dim got() As String = PlayFromMenu("mnuPlayAllFrame_Click", Sub(frm, web)
                                                                     End Sub)
        Assert.Equal("GET /a.html,GET /b.html,GET /c.html", got(0))
        Assert.Contains("Play was finished", got(1))
    End Sub

    <Fact>
    Public Sub PlayOneFrameHoldsUntilTheTrayIconIsClicked()
        Dim held As New List(Of Integer)
        Dim got() As String = PlayFromMenu("mnuPlayOneFrame_Click",
            Sub(frm, web)
                ' While play is paused and not downloading, waiting a second shows no request
                ' arrives during the hold. The request count is noted, and then a left click on
                ' the tray icon resumes play. Counts of 1, 2 and 3 show one page per hold.
                If GetPrivate(frm, "PlayPauseFlg") AndAlso Not GetPrivate(frm, "PlayDownload") Then
                    Pump(1000)
                    held.Add(web.Requests.Length)
                    CallPrivate(frm, "nicMain_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                End If
            End Sub)
        Assert.Equal("GET /a.html,GET /b.html,GET /c.html", got(0))
        Assert.Equal(New Integer() {1, 2, 3}, held.ToArray())
    End Sub

    <Fact>
    Public Sub PlayUrlCheckMatchesUrlOrSameTitleWithParameters()
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 ' The arguments are two titles, two URLs and a flag. Equal URLs pass whatever the
                 ' titles are. URLs that differ only in their query pass with equal titles, or
                 ' with unequal titles when the flag is False. A different path fails even with
                 ' equal titles.
                 Assert.True(CallPrivate(frm, "PlayUrlCheck", "X", "Y", "http://h/a.html", "http://h/a.html", True))
                 Assert.True(CallPrivate(frm, "PlayUrlCheck", "T", "T", "http://h/a.html?s=1", "http://h/a.html?s=2", True))
                 Assert.False(CallPrivate(frm, "PlayUrlCheck", "T", "U", "http://h/a.html?s=1", "http://h/a.html?s=2", True))
                 Assert.True(CallPrivate(frm, "PlayUrlCheck", "T", "U", "http://h/a.html?s=1", "http://h/a.html?s=2", False))
                 Assert.False(CallPrivate(frm, "PlayUrlCheck", "T", "T", "http://h/a.html", "http://h/b.html", True))
             End Sub)
    End Sub

    <Fact>
    Public Sub GetOneUrlTakesTheAttributeOfTheFirstTagOnly()
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 ' The attribute is matched as a whole name, so data-href is passed over. Double,
                 ' single or no quotes all work, and an empty value gives "". Only the first tag
                 ' of that kind is read, so the later href in the fifth case is not taken. The tag
                 ' name "A" matches "a" regardless of case.
                 Assert.Equal("b.html", CallPrivate(frm, "GetOneUrl", "<a href=""b.html"">B</a>", "a", "href"))
                 Assert.Equal("b.html", CallPrivate(frm, "GetOneUrl", "<a data-href='x' href='b.html'>B</a>", "a", "href"))
                 Assert.Equal("b.html", CallPrivate(frm, "GetOneUrl", "<a href=b.html title=t>B</a>", "a", "href"))
                 Assert.Equal("", CallPrivate(frm, "GetOneUrl", "<a href="""">B</a>", "a", "href"))
                 Assert.Equal("", CallPrivate(frm, "GetOneUrl", "<a name=""n"">B</a><a href=""c.html"">", "a", "href"))
                 Assert.Equal("b.html", CallPrivate(frm, "GetOneUrl", "<a href=""b.html"">B</a>", "A", "href"))
             End Sub)
    End Sub

    <Fact>
    Public Sub SearchElementFindsTheRecordedLinkAndFormField()
        Dim page As String = Path.Combine(Path.GetTempPath(), "wrpsearch" & Guid.NewGuid().ToString("N") & ".html")
        ' The page has two links with the same text "Go". Form f0 is named and form f1 has only an
        ' id, and each holds a user field and a submit named go, differing only in value.
        File.WriteAllText(page, "<html><head><title>S</title></head><body><a href=""x.html"">Go</a><a href=""y.html"">Go</a>" &
            "<form name=""f0""><input type=""text"" name=""user""><input type=""submit"" name=""go"" value=""Save""></form>" &
            "<form id=""f1""><input type=""text"" name=""user""><input type=""submit"" name=""go"" value=""Send""></form></body></html>")
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 Dim wb As New SHDocVw.WebBrowser
                 wb.Navigate(New Uri(page).AbsoluteUri)
                 Assert.True(PumpUntil(Function() Not wb.Busy, 5000))
                 Dim doc As mshtml.IHTMLDocument2 = wb.Document
                 ' rec builds a 20-field ACTN row. Index 4 is the form (F<*> as recorded for a
                 ' link), 5 the tag, 6 the type, 7 the name, 8 the value, 10 the outer HTML and 11
                 ' the text.
                 Dim rec = Function(frmName As String, tag As String, typ As String, name As String, value As String, html As String, text As String) _
                               New String() {"", "ACTN", "S", "", frmName, tag, typ, name, value, "", html, text, "", "", "", "", "", "", "", ""}
                 ' The link is chosen by its outer HTML, so y.html comes back even though the
                 ' first link has the same text.
                 Dim link As mshtml.IHTMLElement = CallPrivate(frm, "SearchElement", rec("F<*>", "A", "", "", "", "<a href=""y.html"">Go</a>", "Go"), doc)
                 Assert.Equal("<a href=""y.html"">Go</a>", link.outerHTML)
                 ' f1 is found by its id, and its text field and Send button are that form's first
                 ' and second elements.
                 Dim field As Object = CallPrivate(frm, "SearchElement", rec("f1", "INPUT", "text", "user", "", "", ""), doc)
                 Assert.Same(doc.forms.item(1).all.item(0), field)
                 Dim button As Object = CallPrivate(frm, "SearchElement", rec("f1", "INPUT", "submit", "go", "Send", "", ""), doc)
                 Assert.Same(doc.forms.item(1).all.item(1), button)
                 ' No element of that value in the form: the form itself comes back; outside any form, nothing.
                 Assert.Same(doc.forms.item(1), CallPrivate(frm, "SearchElement", rec("f1", "INPUT", "submit", "go", "Save", "", ""), doc))
                 Assert.Null(CallPrivate(frm, "SearchElement", rec("F<*>", "INPUT", "submit", "go", "Other", "", ""), doc))
                 ' A frame step takes the button of the first form whose action fits, not of a later form.
                 Dim frameStep As String() = rec("F<*>", "FRAME", "", "", "", "<frame src=""" & Path.GetFileName(page) & """>", "")
                 Assert.Same(doc.forms.item(0).all.item(1), CallPrivate(frm, "SearchElement", frameStep, doc))
                 ' Quit closes the browser this test created.
                 wb.Quit()
             End Sub)
    End Sub

    <Fact>
    Public Sub RecReadOfAListReadsALaterFilesFirstUrlwAsUrlx()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wrpwls" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' 1.wrp's FORM value holds a space, which must survive the read. In 2.wrp only the first
        ' URLW becomes URLX when read through the list; its second URLW stays.
        File.WriteAllLines(Path.Combine(dir, "1.wrp"), {Row("URLW", "A", "http://h/a"), Row("FORM", "A", "http://h/a", "f", "INPUT", "text", "q", "v 1")})
        File.WriteAllLines(Path.Combine(dir, "2.wrp"), {Row("URLW", "B", "http://h/b"), Row("URLW", "C", "http://h/c")})
        File.WriteAllLines(Path.Combine(dir, "all.wls"), {Path.Combine(dir, "1.wrp"), Path.Combine(dir, "2.wrp")})
        OnUi(Sub()
                 Dim rows As Collection = CallPrivate(MainForm(), "RecRead", Path.Combine(dir, "all.wls"))
                 Assert.Equal("URLW,FORM,URLX,URLW", String.Join(",", rows.Cast(Of String()).Select(Function(r) r(1))))
                 Assert.Equal("v 1", rows(2)(8))
             End Sub)
    End Sub
End Class
