' Stand-in for Internet Explorer's MSHTML document object model (the mshtml interop types): only the
' members that WebRecPlay calls, early- or late-bound. Pages are parsed with HtmlAgilityPack.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Web
Imports HtmlAgilityPack

Namespace mshtml

    Public Interface IHTMLElement
        ReadOnly Property tagName As String
        ReadOnly Property outerHTML As String
        ReadOnly Property outerText As String
        ReadOnly Property id As String
        Sub click()
    End Interface

    Public Interface HTMLFormElement
        Inherits IHTMLElement
        ReadOnly Property name As String
        ReadOnly Property all As Object
    End Interface

    Public Interface IHTMLDocument2
        ReadOnly Property url As String
        ReadOnly Property title As String
        ReadOnly Property all As Object
        ReadOnly Property forms As Object
        ReadOnly Property frames As Object
        ReadOnly Property activeElement As IHTMLElement
        Sub close()
    End Interface

    ''' <summary>A list with IE's length, Count and default item(i) (0-based, Nothing when out of range).</summary>
    <ComVisible(True)>
    Public Class HTMLCollection
        Implements IEnumerable
        Private ReadOnly L As IList
        Friend Sub New(l As IList)
            Me.L = l
        End Sub
        Public ReadOnly Property length As Integer
            Get
                Return L.Count
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        ''' <summary>
        ''' Only a numeric index is taken here; Internet Explorer's item also accepts a name or id
        ''' string and then returns the matching element or a collection of them.
        ''' </summary>
        Default Public ReadOnly Property item(i As Integer) As Object
            Get
                Return If(i >= 0 AndAlso i < L.Count, L(i), Nothing)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    ''' <summary>A frame's window: frames.item(i).document.</summary>
    <ComVisible(True)>
    Public Class HTMLWindowClass
        Friend ReadOnly Node As HtmlNode
        Private ReadOnly D As HTMLDocumentClass
        Friend Sub New(n As HtmlNode, d As HTMLDocumentClass)
            Node = n
            Me.D = d
        End Sub
        Public ReadOnly Property document As Object
            Get
                Return D
            End Get
        End Property
    End Class

    <ComVisible(True), ClassInterface(ClassInterfaceType.AutoDispatch)>
    Public Class HTMLDocumentClass
        Implements IHTMLDocument2
        Friend ReadOnly Browser As SHDocVw.WebBrowser
        Friend ReadOnly Doc As New HtmlDocument
        Friend ReadOnly FrameList As New List(Of HTMLWindowClass)
        Friend Active As HTMLElementClass
        Private ReadOnly mUrl, mTitle As String
        Private ReadOnly Map As New Dictionary(Of HtmlNode, HTMLElementClass)

        Friend Sub New(b As SHDocVw.WebBrowser, url As String, html As String)
            Browser = b
            mUrl = url
            Doc.LoadHtml(html)
            Dim t = Doc.DocumentNode.SelectSingleNode("//title")
            mTitle = If(t Is Nothing, "", HtmlEntity.DeEntitize(t.InnerText).Trim())
        End Sub

        Friend Function Wrap(n As HtmlNode) As HTMLElementClass
            If n Is Nothing Then Return Nothing
            If Not Map.ContainsKey(n) Then Map(n) = New HTMLElementClass(n, Me)
            Return Map(n)
        End Function

        Friend Function Elems(n As HtmlNode, deep As Boolean) As List(Of HTMLElementClass)
            Return If(deep, n.Descendants(), n.ChildNodes).Where(Function(c) c.NodeType = HtmlNodeType.Element).Select(AddressOf Wrap).ToList()
        End Function

        Friend Function Resolve(href As String) As String
            Try
                Return New Uri(New Uri(mUrl), href.Trim()).AbsoluteUri
            Catch
                Return href
            End Try
        End Function

        Public ReadOnly Property url As String Implements IHTMLDocument2.url
            Get
                Return mUrl
            End Get
        End Property
        Public ReadOnly Property title As String Implements IHTMLDocument2.title
            Get
                Return mTitle
            End Get
        End Property
        Public ReadOnly Property all As Object Implements IHTMLDocument2.all
            Get
                Return New HTMLCollection(Elems(Doc.DocumentNode, True))
            End Get
        End Property
        Public ReadOnly Property forms As Object Implements IHTMLDocument2.forms
            Get
                Return New HTMLCollection(Elems(Doc.DocumentNode, True).Where(Function(e) e.N.Name = "form").ToList())
            End Get
        End Property
        Public ReadOnly Property frames As Object Implements IHTMLDocument2.frames
            Get
                Return New HTMLCollection(FrameList)
            End Get
        End Property
        Public ReadOnly Property activeElement As IHTMLElement Implements IHTMLDocument2.activeElement
            Get
                Return If(Active, Wrap(Doc.DocumentNode.SelectSingleNode("//body")))
            End Get
        End Property
        ''' <summary>
        ''' Empty in this stub; in Internet Explorer, close ends a stream opened by document.open or
        ''' document.write and renders what was written.
        ''' </summary>
        Public Sub close() Implements IHTMLDocument2.close
        End Sub
    End Class

    <ComVisible(True), ClassInterface(ClassInterfaceType.AutoDispatch)>
    Public Class HTMLElementClass
        Implements HTMLFormElement
        Friend ReadOnly N As HtmlNode
        Friend ReadOnly D As HTMLDocumentClass
        Private mVal As String
        Private mChk As Boolean?
        Private mSel As Integer?

        Friend Sub New(n As HtmlNode, d As HTMLDocumentClass)
            Me.N = n
            Me.D = d
        End Sub

        Friend Function Attr(a As String) As String
            Return HtmlEntity.DeEntitize(N.GetAttributeValue(a, ""))
        End Function

        Private ReadOnly Property IsCheck As Boolean
            Get
                Return type = "checkbox" OrElse type = "radio"
            End Get
        End Property

        Public ReadOnly Property tagName As String Implements IHTMLElement.tagName
            Get
                Return N.Name.ToUpperInvariant()
            End Get
        End Property
        Public ReadOnly Property outerHTML As String Implements IHTMLElement.outerHTML
            Get
                Return N.OuterHtml
            End Get
        End Property
        Public ReadOnly Property outerText As String Implements IHTMLElement.outerText
            Get
                Return HtmlEntity.DeEntitize(N.InnerText)
            End Get
        End Property
        Public ReadOnly Property id As String Implements IHTMLElement.id
            Get
                Return Attr("id")
            End Get
        End Property
        Public ReadOnly Property name As String Implements HTMLFormElement.name
            Get
                Return Attr("name")
            End Get
        End Property
        Public ReadOnly Property type As String
            Get
                Dim t = Attr("type").ToLowerInvariant()
                Select Case N.Name
                    Case "input" : Return If(t = "", "text", t)
                    Case "button" : Return If(t = "", "submit", t)
                    ' Always select-one here, even for a select with the multiple attribute, which
                    ' Internet Explorer reports as select-multiple.
                    Case "select" : Return "select-one"
                    Case "textarea" : Return "textarea"
                End Select
                Return ""
            End Get
        End Property

        Friend ReadOnly Property Opts As List(Of HtmlNode)
            Get
                Return N.Descendants("option").ToList()
            End Get
        End Property
        Friend Shared Function OptVal(o As HtmlNode) As String
            Return HtmlEntity.DeEntitize(If(o.Attributes("value") Is Nothing, o.InnerText.Trim(), o.GetAttributeValue("value", "")))
        End Function
        ''' <summary>SELECT: index of the selected option (-1 when none).</summary>
        Friend Property SelIdx As Integer
            Get
                If mSel Is Nothing Then
                    Dim o = Opts
                    mSel = o.FindIndex(Function(x) x.Attributes("selected") IsNot Nothing)
                    If mSel < 0 AndAlso o.Count > 0 Then mSel = 0
                End If
                Return mSel.Value
            End Get
            Set(v As Integer)
                mSel = v
            End Set
        End Property

        Public Property value As String
            Get
                If N.Name = "select" Then Return If(SelIdx < 0, "", OptVal(Opts(SelIdx)))
                If mVal Is Nothing Then mVal = If(N.Name = "textarea", HtmlEntity.DeEntitize(N.InnerText), If(IsCheck AndAlso N.Attributes("value") Is Nothing, "on", Attr("value")))
                Return mVal
            End Get
            Set(v As String)
                If N.Name = "select" Then
                    Dim i = Opts.FindIndex(Function(o) OptVal(o) = v)
                    If i >= 0 Then SelIdx = i
                Else
                    mVal = v
                End If
            End Set
        End Property

        Public Property checked As Boolean
            Get
                If mChk Is Nothing Then mChk = N.Attributes("checked") IsNot Nothing
                Return mChk.Value
            End Get
            Set(v As Boolean)
                mChk = v
                If v AndAlso type = "radio" Then
                    For Each e In D.Elems(D.Doc.DocumentNode, True)
                        If e IsNot Me AndAlso e.type = "radio" AndAlso e.name = name AndAlso e.FormNode Is FormNode Then e.mChk = False
                    Next
                End If
            End Set
        End Property

        Public ReadOnly Property children As Object
            Get
                Return New HTMLCollection(D.Elems(N, False))
            End Get
        End Property
        Public ReadOnly Property all As Object Implements HTMLFormElement.all
            Get
                Return New HTMLCollection(D.Elems(N, True))
            End Get
        End Property

        Friend ReadOnly Property FormNode As HtmlNode
            Get
                Return N.AncestorsAndSelf("form").FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Only the stored focus changes here; no focus or blur events fire, as they would in
        ''' Internet Explorer.
        ''' </summary>
        Public Sub focus()
            D.Active = Me
            D.Browser.FocusEl = Me
        End Sub

        ''' <summary>
        ''' No onclick handlers or other script run in this stub, javascript: links do nothing and a
        ''' reset button leaves its form unchanged, while Internet Explorer runs the scripts and
        ''' resets the form.
        ''' </summary>
        Public Sub click() Implements IHTMLElement.click
            focus()
            Dim t = type
            If N.Name = "a" AndAlso N.Attributes("href") IsNot Nothing Then
                Dim h = Attr("href")
                If Not h.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) Then D.Browser.Go(D.Resolve(h), Nothing)
            ElseIf N.Name = "input" AndAlso t = "checkbox" Then
                checked = Not checked
            ElseIf N.Name = "input" AndAlso t = "radio" Then
                checked = True
            ElseIf (N.Name = "input" AndAlso (t = "submit" OrElse t = "image")) OrElse (N.Name = "button" AndAlso t = "submit") Then
                Submit(Me)
            End If
        End Sub

        ''' <summary>Submits this element's form (application/x-www-form-urlencoded, UTF-8), with btn as the submitter.</summary>
        Friend Sub Submit(btn As HTMLElementClass)
            ' The form's enctype, accept-charset and target are ignored here, and an image
            ' submitter adds name=value; Internet Explorer follows the enctype, encodes with the
            ' page's charset and sends the click coordinates as name.x and name.y.
            Dim fn = FormNode
            If fn Is Nothing Then Return
            Dim q As New List(Of String)
            For Each e In D.Elems(fn, True)
                Dim t = e.type
                Dim use = e Is btn
                Select Case e.N.Name
                    Case "input"
                        use = use OrElse If(e.IsCheck, e.checked, Not {"submit", "image", "button", "reset", "file"}.Contains(t))
                    Case "select", "textarea"
                        use = True
                End Select
                If use AndAlso e.name <> "" AndAlso e.N.Attributes("disabled") Is Nothing Then
                    q.Add(HttpUtility.UrlEncode(e.name) & "=" & HttpUtility.UrlEncode(e.value))
                End If
            Next
            Dim f = D.Wrap(fn)
            Dim act = D.Resolve(f.Attr("action"))
            Dim body = String.Join("&", q)
            If f.Attr("method").ToLowerInvariant() = "post" Then
                D.Browser.Go(act, System.Text.Encoding.UTF8.GetBytes(body))
            Else
                D.Browser.Go(act.Split("#"c)(0).Split("?"c)(0) & "?" & body, Nothing)
            End If
        End Sub
    End Class

End Namespace
