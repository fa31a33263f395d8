' Records a user's browsing in Internet Explorer and helps match page elements and links for that
' recording. The tmrRecd timer polls the browser being recorded. While that browser is busy, it
' shows a wait window. After a navigation delay it calls CheckRecdUrl, which compares the front IE
' window's title and URL with the last recorded ones and writes a URL record through RecCollect.
' SearchFormElement finds a DOM element by recorded tag, type, name or id and value. GetOneUrl
' pulls one attribute value out of raw tag text, StripNulls decodes a NUL-terminated Shift-JIS
' buffer, and SaveFormValue turns queued form values into records. Polling stops once RecdStartFlg
' is false.
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports mshtml
Imports SHDocVw
Imports Shell32

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '------------------------------------------------------------------
    '名前       　　：SearchFormElement
    '機能       　　：Form情報を検索する関数（ Recursive Instance ）
    '引数       　　：Byval strVal() As String
    '　　　　　　　　：Byval objTags As Object =Tag情報オブジェクト
    '戻値       　　：見つかった場合にはマッチした要素オブジェクトを返す。
    '補足       　　：(1)Nothingを返した場合には1つ上の関数側が保存する。
    '------------------------------------------------------------------
    Private Function SearchFormElement(ByVal strVal() As String, _
                                       ByVal objTags As Object) As Object
        Dim flag As Boolean
        Dim objFElem As Object
        Dim objIHtmE As IHTMLElement
        Dim strETag As String
        Dim strName As String
        Dim strElId As String
        Dim strType As String
        Dim objRslt As Object
        Try
            ' flag records whether the children collection was obtained; only then does the loop
            ' recurse into each child.
            flag = False
            objFElem = Nothing

            '親要素全てを取得
            Try
                ' The object's all collection is tried first, then replaced by children when that
                ' property exists. An object exposing only all is scanned flat, without recursion.
                objFElem = objTags.all
            Catch ex As Exception
            End Try

            '１つ下の階層を取得
            Try
                objFElem = objTags.children
                flag = True
            Catch ex As Exception
            End Try

            If Not objFElem Is Nothing Then
                For i As Integer = 0 To objFElem.length - 1
                    objIHtmE = objFElem.item(i)

                    strETag = objIHtmE.tagName

                    ' strVal is read by position: 5 is the tag name, 6 the type, 7 the name or id,
                    ' 8 the value and 9 a switch that forces a value match. Tag and type compare
                    ' case-insensitively; name, id and value compare exactly.
                    If strETag.ToLower = strVal(5).ToLower Then

                        '各item値を取得
                        strName = CObj(objIHtmE).name
                        strElId = objIHtmE.id
                        strType = ""

                        'form object 以外ではtype属性がないためエラーになる
                        Try
                            ' Elements without a type property leave strType as "". Such an
                            ' element can then match only a recorded type of "".
                            strType = CObj(objIHtmE).type
                        Catch ex As Exception
                        End Try

                        If strType.ToLower = strVal(6).ToLower And _
                           (strName = strVal(7) Or strElId = strVal(7)) Then
                            ' A value match against strVal(8) is required when strVal(9) is
                            ' non-empty or the type is submit or button. Otherwise the first
                            ' element matching tag, type and name or id is returned.
                            If strVal(9) <> "" Or strVal(6).ToLower = "submit" Or strVal(6).ToLower = "button" Then
                                If CObj(objIHtmE).value = strVal(8) Then
                                    Return objIHtmE
                                End If
                            Else
                                Return objIHtmE
                            End If
                        End If

                    End If

                    If flag = True Then
                        ' The search is depth-first. A match in a child's subtree is returned
                        ' before later siblings are examined, so the first match in document order
                        ' wins.
                        objRslt = Me.SearchFormElement(strVal, objIHtmE)
                        If Not objRslt Is Nothing Then
                            Return objRslt
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' Nothing is returned both when nothing matches and when any late-bound access throws.
        Return Nothing
    End Function


    '------------------------------------------------------------------
    '名前       　　：GetOneUrl
    '機能       　　：ＨＴＭＬ上の１タグ内から１つのUrlを取り出す関数。
    '引数       　　：Byval html As String  = 解析するソースイメージ
    '　　　　　　　　：Byval tag1 As String = "a"タグを処理対象とする場合には"A"で呼び出す
    '　　　　　　　　　　　　　　　　　　　　"frame"タグを処理対象とする場合には"frame"で呼び出す
    '　　　　　　　　：Byval tag2 As String = "a"タグを処理対象とする場合にはhref固定で使う
    '　　　　　　　　　　　　　　　　　　　　"frame"タグを処理対象とする場合にはsrc固定で使う
    '戻値       　　：検索したUrl一覧
    '補足       　　：(1)引数=tag1がFrameの場合には"<"+"FRAME"の直後のStringを収集する
    '　　　　　　　　：(2)引数=tag2がFrameの場合には"src ="の直後のStringを収集する
    '------------------------------------------------------------------
    Private Function GetOneUrl(ByVal html As String, _
                               ByVal tag1 As String, _
                               ByVal tag2 As String) As String
        Dim posDelimM As Integer
        Dim posDelimN As Integer
        Dim posDelimS As Integer
        Dim posDelimT As Integer
        Dim posTmp1 As Integer
        Dim wkStrF As String
        Dim wkStrB As String
        Dim wkStrM As String
        Dim wkDelim As String

        GetOneUrl = ""
        Try
            ' Only the first "<tag1" occurrence, found case-insensitively, is examined, so one
            ' call yields at most one URL.
            posDelimM = html.ToLower.IndexOf("<" + tag1.ToLower)
            If posDelimM >= 0 Then
                posTmp1 = posDelimM
                Do
                    ' tag2 is searched for in the lowercased source exactly as passed, so only a
                    ' lowercase tag2 can match.
                    posDelimS = html.ToLower.IndexOf(tag2, posTmp1)

                    If posDelimS < 0 Then
                        Exit Do
                    End If

                    ' A hit is accepted only if whitespace precedes it and "=" follows after
                    ' optional spaces. For example, "href = x" passes, while "data-href=x" or
                    ' "hrefs=x" moves the search one character on.
                    wkStrF = html.Substring(posDelimS - 1, 1).TrimStart
                    wkStrB = html.Substring(posDelimS + tag2.Length).TrimStart

                    If wkStrF = "" And _
                       (wkStrB.Length > 0 AndAlso wkStrB.Substring(0, 1) = "=") Then Exit Do
                    posTmp1 = posDelimS + 1
                Loop

                ' posDelimN is the end of the opening tag. If no ">" exists, it is set just past
                ' the hit so the range test below still passes.
                posDelimN = html.ToLower.IndexOf(">", posDelimM)
                If posDelimN < 0 Then
                    posDelimN = posDelimS + 1
                End If
                ' The attribute must lie between "<tag1" and that tag's ">". An attribute
                ' belonging to a later tag is therefore ignored.
                If posDelimS >= 0 And posDelimS > posDelimM And posDelimS < posDelimN Then
                    posDelimM = posDelimS

                    If posDelimM >= 0 Then
                        posDelimM = posDelimM + tag2.Length
                        GetOneUrl = html.Substring(posDelimM)
                        GetOneUrl = GetOneUrl.TrimStart(" "c)
                        ' Text not starting with "=" becomes "". The Substring calls below then
                        ' throw and are caught, so the function returns "".
                        If GetOneUrl.Substring(0, 1) <> "=" Then
                            GetOneUrl = ""
                        End If
                        ' Leading "=", spaces and backslashes are removed, so an escaped value
                        ' such as =\"a.htm\" is handled like a quoted one.
                        GetOneUrl = GetOneUrl.TrimStart("="c, " "c, "\"c)

                        ' The first character is kept before the quotes are trimmed. It decides
                        ' whether a double quote, a single quote or a space ends the value.
                        wkDelim = GetOneUrl.Substring(0, 1)

                        ' Two adjacent quote characters mean an empty quoted value, which yields
                        ' "".
                        wkStrM = GetOneUrl.Substring(0, 2)
                        If wkStrM = "''" Or _
                           wkStrM = """""" Or _
                           wkStrM = "'""" Or _
                           wkStrM = """'" Then
                            GetOneUrl = ""
                        Else
                            GetOneUrl = GetOneUrl.TrimStart("'"c, """"c)
                        End If

                        ' The value ends at whichever comes first, ">" or the closing delimiter.
                        ' For href="a.htm">, the text after trimming is a.htm">, the quote is at 5
                        ' and ">" at 6, so the result is "a.htm".
                        posDelimT = GetOneUrl.IndexOf(">")

                        If wkDelim = """" Then
                            posTmp1 = GetOneUrl.IndexOf("""")

                            If posDelimT < 0 Or _
                               (posTmp1 >= 0 And posDelimT > posTmp1) Then
                                posDelimT = posTmp1
                            End If

                        ElseIf wkDelim = "'" Then
                            posTmp1 = GetOneUrl.IndexOf("'")

                            If posDelimT < 0 Or _
                               (posTmp1 >= 0 And posDelimT > posTmp1) Then
                                posDelimT = posTmp1
                            End If
                        Else
                            posTmp1 = GetOneUrl.IndexOf(" ")

                            If posDelimT < 0 Or _
                               (posTmp1 >= 0 And posDelimT > posTmp1) Then
                                posDelimT = posTmp1
                            End If
                        End If

                        If posDelimT >= 0 Then
                            GetOneUrl = GetOneUrl.Substring(0, posDelimT).Trim
                        Else
                            ' If neither ">" nor the delimiter follows the value, the value is
                            ' treated as unterminated and "" is returned.
                            GetOneUrl = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Function


    '------------------------------------------------------------------
    '名前       　　：tmrRecd_Tick
    '機能       　　：
    '引数       　　：Byval sender   As System.Object
    '　　　　　　　　：Byval e        As System.EventArgs
    '戻値       　　：
    '補足       　　：
    '------------------------------------------------------------------
    Private Sub tmrRecd_Tick( _
      ByVal sender As System.Object, _
      ByVal e As System.EventArgs _
    ) Handles tmrRecd.Tick

        Dim dbgCrsMsg As String
        Dim objStackTrace As New StackTrace(False)
        ' The "Type.Method" label is built for SystemError reports.
        dbgCrsMsg = objStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        dbgCrsMsg = dbgCrsMsg + "." + objStackTrace.GetFrame(0).GetMethod.Name
        Try '道連れ対策

            Try '全体例外(Inner)
                ' The timer is stopped for the whole tick, so DoEvents and slow COM calls cannot
                ' start a nested tick. The Finally block restarts it only while RecdStartFlg is
                ' still true.
                Me.tmrRecd.Enabled = False
                If Me.RecdStartFlg = False Then Exit Sub

                ' is_busy is Static, so it keeps its value between ticks. It marks that the
                ' previous tick saw the browser busy.
                Static is_busy As Boolean = False

                If Not Me.RecdIeOleObj Is Nothing Then
                    If Me.RecdIeOleObj.IeObj.Busy = True Then

                        ' ##### やることが無いので、ウエイト・フォームをだす
                        is_busy = True

                        ' The wait window is shown only when GetAsyncKeyState reports 0 for the
                        ' right mouse button and the window is not already visible. This avoids
                        ' re-parenting it on every busy tick.
                        If GetAsyncKeyState(Keys.RButton) = 0 AndAlso Not Me.objWait.Visible Then

                            ' GWL_HWNDPARENT makes the IE window its owner, so the wait window
                            ' stays above that browser.
                            Call SetWindowLong(Me.objWait.Handle, GWL_HWNDPARENT, Me.RecdIeOleObj.IeObj.HWND)
                            Me.objWait.Visible = True
                            Call SetForegroundWindow(Me.objWait.Handle)

                            ' DoEvents lets the newly shown wait window paint before the tick
                            ' returns.
                            Call Application.DoEvents()


                        End If
                        Exit Sub

                    ElseIf is_busy Then

                        ' The first tick after the browser stops being busy only clears the flag.
                        ' URL checking waits one more interval for the page to settle.
                        is_busy = False
                        Exit Sub
                    End If
                End If

                If Me.RecdNaviFlg1 Then '遅延検知
                    ' Now.Ticks / 10000 gives milliseconds. Once the difference from RecdBeforTic
                    ' reaches TimeoutTimerR, RecdNaviFlg1 is cleared, and the next tick proceeds
                    ' to URL checking.
                    If Now.Ticks / 10000 - Me.RecdBeforTic >= clsEnv.Fields.TimeoutTimerR Then 'タイマー値(秒)
                        Me.RecdNaviFlg1 = False
                        Exit Sub
                    End If
                    Exit Sub
                Else
                    ' RecdNaviFlg2 is cleared only when no forced URL record (RecdFUrlActn) is
                    ' pending. While it stays set, CheckRecdUrl skips the title and wait-window
                    ' updates.
                    If Me.RecdNaviFlg2 Then
                        If Me.RecdFUrlActn = False And Me.RecdNaviFlg1 = False Then
                            Me.RecdNaviFlg2 = False
                        End If
                    End If

                    Call Me.CheckRecdUrl() 'アドレス・バーの検知
                    Exit Sub
                End If

            Catch ex As Exception
                ' Errors are reported without a modal stop. The Finally block still restarts the
                ' timer.
                Call Me.SystemError(dbgCrsMsg, ex, False)
            End Try
        Finally
            'タイマーを再開
            '==================================================
            If Me.RecdStartFlg = True Then
                Me.tmrRecd.Enabled = True
            End If
        End Try 'タイマー再開
    End Sub

    '------------------------------------------------------------------
    '名前       　　：CheckRecdUrl
    '機能       　　：
    '引数       　　：
    '戻値       　　：
    '補足       　　：
    '------------------------------------------------------------------
    Private Sub CheckRecdUrl( _
      Optional ByVal UrlType As String = "" _
    )

        Dim dbgCrsMsg As String
        Dim objStackTrace As New StackTrace(False)
        dbgCrsMsg = objStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        dbgCrsMsg = dbgCrsMsg + "." + objStackTrace.GetFrame(0).GetMethod.Name
        Try
            ' LockObj serializes CheckRecdUrl with any other code that holds the same lock around
            ' the recording fields.
            SyncLock Me.LockObj
                If Me.RecdStartFlg = False Then Exit Sub

                ' Front-window data is refreshed when MultiIe is set or no page has been recorded
                ' yet. Otherwise the FrontIeDoc values from the last refresh are reused.
                If clsEnv.Fields.MultiIe = True Or Me.RecdPagesCnt = 0 Then
                    GetFrontIeObj(0)
                End If
                ' A record is written only when the front URL is non-empty and either the title or
                ' URL differs from the last recorded one, or a forced URL record is pending.
                ' Unchanged pages therefore produce no duplicates.
                If Not FrontIeDocUrl = "" And _
                (RecdStrTtlBk <> FrontIeDocTtx Or _
                (RecdStrUrlBk <> FrontIeDocUrl Or Me.RecdFUrlActn = True)) Then
                    ' Shell windows are scanned from last to first for the window whose HWND and
                    ' URL both equal the front document's. The first such window handles the
                    ' record.
                    For i As Short = Me.RecdShellObj.Windows().Count - 1 To 0 Step -1

                        Try
                            If FrontIeDocWnP = Me.RecdShellObj.Windows(i).HWND And _
                                FrontIeDocUrl = Me.RecdShellObj.Windows(i).LocationURL Then

                                ' Three record kinds are used. REC_CMD_URL_ is written when
                                ' requested by UrlType or by the pending flag, and REC_CMD_URLX
                                ' when the window index equals the last recorded one. Otherwise
                                ' REC_CMD_URLW is written after the previous clsIeOle is closed
                                ' and the newly found window is wrapped.
                                If UrlType = REC_CMD_URL_ Or Me.RecdFUrlActn = True Then
                                    Me.RecdFUrlActn = False
                                    RecCollect(REC_CMD_URL_, _
                                                   FrontIeDocTtl, _
                                                   FrontIeDocUrl, _
                                                   "", "", "", "", "", "", "", "", "" _
                                                   )
                                ElseIf RecdShlIdxBk = i Then
                                    RecCollect(REC_CMD_URLX, _
                                                   FrontIeDocTtl, _
                                                   FrontIeDocUrl, _
                                                   "", "", "", "", "", "", "", "", "" _
                                                   )
                                Else
                                    If Not Me.RecdIeOleObj Is Nothing Then
                                        Me.RecdIeOleObj.Close(True)
                                    End If
                                    Me.RecdIeOleObj = New clsIeOle(RecdShellObj.Windows(i), True)
                                    Me.RecdLastHWnd = FrontIeDocWnC
                                    RecCollect(REC_CMD_URLW, _
                                                   FrontIeDocTtl, _
                                                   FrontIeDocUrl, _
                                                   "", "", "", "", "", "", "", "", "" _
                                                   )
                                End If

                                ' The index, title and URL are saved so the next call can detect a
                                ' change and tell a same-window navigation from a window switch.
                                RecdShlIdxBk = i
                                RecdStrTtlBk = FrontIeDocTtx
                                RecdStrUrlBk = FrontIeDocUrl
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If

                If Me.RecdNaviFlg2 = False Then
                    ' This 250 ms sleep runs while LockObj is held. The tray text and title
                    ' progress then show the current page count.
                    System.Threading.Thread.Sleep(250)

                    Me.nicMain.Text = clsMain.ProgTitle + " (Recording...) " + CType(Me.RecdPagesCnt, String)
                    Call Me.TitleProgress(True, False, Me.RecdPagesCnt, Me.RecdPagesCnt)

                    If objWait.Visible Then
                        If Me.RecdIeOleObj.IeObj.HWND <> 0 Then
                            Call SetForegroundWindow(Me.RecdIeOleObj.IeObj.HWND)
                        End If
                        ' After a page is recorded, the wait window is hidden and focus is
                        ' returned to the recorded browser.
                        Me.objWait.Visible = False
                        Call Application.DoEvents()
                    End If
                End If

            End SyncLock

        Catch ex As Exception
            Call Me.SystemError(dbgCrsMsg, ex, False)
        End Try

    End Sub

    '------------------------------------
    ' NULL文字を削ぎ落とす
    '------------------------------------
    Private Function StripNulls(ByVal bytOrg() As Byte) As String
        StripNulls = ""
        Try
            ' The bytes are decoded as Shift-JIS, and the text is cut at the first NUL. This suits
            ' fixed-size buffers padded with zeros.
            StripNulls = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(bytOrg)
            Dim nullpos As Integer
            nullpos = StripNulls.IndexOf(ControlChars.NullChar)
            If nullpos >= 0 Then
                StripNulls = StripNulls.Substring(0, nullpos)
            End If
        Catch ex As Exception
            ' On a decoding error, the error is reported and the function returns "".
            Dim dbgCrsMsg As String
            Dim objStackTrace As New StackTrace(False)
            dbgCrsMsg = objStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
            dbgCrsMsg = dbgCrsMsg + "." + objStackTrace.GetFrame(0).GetMethod.Name
            Call Me.SystemError(dbgCrsMsg, ex, False)
        End Try
    End Function

    '------------------------------------------------------------------
    '名前       　　：SaveFormValue
    '機能       　　：FORMデータを動的配列に蓄積する
    '引数       　　：
    '戻値       　　：
    '補足       　　：
    '------------------------------------------------------------------
    Private Sub SaveFormValue()
        ' RecdFormValu is read as 1-based. Every entry must hold at least items 0 to 7; a shorter
        ' entry throws here. Items 0 to 7 become the eight form fields of each REC_CMD_FORM
        ' record, and the last three fields stay empty.
        For i As Integer = 1 To Me.RecdFormValu.Count
            RecCollect(REC_CMD_FORM, _
                           Me.RecdFormValu(i)(0), _
                           Me.RecdFormValu(i)(1), _
                           Me.RecdFormValu(i)(2), _
                           Me.RecdFormValu(i)(3), _
                           Me.RecdFormValu(i)(4), _
                           Me.RecdFormValu(i)(5), _
                           Me.RecdFormValu(i)(6), _
                           Me.RecdFormValu(i)(7), _
                           "", "", "" _
                           )

        Next
    End Sub


End Class
