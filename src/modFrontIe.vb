' Finds the HTML document in the front Internet Explorer window and stores its window handles, URL
' and title in public module fields. It also fills web forms from recorded rows. GetFrontIeObj
' clears those fields, finds the top IEFrame window unless a handle is given, and enumerates its
' children. EnumChildWindowsProc takes the first Internet Explorer_Server child whose URL is not
' rejected, gets its document through the WM_HTML_GETOBJECT message and ObjectFromLresult, copies
' the URL and title, and then releases the document through CloseFrontIeObj. SetWebFormValue uses
' the same message on a given server window and passes each row to SetFormValueDoc, which searches
' forms and frames recursively.
Imports Microsoft.VisualBasic.ControlChars

Module modFrontIe
    ''' <summary>
    ''' Passed to SendMessageTimeout so that a hung browser window makes the call return instead of
    ''' blocking. The calls below add a 1000 ms timeout.
    ''' </summary>
    Private Const SMTO_ABORTIFHUNG As Integer = &H2
    Private Declare Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (ByVal hWnd As Int32, ByVal lpClassName() As Byte, ByVal nMaxCount As Int32) As Int32
    Private Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer
    Private Declare Function ObjectFromLresult Lib "oleacc.dll" (ByVal lResult As Int32, ByRef riid As Guid, ByVal wParam As Int32, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface), System.Runtime.InteropServices.Out()> ByRef ppvObject As Object) As Int32
    Private Declare Function SendMessageTimeout Lib "user32.dll" Alias "SendMessageTimeoutA" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Int32, ByVal lParam As Int32, ByVal fuFlags As Int32, ByVal uTimeout As Int32, ByRef lpdwResult As Int32) As Int32
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hwndParent As Int32, ByVal hwndChildAfter As Int32, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpszClass As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpszWindow As String) As Int32
    Private Declare Function EnumChildWindows Lib "user32.dll" (ByVal hwndParent As Int32, ByVal lpEnumFunc As D_EnumChildWindowsProc, ByVal lParam As Int32) As Int32
    ''' <summary>
    ''' Callback contract: a nonzero return continues the enumeration and zero stops it.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As Int32, ByVal lParam As Int32) As Int32

    ''' <summary>
    ''' Document of the server window being examined. It is set only inside EnumChildWindowsProc and
    ''' cleared by CloseFrontIeObj.
    ''' </summary>
    Public FrontIeDocObj As mshtml.IHTMLDocument2 = Nothing
    ''' <summary>
    ''' Handle of the IEFrame window, or of the given window, that was searched. FrontIeDocWnC
    ''' receives the server child whose document was read and stays 0 if none was.
    ''' </summary>
    Public FrontIeDocWnP As Int32 = 0
    Public FrontIeDocWnC As Int32 = 0
    Public FrontIeDocNum As Int32 = 0
    Public FrontIeDocUrl As String = ""
    Public FrontIeDocTtl As String = ""
    Public FrontIeDocTtx As String = ""

    Private FrontIeSetTtx As Boolean = False

    '-------------------------------------------
    '   機能：GetFrontIeObj
    '   引数：
    ' 戻り値：
    '   補足：
    '-------------------------------------------
    Public Sub GetFrontIeObj(Optional ByVal hwnd As Int32 = 0)
        Dim typStackTrace As New System.Diagnostics.StackTrace(False)
        Dim strModuleName As String = typStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim strFunctionName As String = typStackTrace.GetFrame(0).GetMethod.Name
        Try
            FrontIeDocWnP = 0
            FrontIeDocWnC = 0
            FrontIeDocUrl = ""
            FrontIeDocTtl = ""
            FrontIeDocTtx = ""

            ' Releases any document left from an earlier search before the enumeration writes
            ' FrontIeDocObj again.
            Call CloseFrontIeObj()
            FrontIeSetTtx = False

            If hwnd = 0 Then
                ' With a null parent, FindWindowEx searches top-level windows in Z order, so the
                ' first IEFrame found is the frontmost browser frame.
                hwnd = FindWindowEx(0, 0, "IEFrame", Nothing)
                FrontIeSetTtx = True
            End If

            If hwnd <> 0 Then
                FrontIeDocWnP = hwnd
                ' Runs synchronously: the callback fills FrontIeDocWnC, FrontIeDocUrl,
                ' FrontIeDocTtl and FrontIeDocTtx before this call returns. If no window was
                ' found, the fields keep the empty values set above.
                Call EnumChildWindows(hwnd, AddressOf EnumChildWindowsProc, 0)
            End If

        Catch oExcept As Exception
            Call SystemError(strModuleName & "." & strFunctionName, oExcept, False)
        End Try
    End Sub

    '-------------------------------------------
    '   機能：SetWebFormValue
    '   引数：hwnd = Internet Explorer_Serverウィンドウ
    '       ：col  = FORM行 (0)title (1)url (2)form (3)tag (4)type (5)name (6)value (7)checked
    '   補足：設定できた行の(16)に印を付ける
    '-------------------------------------------
    Public Sub SetWebFormValue(ByVal hwnd As Int32, ByVal col As Collection)
        Dim typStackTrace As New System.Diagnostics.StackTrace(False)
        Dim strModuleName As String = typStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim strFunctionName As String = typStackTrace.GetFrame(0).GetMethod.Name
        Try
            Dim lResult As Int32
            Dim objDoc As Object = Nothing
            ' A zero lResult, whether from the timeout or because no document answered, ends the
            ' call with no rows marked.
            SendMessageTimeout(New IntPtr(hwnd), RegisterWindowMessage("WM_HTML_GETOBJECT"), 0, 0, SMTO_ABORTIFHUNG, 1000, lResult)
            If lResult = 0 Then Exit Sub
            ' Turns that result into a COM document object through the given interface GUID.
            ' objDoc stays Nothing if this fails.
            Call ObjectFromLresult(lResult, New Guid("626FC520-A41E-11CF-A731-00A0C9082637"), 0, objDoc)
            If objDoc Is Nothing Then Exit Sub
            ' Each row must be a string array with an index 16, such as the 20-element rows from
            ' RecRead_Sub. The array is changed in place, so the caller's collection sees the "1"
            ' mark on rows that were applied.
            For Each wk As String() In col
                If SetFormValueDoc(objDoc, wk) Then
                    wk(16) = "1"
                End If
            Next
        Catch oExcept As Exception
            Call SystemError(strModuleName & "." & strFunctionName, oExcept, False)
        End Try
    End Sub

    ' フォーム（名前またはid、無ければドキュメント全体）内で tag・type・name（radio・checkboxはvalueも）
    ' が一致する要素に値を設定する。フレーム内も探す。
    Private Function SetFormValueDoc(ByVal objDoc As Object, ByVal wk() As String) As Boolean
        ' The default scope is the whole document. The loop narrows it to the first form whose
        ' name or id equals wk(2), and an unmatched form name leaves every element in scope.
        Dim objScope As Object = objDoc
        For i As Int32 = 0 To objDoc.forms.length - 1
            Dim objFrm As Object = objDoc.forms.item(i)
            If objFrm.name = wk(2) Or objFrm.id = wk(2) Then
                objScope = objFrm
                Exit For
            End If
        Next
        Dim objAll As Object = objScope.all
        For i As Int32 = 0 To objAll.length - 1
            Dim objEle As Object = objAll.item(i)
            ' An element that throws while its properties are read or set is skipped, and the
            ' search goes on with the next element.
            Try
                ' Tag and type are compared case-insensitively, and name or id exactly. Only the
                ' first matching element is set, because each branch returns at once.
                If objEle.tagName.ToLower = wk(3).ToLower AndAlso CStr(objEle.type).ToLower = wk(4).ToLower _
                    AndAlso (objEle.name = wk(5) Or objEle.id = wk(5)) Then
                    ' Radio and checkbox elements can share a name, so value selects the one to
                    ' set. checked becomes True only when wk(7) equals CStr(True). Example: wk(4)
                    ' "checkbox", wk(6) "yes", wk(7) "True" checks the element whose value is
                    ' "yes", and wk(7) "False" unchecks it.
                    If wk(4).ToLower = "radio" Or wk(4).ToLower = "checkbox" Then
                        If objEle.value = wk(6) Then
                            objEle.checked = (wk(7) = CStr(True))
                            Return True
                        End If
                    Else
                        objEle.value = wk(6)
                        Return True
                    End If
                End If
            Catch oExcept As Exception
            End Try
        Next
        ' Frames are searched only when nothing in this document matched. Each frame's document is
        ' tried recursively, and a frame whose document cannot be read is skipped.
        For f As Int32 = 0 To objDoc.frames.length - 1
            Try
                If SetFormValueDoc(objDoc.frames.item(f).document, wk) Then Return True
            Catch oExcept As Exception
            End Try
        Next
        Return False
    End Function

    '-------------------------------------------
    '   機能：CloseFrontIeObj
    '   引数：
    ' 戻り値：
    '   補足：
    '-------------------------------------------
    Public Sub CloseFrontIeObj()
        Dim typStackTrace As New System.Diagnostics.StackTrace(False)
        Dim strModuleName As String = typStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim strFunctionName As String = typStackTrace.GetFrame(0).GetMethod.Name
        Try
            ' Calls close on the document, then clears the field even if that call failed, so a
            ' later search never starts with a leftover object.
            If FrontIeDocObj IsNot Nothing Then FrontIeDocObj.close()
        Catch oExcept As Exception
            Call SystemError(strModuleName & "." & strFunctionName, oExcept, False)
        End Try

        FrontIeDocObj = Nothing
    End Sub

    '-------------------------------------------
    '   機能：EnumChildWindowsProc
    '   引数：
    ' 戻り値：
    '   補足：
    '-------------------------------------------
    Private Function EnumChildWindowsProc( _
      ByVal hWnd As Int32, ByVal lParam As Int32 _
      ) As Int32
        Dim lResult As Int32
        Dim typStackTrace As New System.Diagnostics.StackTrace(False)
        Dim strModuleName As String = typStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim strFunctionName As String = typStackTrace.GetFrame(0).GetMethod.Name
        Try

            ' A 256-byte buffer with a limit of 255 leaves room for the terminating null that
            ' StripNulls cuts at.
            Dim ClassNameBuf(255) As Byte
            Dim ClassName As String = ""
            GetClassName(hWnd, ClassNameBuf, 255)
            ClassName = StripNulls(ClassNameBuf)
            ' Class names are compared case-insensitively. Every other child window falls through
            ' to return 1, and enumeration continues.
            If ClassName.ToLower = "internet explorer_server" Then

                Dim msgHtmlGetObject As Int32 = RegisterWindowMessage("WM_HTML_GETOBJECT")

                SendMessageTimeout(hWnd, msgHtmlGetObject, 0, 0, SMTO_ABORTIFHUNG, 1000, lResult)

                ' A nonzero result means the window answered with a document reference.
                If lResult Then
                    Dim guidIHTMLDocument As New Guid("626FC520-A41E-11CF-A731-00A0C9082637")
                    Call ObjectFromLresult(lResult, guidIHTMLDocument, 0, FrontIeDocObj)
                    ' Two attempts: if the URL or title is still empty on the first, the code
                    ' waits 100 ms and reads again. On the second attempt the values are kept even
                    ' if empty. An exception also waits 100 ms before the retry.
                    For Cnt As Int32 = 1 To 2
                        Try
                            If FrontIeDocObj IsNot Nothing Then

                                Dim FrontIeDocUrlBuf As String = FrontIeDocObj.url
                                Dim fIEDocUrlLower As String = FrontIeDocUrlBuf.ToLower

                                ' Documents whose URL starts with none of these schemes, such as
                                ' res:, are skipped, and enumeration moves on to the next window. An
                                ' empty URL (still loading) is not skipped but tried again below.
                                If _
                                    fIEDocUrlLower <> "" And
                                    fIEDocUrlLower.IndexOf("ftp:") <> 0 And
                                    fIEDocUrlLower.IndexOf("http:") <> 0 And
                                    fIEDocUrlLower.IndexOf("https:") <> 0 And
                                    fIEDocUrlLower.IndexOf("about:") <> 0 And
                                    fIEDocUrlLower.IndexOf("file:") <> 0 And
                                    fIEDocUrlLower.IndexOf("gopher:") <> 0 And
                                    fIEDocUrlLower.IndexOf("news:") <> 0 Then

                                    EnumChildWindowsProc = 1
                                    Exit Function

                                End If

                                Dim FrontIeDocTtlBuf As String = FrontIeDocObj.title

                                If (FrontIeDocUrlBuf = "" Or FrontIeDocTtlBuf = "") And Cnt < 2 Then

                                    System.Threading.Thread.Sleep(100)

                                Else

                                    FrontIeDocWnC = hWnd
                                    ' Backslashes are turned into slashes, so file:C:\dir\a.htm is
                                    ' stored as file:C:/dir/a.htm.
                                    FrontIeDocUrl = FrontIeDocUrlBuf.Replace("\", "/")
                                    FrontIeDocTtl = FrontIeDocTtlBuf

                                    ' FrontIeDocTtx receives the same title text as FrontIeDocTtl.
                                    FrontIeDocTtx = FrontIeDocTtl

                                    Exit For

                                End If

                            End If

                        Catch oExcept As Exception
                            Call SystemError(strModuleName & "." & strFunctionName & "#1", oExcept, False)
                            System.Threading.Thread.Sleep(100)

                        Finally
                            '何もしない

                        End Try
                    Next

                    ' Only the copied strings and handle are kept. The document object is released
                    ' once reading is done.
                    Call CloseFrontIeObj()

                End If

                'プロセスは終了させる
                Call CloseFrontIeObj()

                ' Returning 0 stops the enumeration. The first server window not skipped by the
                ' scheme test therefore ends the search, even when no document was obtained from
                ' it.
                EnumChildWindowsProc = 0
                Exit Function

            End If

        Catch oExcept As Exception
            Call SystemError(strModuleName & "." & strFunctionName & "#2", oExcept, False)
        End Try

        ' Non-server windows, and errors caught above, reach this point and return 1 so the next
        ' child window is examined.
        EnumChildWindowsProc = 1

    End Function

    Private Function StripNulls(ByVal bytOrg() As Byte) As String

        ' Returns a string up to the first vbNullChar (chr(0)) in a
        ' byte array. The byte array is assumed to contain a
        ' null-terminated string.

        Dim intPos As Integer
        ' Decodes the class-name bytes as Shift-JIS, the same encoding the record files are read
        ' with.
        StripNulls = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(bytOrg)
        intPos = StripNulls.IndexOf(NullChar)
        If intPos >= 0 Then
            StripNulls = StripNulls.Substring(0, intPos)
        End If

    End Function
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub
    ''' <summary>
    ''' Writes the trace log and shows a box only when dsp is True. The calls in this module's
    ''' procedures all pass False, so their failures are only logged.
    ''' </summary>
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
        Try
            Call WriteTraceLog(funcnm, ex)
            If dsp Then
                MessageBox.Show("<System Error>" & vbCrLf & funcnm & "  " & vbCrLf & vbCrLf & ex.Message, clsMain.ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch oExcept As Exception
        End Try
    End Sub

End Module
