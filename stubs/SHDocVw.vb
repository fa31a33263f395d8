' Stand-in for Internet Explorer's automation object (SHDocVw.WebBrowser, ProgId
' InternetExplorer.Application): loads file: and http://127.0.0.1 pages and raises the events that
' WebRecPlay handles.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports mshtml

Namespace SHDocVw

    <ProgId("InternetExplorer.Application"), ComVisible(True)>
    Public Class WebBrowser
        Public Event BeforeNavigate2(ByVal pDisp As Object, ByRef URL As Object, ByRef Flags As Object, ByRef TargetFrameName As Object, ByRef PostData As Object, ByRef Headers As Object, ByRef Cancel As Boolean)
        Public Event NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object)
        Public Event OnQuit()

        ''' <summary>The open (not quit) browsers, oldest first.</summary>
        Friend Shared ReadOnly Open As New List(Of WebBrowser)
        Private Shared Cb As Ws.Callback
        Private Shared ReadOnly Jar As New CookieContainer
        Private Shared ReadOnly SJis As Encoding = Encoding.GetEncoding(932)
        Private ReadOnly Frm As BrowserForm
        Private ReadOnly Pend As New Queue(Of Object())
        Private ReadOnly mHwnd As Integer
        Private mBusy, mVisible, mRunning, mQuit As Boolean
        Private mUrl As String = ""
        Private mDoc As HTMLDocumentClass
        Private KeyHeld As Integer
        ''' <summary>The element last focused or clicked in any of this browser's documents.</summary>
        Friend FocusEl As HTMLElementClass

        Public Sub New()
            If Cb Is Nothing Then
                Cb = AddressOf OnNative
                Ws.ws_set_callback(Cb)
            End If
            mHwnd = Ws.ws_create_frame()
            Frm = New BrowserForm(Me)
            Dim h = Frm.Handle
            Open.Add(Me)
        End Sub

        Public ReadOnly Property HWND As Integer
            Get
                Return mHwnd
            End Get
        End Property
        Public ReadOnly Property Busy As Boolean
            Get
                Return mBusy
            End Get
        End Property
        Public Property Visible As Boolean
            Get
                Return mVisible
            End Get
            Set(v As Boolean)
                mVisible = v
                If Not mQuit Then Frm.Visible = v
            End Set
        End Property
        Public ReadOnly Property LocationURL As String
            Get
                Return mUrl
            End Get
        End Property
        Public ReadOnly Property Document As Object
            Get
                Return mDoc
            End Get
        End Property

        ''' <summary>
        ''' Flags, TargetFrameName and Headers are ignored in this stub, and PostData is used only
        ''' when it is a Byte array, so a navigation always targets the whole window and sends no
        ''' extra headers; Internet Explorer honours all four arguments.
        ''' </summary>
        Public Sub Navigate(ByVal URL As Object, Optional ByRef Flags As Object = Nothing, Optional ByRef TargetFrameName As Object = Nothing, Optional ByRef PostData As Object = Nothing, Optional ByRef Headers As Object = Nothing)
            Go(CStr(URL), TryCast(PostData, Byte()))
        End Sub

        Public Sub Quit()
            If mQuit Then Return
            mQuit = True
            RaiseEvent OnQuit()
            Open.Remove(Me)
            Ws.ws_destroy_frame(mHwnd)
            Frm.Dispose()
        End Sub

        ''' <summary>User act: a url typed in the address box, then Go or Enter.</summary>
        Public Sub UserNavigate(url As String)
            Act(0)
            Go(url, Nothing)
        End Sub
        ''' <summary>User act: a mouse click on el (an mshtml element).</summary>
        Public Sub UserClick(el As Object)
            Act(1)
            el.click()
            Release()
        End Sub
        ''' <summary>User act: a click into the field el and typing: focuses it and sets its value.</summary>
        Public Sub UserType(el As Object, text As String)
            Act(0)
            el.focus()
            el.value = text
        End Sub
        ''' <summary>User act: the Enter key in el.</summary>
        Public Sub UserEnter(el As Object)
            Act(13)
            Enter(el)
            Release()
        End Sub

        Private Sub Act(vk As Integer)
            Ws.ws_set_foreground(mHwnd)
            Ws.ws_set_focus(mHwnd + 1)
            If vk <> 0 Then Ws.ws_set_key(vk, 1)
            KeyHeld = vk
        End Sub
        Private Sub Release()
            If KeyHeld <> 0 Then Ws.ws_set_key(KeyHeld, 0)
            KeyHeld = 0
        End Sub
        Private Sub Enter(el As HTMLElementClass)
            If el Is Nothing OrElse mQuit Then Return
            el.focus()
            Dim t = el.type
            If el.N.Name = "input" AndAlso (t = "text" OrElse t = "password") Then
                el.Submit(Nothing)
            ElseIf el.N.Name = "a" OrElse t = "submit" OrElse t = "image" Then
                el.click()
            End If
        End Sub

        ''' <summary>Queues a navigation: like IE's, it returns at once with Busy True. A held user key goes with it.</summary>
        Friend Sub Go(url As String, post As Byte())
            If mQuit Then Return
            mBusy = True
            Pend.Enqueue(New Object() {url, post, KeyHeld})
            KeyHeld = 0
            Frm.BeginInvoke(New MethodInvoker(AddressOf Pump))
        End Sub

        Private Sub Pump()
            If mRunning Then Return
            mRunning = True
            Try
                While Pend.Count > 0 AndAlso Not mQuit
                    Dim p = Pend.Dequeue()
                    Try
                        Nav(CStr(p(0)), CType(p(1), Byte()), CInt(p(2)))
                    Catch
                    End Try
                End While
            Finally
                mRunning = False
                mBusy = Pend.Count > 0
            End Try
        End Sub

        Private Sub Nav(url As String, post As Byte(), key As Integer)
            Dim u As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, u) OrElse Uri.TryCreate("http://" & url, UriKind.Absolute, u) Then url = u.AbsoluteUri
            ' BeforeNavigate2 is raised here with Flags 0 and an empty TargetFrameName and
            ' Headers, and only for top-level navigations; Internet Explorer also raises it and
            ' NavigateComplete2 for each frame, with that frame as pDisp.
            Dim a As Object = url, fl As Object = 0, tf As Object = "", pd As Object = post, hd As Object = "", cancel As Boolean
            Try
                RaiseEvent BeforeNavigate2(Me, a, fl, tf, pd, hd, cancel)
            Finally
                If key <> 0 Then Ws.ws_set_key(key, 0)
            End Try
            If cancel OrElse mQuit Then Return
            ' Only file:, http(s) and about:blank pages load in this stub, and no page script
            ' runs. A failed load gives a page titled Error and raises no NavigateError event,
            ' where Internet Explorer raises that event and shows its own error page.
            mDoc = Load(url, post, 0)
            mUrl = mDoc.url
            FocusEl = Nothing
            Ws.ws_set_text(mHwnd, SJis.GetBytes(mDoc.title & vbNullChar))
            Frm.Text = mDoc.title
            Ws.ws_set_document(mHwnd + 1, Marshal.GetIUnknownForObject(mDoc))
            Frm.Rebuild(mDoc)
            RaiseEvent NavigateComplete2(Me, CObj(mUrl))
        End Sub

        ''' <summary>Loads a page (file:, http: GET or POST, about:blank) with its frames; errors give an "Error" page.</summary>
        Private Function Load(url As String, post As Byte(), depth As Integer) As HTMLDocumentClass
            Dim html As String
            Try
                Dim u As New Uri(url), b As Byte() = {}, ct = ""
                If u.IsFile Then
                    b = File.ReadAllBytes(u.LocalPath)
                ElseIf url <> "about:blank" Then
                    Dim rq = CType(WebRequest.Create(u), HttpWebRequest)
                    rq.CookieContainer = Jar
                    If post IsNot Nothing Then
                        rq.Method = "POST"
                        rq.ContentType = "application/x-www-form-urlencoded"
                        Using s = rq.GetRequestStream()
                            s.Write(post, 0, post.Length)
                        End Using
                    End If
                    Using r = rq.GetResponse(), m As New MemoryStream
                        r.GetResponseStream().CopyTo(m)
                        b = m.ToArray()
                        ct = r.ContentType
                        url = r.ResponseUri.AbsoluteUri
                    End Using
                End If
                Dim cs = Regex.Match(ct & " " & Encoding.ASCII.GetString(b, 0, Math.Min(b.Length, 4096)), "charset\s*=\s*[""']?([\w-]+)", RegexOptions.IgnoreCase)
                Dim enc = Encoding.UTF8
                If cs.Success Then enc = Encoding.GetEncoding(cs.Groups(1).Value)
                html = enc.GetString(b).TrimStart(ChrW(&HFEFF))
            Catch ex As Exception
                html = "<html><head><title>Error</title></head><body>" & WebUtility.HtmlEncode(ex.Message) & "</body></html>"
            End Try
            Dim d As New HTMLDocumentClass(Me, url, html)
            If depth < 4 Then
                For Each n In d.Doc.DocumentNode.Descendants().Where(Function(x) (x.Name = "frame" OrElse x.Name = "iframe") AndAlso x.GetAttributeValue("src", "") <> "").ToList()
                    d.FrameList.Add(New HTMLWindowClass(n, Load(d.Resolve(HtmlEntity.DeEntitize(n.GetAttributeValue("src", ""))), Nothing, depth + 1)))
                Next
            End If
            Return d
        End Function

        ''' <summary>Native callback: a WM_SETTEXT stored for a frame, or a WM_KEYDOWN posted to a document window.</summary>
        Private Shared Sub OnNative(hwnd As Integer, msg As Integer, wparam As Integer)
            For Each b In Open.ToArray()
                If msg = &HC AndAlso hwnd = b.mHwnd Then
                    b.Frm.BeginInvoke(New MethodInvoker(AddressOf b.Caption))
                ElseIf msg = &H100 AndAlso wparam = 13 AndAlso hwnd = b.mHwnd + 1 Then
                    b.Frm.BeginInvoke(New MethodInvoker(Sub() b.Enter(b.FocusEl)))
                End If
            Next
        End Sub

        Private Sub Caption()
            If mQuit Then Return
            Dim buf(1023) As Byte
            Frm.Text = SJis.GetString(buf, 0, Ws.ws_get_text(mHwnd, buf, buf.Length))
        End Sub
    End Class

    ''' <summary>The native Win32 stand-in library's calls for the managed side.</summary>
    Friend Module Ws
        Private Const Lib_ = "libwin32stub.so"
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Friend Delegate Sub Callback(hwnd As Integer, msg As Integer, wparam As Integer)
        <DllImport(Lib_)> Friend Function ws_create_frame() As Integer : End Function
        <DllImport(Lib_)> Friend Sub ws_destroy_frame(frame As Integer) : End Sub
        <DllImport(Lib_)> Friend Sub ws_set_document(server As Integer, punk As IntPtr) : End Sub
        <DllImport(Lib_)> Friend Sub ws_set_text(frame As Integer, bytes As Byte()) : End Sub
        <DllImport(Lib_)> Friend Function ws_get_text(frame As Integer, <Out> buf As Byte(), size As Integer) As Integer : End Function
        <DllImport(Lib_)> Friend Sub ws_set_foreground(frame As Integer) : End Sub
        <DllImport(Lib_)> Friend Sub ws_set_focus(hwnd As Integer) : End Sub
        <DllImport(Lib_)> Friend Sub ws_set_key(vk As Integer, down As Integer) : End Sub
        <DllImport(Lib_)> Friend Sub ws_set_callback(cb As Callback) : End Sub
    End Module

End Namespace
