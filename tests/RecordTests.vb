''' <summary>Start Record (recording issue): the program's own record path and RecCollect's rules.</summary>
Public Class RecordTests

    ''' <summary>Quits every stand-in browser, so the next Shell opens a fresh one.</summary>
    Friend Shared Sub CloseBrowsers()
        Dim wins As Object = New Shell32.Shell().Windows()
        ' The windows are walked from last to first, so if quitting one removes it from the
        ' collection, the indexes still to visit stay valid.
        For i As Integer = wins.Count - 1 To 0 Step -1
            wins(i).Quit()
        Next
    End Sub

    Friend Shared Function Find(ByVal doc As Object, ByVal tag As String, ByVal name As String) As Object
        ' Find returns the first element with the exact tag name and either that name or that
        ' visible text. Otherwise it throws with the tag and name, so a failing test shows what
        ' was missing.
        For i As Integer = 0 To doc.all.length - 1
            Dim el As Object = doc.all.item(i)
            If el.tagName = tag AndAlso (el.name = name Or el.outerText = name) Then Return el
        Next
        Throw New Exception(tag & " " & name & " not on the page")
    End Function

    ''' <summary>A document still loading: its URL reads "" the first time.</summary>
    <Runtime.InteropServices.ComVisible(True)>
    Public Class LoadingDoc
        Implements mshtml.IHTMLDocument2
        Private Reads As Integer
        Public ReadOnly Property url As String Implements mshtml.IHTMLDocument2.url
            Get
                Reads += 1
                Return If(Reads = 1, "", "http://h/a")
            End Get
        End Property
        Public ReadOnly Property title As String Implements mshtml.IHTMLDocument2.title
            Get
                Return "A"
            End Get
        End Property
        Public ReadOnly Property all As Object Implements mshtml.IHTMLDocument2.all
        Public ReadOnly Property forms As Object Implements mshtml.IHTMLDocument2.forms
        Public ReadOnly Property frames As Object Implements mshtml.IHTMLDocument2.frames
        Public ReadOnly Property activeElement As mshtml.IHTMLElement Implements mshtml.IHTMLDocument2.activeElement
        Public Sub close() Implements mshtml.IHTMLDocument2.close
        End Sub
    End Class

    <Runtime.InteropServices.DllImport("libwin32stub.so")>
    Private Shared Sub ws_set_document(ByVal server As Integer, ByVal punk As IntPtr)
    End Sub

    <Fact>
    Public Sub TheFrontDocumentIsReadAgainWhileItsUrlIsEmpty()
        OnUi(Sub()
                 Dim wb As New SHDocVw.WebBrowser
                 Try
                     ws_set_document(wb.HWND + 1, Runtime.InteropServices.Marshal.GetIUnknownForObject(New LoadingDoc))
                     Dim front As Type = GetType(WebRecPlay.frmMain).Assembly.GetType("WebRecPlay.modFrontIe")
                     front.GetMethod("GetFrontIeObj").Invoke(Nothing, New Object() {wb.HWND})
                     Assert.Equal("http://h/a", front.GetField("FrontIeDocUrl").GetValue(Nothing))
                 Finally
                     wb.Quit()
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub RecordsPagesFormValuesAndClicks()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wrprec" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Page one links to two. Two has form f1 with a text field, a select, a checkbox and a
        ' submit, and page three ends the walk.
        File.WriteAllText(Path.Combine(dir, "one.html"), "<html><head><title>Page One</title></head><body><a href=""two.html"">Next page</a></body></html>")
        File.WriteAllText(Path.Combine(dir, "two.html"), "<html><head><title>Page Two</title></head><body><form name=""f1"" action=""three.html"">" &
            "<input type=""text"" name=""user""><select name=""color""><option value=""r"">Red</option><option value=""b"">Blue</option></select>" &
            "<input type=""checkbox"" name=""news"" value=""yes""><input type=""submit"" name=""go"" value=""Send""></form></body></html>")
        File.WriteAllText(Path.Combine(dir, "three.html"), "<html><head><title>Page Three</title></head><body>done</body></html>")
        Dim rows As Collection = Nothing
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 CallPrivate(frm, "mnuRecordStart_Click", Nothing, EventArgs.Empty)
                 ' Start opened a browser, and the first Shell window is the one driven here. Each
                 ' 2.5-second pump gives the recorder time to note a page before the next step.
                 Dim wb As Object = New Shell32.Shell().Windows()(0)
                 Pump(2500)
                 wb.UserNavigate(New Uri(Path.Combine(dir, "one.html")).AbsoluteUri)
                 Assert.True(PumpUntil(Function() wb.Document.title = "Page One", 5000))
                 Pump(2500)
                 wb.UserClick(Find(wb.Document, "A", "Next page"))
                 Assert.True(PumpUntil(Function() wb.Document.title = "Page Two", 5000))
                 Pump(2500)
                 Dim doc As Object = wb.Document
                 wb.UserType(Find(doc, "INPUT", "user"), "alice")
                 ' The select's value is set directly rather than by a user event, yet it must
                 ' still be recorded as select-one with "b".
                 Find(doc, "SELECT", "color").value = "b"
                 wb.UserClick(Find(doc, "INPUT", "news"))
                 wb.UserClick(Find(doc, "INPUT", "go"))
                 Assert.True(PumpUntil(Function() wb.Document.title = "Page Three", 5000))
                 Pump(2500)
                 Answering(Sub() CallPrivate(frm, "mnuRecordStop_Click", Nothing, EventArgs.Empty))
                 ' Stop saves the record to Dat\Default.dat, which is read back here.
                 rows = CallPrivate(frm, "RecRead_Sub", Path.Combine(WebRecPlay.clsMain.AppPath, "Dat", "Default.dat"))
                 CloseBrowsers()
             End Sub)
        Dim got As New List(Of String)
        For Each r As String() In rows
            ' Each row is reduced to its kind, title and fields 4 to 9: form, tag, type, name,
            ' value and the checked flag.
            got.Add(String.Join("|", r(1), r(2), r(4), r(5), r(6), r(7), r(8), r(9)))
        Next
        ' Expected: URLW, then URLX for Page One, then the link click, then URL_ for each later
        ' page. After that comes one FORM per field in page order, with the checkbox carrying
        ' True, and an ACTN for the submit.
        Assert.Equal(New String() {
            "URLW|||||||", "URLX|Page One||||||",
            "ACTN|Page One|F<*>|A||||",
            "URL_|Page Two||||||",
            "FORM|Page Two|f1|INPUT|text|user|alice|", "FORM|Page Two|f1|SELECT|select-one|color|b|", "FORM|Page Two|f1|INPUT|checkbox|news|yes|True",
            "ACTN|Page Two|f1|INPUT|submit|go|Send|",
            "URL_|Page Three||||||"}, got.ToArray())
    End Sub
End Class
