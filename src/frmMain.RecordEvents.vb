Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''-------------------------------------------------------
    ' 機能: マクロコマンド記録用オブジェクトイベントハンドラ関数群
    ''-------------------------------------------------------

    '' BeforeNavigate2時にイベント発生（フレームまたはフレームセットへのナビゲート前）
    Public Sub RecdIeOleEvt_BeforeNavigate2(ByVal pDisp As Object, ByRef URL As Object, ByRef Flags As Object, ByRef TargetFrameName As Object, ByRef PostData As Object, ByRef Headers As Object, ByRef Cancel As Boolean)
      ' The class and method names are taken from the current stack frame so that SystemError gets
      ' a "Class.Method" label. Each handler in this file repeats this pattern.
      Dim strCls, strFnc As String
      Dim objStack As New System.Diagnostics.StackTrace(False)
      strCls = objStack.GetFrame(0).GetMethod.ReflectedType.FullName
      strFnc = objStack.GetFrame(0).GetMethod.Name
      Try
        '新シーケンス処理のため時刻記録
        RecdBeforTic = CLng(Now.Ticks / 10000)

        '一定時間経過後のクリック時刻、キー押下時刻を強制初期化処理
        If (Now.Ticks / 10000) - NaviClk > 1000 Then
          ' A click stamp older than 1000 ms is cleared. For example, a click 1500 ms before this
          ' navigation no longer counts as its cause.
          NaviClk = 0
        End If
        If (Now.Ticks / 10000) - NaviKey > 1000 Then
          NaviKey = 0
        End If

        '現在のクリック状態、Enterキー押下状態を確認し時刻記録
        If GetAsyncKeyState(Keys.LButton) <> 0 Then
          NaviClk = CLng(Now.Ticks / 10000)
        End If
        If GetAsyncKeyState(Keys.Enter) <> 0 Then
          NaviKey = CLng(Now.Ticks / 10000)
        End If

        '操作シーケンス内で別のページ移動等経過済ならば終了処理を行う
        ''別のユーザー操作起因（クリック or Enterキー押下）に起因するページ移動であれば無視
        If NaviFlg Or RecdNaviFlg1 Or RecdNaviFlg2 Or (NaviClk = 0 And NaviKey = 0) Then
          RecdNaviFlg1 = True
          RecdNaviFlg2 = True
          Exit Sub
        Else
          RecdNaviFlg1 = True
          RecdNaviFlg2 = True
        End If

        'ナビゲート起因の戻るボタン、フォーカス移動によるfocus()、location.replace()などの画面書換えを除外する(postData=text)
        Navi_Active = False
        Try
          'フォアブラウザオブジェクト管理クラス更新
          Dim lHwnd As Integer

          ' The focused window is found across threads before the lock is taken. It is then
          ' compared with the front document window handle.
          lHwnd = GetFocusWindow()
          SyncLock LockObj
            ' A zero FrontIeDocWnC means the front browser information is not set. In that case
            ' GetFrontIeObj is called with the recorded browser's HWND before the comparison.
            If FrontIeDocWnC = 0 Then
              If Not RecdIeOleObj Is Nothing Then
                GetFrontIeObj(RecdIeOleObj.IeObj.HWND)
              End If
            End If

            'フォアグラウンドオブジェクトと記録対象オブジェクト一致時に以下の判定処理
            If lHwnd = FrontIeDocWnC Then
              'キー操作、マウス操作起因による
              If NaviKey <> 0 Then
                ' A recent Enter press takes precedence over a click and always marks the
                ' navigation as user-driven.
                Navi_Active = True
              ElseIf NaviClk <> 0 Then
                Dim strTagName, strType As String
                Dim objHTML_Doc As mshtml.IHTMLDocument2
                Dim objHTML_Ele As mshtml.IHTMLElement
                strTagName = ""
                strType = ""
                objHTML_Doc = Nothing
                objHTML_Ele = Nothing
                If Not RecdIeOleObj Is Nothing Then
                  objHTML_Doc = RecdIeOleObj.IeObj.Document
                  objHTML_Ele = objHTML_Doc.activeElement
                End If
                ' type is read late-bound through CObj because IHTMLElement does not declare it.
                ' Any failure leaves the strings empty, which counts as a non-text element.
                If Not (objHTML_Ele Is Nothing) Then
                  Try
                    If Not (objHTML_Ele.tagName Is Nothing) Then
                      strTagName = objHTML_Ele.tagName
                    End If
                    If Not (CObj(objHTML_Ele).type Is Nothing) Then
                      strType = CObj(objHTML_Ele).type
                    End If
                    ''テキストボックス(input,text,password)上のクリック意外
                  Catch ex As Exception
                  End Try
                End If
                ' A click whose active element is a text or password input is not taken as the
                ' cause. Any other focused element, such as a link or button, sets Navi_Active.
                If (strTagName.ToLower = "input") And (strType.ToLower = "text" Or strType.ToLower = "password") Then
                  '継続
                Else
                  Navi_Active = True
                End If
              End If
            End If
          End SyncLock
        Catch ex As Exception
          Call SystemError(strCls & "." & strFnc, ex, False)
        End Try

        '情報更新
        Navi_Url = URL
        Navi_Flags = Flags
        Navi_TargetFrameName = TargetFrameName
        Navi_PostData = PostData
        Navi_Headers = Headers

        ' Setting NaviFlg hands control to tmrNavi_Tick. Its Finally block resets the flag whether
        ' recording succeeds or fails.
        NaviFlg = True

        ' This handler does not return until the timer has run. Messages are pumped every 100 ms
        ' so the Tick event can fire on this same UI thread. The tick therefore reads the document
        ' as it stands while this handler is still waiting.
        Do While NaviFlg
          Call Application.DoEvents()
          System.Threading.Thread.Sleep(100)
        Loop
      Catch ex As Exception
        Call SystemError(strCls & "." & strFnc, ex, False)
      End Try
    End Sub

    '' NavigateComplete2時にイベント発生（ナビゲート完了後）
    Public Sub RecdIeOleEvt_NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object)
      Dim strCls, strFnc As String
      Dim objStack As New System.Diagnostics.StackTrace(False)
      strCls = objStack.GetFrame(0).GetMethod.ReflectedType.FullName
      strFnc = objStack.GetFrame(0).GetMethod.Name
      Try
        ' After each completed navigation, the front browser information is refreshed. Clearing
        ' RecdNaviFlg1 lets a later BeforeNavigate2 pass the sequence guard.
        SyncLock LockObj
          If Not RecdIeOleObj Is Nothing Then
            GetFrontIeObj(RecdIeOleObj.IeObj.HWND)
          End If

          ''操作シーケンス内ナビゲートフラグ１リセット
          RecdNaviFlg1 = False
        End SyncLock
      Catch ex As Exception
        Call SystemError(strCls & "." & strFnc, ex, False)
      End Try
    End Sub

    '' OnQuit閉じるイベント時：記録対象オブジェクトの破棄
    Public Sub RecdIeOleEvt_OnQuit()
      Dim strCls, strFnc As String
      Dim objStack As New System.Diagnostics.StackTrace(False)
      strCls = objStack.GetFrame(0).GetMethod.ReflectedType.FullName
      strFnc = objStack.GetFrame(0).GetMethod.Name
      Try
        SyncLock LockObj
          If Not RecdIeOleObj Is Nothing Then
            ' The browser wrapper is closed and dropped under the lock. The other handlers'
            ' Nothing checks, taken under the same lock, then see it as gone.
            Call RecdIeOleObj.Close(True)
          End If
          RecdIeOleObj = Nothing
        End SyncLock
      Catch ex As Exception
        Call SystemError(strCls & "." & strFnc, ex, False)
      End Try
    End Sub

    '' フォアグラウンドウィンドウのスレッドでフォーカスを持つウィンドウを取得
    Private Function GetFocusWindow() As Integer
      ' GetFocus reports focus only for the calling thread's input queue. Input is therefore
      ' shared briefly with the foreground window's thread. When that thread is unknown (0) or is
      ' this thread, GetFocus is called directly.
      Dim lThread As Integer = GetWindowThreadProcessId(GetForegroundWindow(), 0)
      Dim lMyThread As Integer = GetCurrentThreadId()
      If lThread = 0 Or lThread = lMyThread Then
        Return GetFocus()
      End If
      ' Attach with 1, read the focus, then detach with 0. The detach must follow so the two
      ' threads do not stay joined.
      AttachThreadInput(lMyThread, lThread, 1)
      GetFocusWindow = GetFocus()
      AttachThreadInput(lMyThread, lThread, 0)
    End Function

    '' BeforeNavigate2で待機中のユーザー操作（クリック or Enterキー押下）を記録する
    Private Sub tmrNavi_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrNavi.Tick
      Dim strCls, strFnc As String
      Dim objStack As New System.Diagnostics.StackTrace(False)
      strCls = objStack.GetFrame(0).GetMethod.ReflectedType.FullName
      strFnc = objStack.GetFrame(0).GetMethod.Name
      ' The handler acts only while BeforeNavigate2 is waiting. Otherwise it leaves at once,
      ' outside the Try, so NaviFlg is untouched.
      If Not NaviFlg Then Exit Sub
      Try
        If Navi_Active And Not RecdIeOleObj Is Nothing Then
          SyncLock LockObj
            Dim objDoc As Object = RecdIeOleObj.IeObj.Document
            Dim objEle As Object = Nothing
            ' A fresh collection receives this pass's form values. It is emptied again once the
            ' action row is written.
            RecdFormValu = New Collection
            If Not objDoc Is Nothing Then
              '全フレームのフォーム値
              Call CollectFormValue(objDoc)
              Call SaveFormValue()
              'アクティブ要素（フレーム内ならそのドキュメント）
              objEle = GetActiveElement(objDoc)
            End If
            ' With no focused element, or with focus on body or html, only an ACTX row is written.
            ' It holds the front page title and URL and the target URL. OrElse keeps tagName from
            ' being read on Nothing.
            If objEle Is Nothing OrElse objEle.tagName.ToLower = "body" OrElse objEle.tagName.ToLower = "html" Then
              RecCollect(REC_CMD_ACTX, OneLine(FrontIeDocTtl), OneLine(FrontIeDocUrl), _
                "", "", "", "", "", "", "", "", OneLine(CStr(Navi_Url)))
            Else
              Dim strChk As String = ""
              Dim strTyp As String = OneLine(GetEleProp(objEle, "type"))
              ' The checked state is stored only for radio and checkbox inputs, as CStr of a
              ' Boolean ("True" or "False").
              If strTyp.ToLower = "radio" Or strTyp.ToLower = "checkbox" Then
                strChk = CStr(objEle.checked)
              End If
              RecCollect(REC_CMD_ACTN, OneLine(objDoc.title), OneLine(objDoc.url), _
                GetFormName(objDoc, objEle), OneLine(objEle.tagName), strTyp, OneLine(GetEleName(objEle)), _
                OneLine(GetEleProp(objEle, "value")), strChk, OneLine(objEle.outerHTML), OneLine(objEle.outerText), OneLine(CStr(Navi_Url)))
            End If
            ' RecdFUrlActn records that an action row was produced for this navigation.
            RecdFUrlActn = True
            RecdFormValu = New Collection
          End SyncLock
        End If
      Catch ex As Exception
        Call SystemError(strCls & "." & strFnc, ex, False)
      Finally
        NaviFlg = False
      End Try
    End Sub

    '' ドキュメント（全フレーム）のフォーム要素の値をRecdFormValuに集める
    Private Sub CollectFormValue(ByVal objDoc As Object)
      ' Every element in document.all is scanned. Text, password, checkbox and radio inputs,
      ' textareas and selects each add an 8-string row: title, URL, form, tag, type, name, value,
      ' checked.
      Dim objAll As Object = objDoc.all
      For i As Integer = 0 To objAll.length - 1
        Dim objEle As Object = objAll.item(i)
        Dim strTag As String = objEle.tagName.ToLower
        Dim strTyp As String = GetEleProp(objEle, "type")
        If (strTag = "input" And (strTyp.ToLower = "text" Or strTyp.ToLower = "password" Or strTyp.ToLower = "checkbox" Or strTyp.ToLower = "radio")) _
            Or strTag = "textarea" Or strTag = "select" Then
          Dim strChk As String = ""
          If strTyp.ToLower = "checkbox" Or strTyp.ToLower = "radio" Then
            strChk = CStr(objEle.checked)
          End If
          RecdFormValu.Add(New String() {OneLine(objDoc.title), OneLine(objDoc.url), GetFormName(objDoc, objEle), OneLine(objEle.tagName), _
            OneLine(strTyp), OneLine(GetEleName(objEle)), OneLine(GetEleProp(objEle, "value")), strChk})
        End If
      Next
      ' Frames are handled recursively. A frame whose document cannot be read throws, and that
      ' frame is skipped so the rest are still collected.
      For f As Integer = 0 To objDoc.frames.length - 1
        Try
          Call CollectFormValue(objDoc.frames.item(f).document)
        Catch ex As Exception
        End Try
      Next
    End Sub

    '' アクティブ要素（フレームの場合はフレーム内ドキュメントのアクティブ要素、objDocはそのドキュメント）
    Private Function GetActiveElement(ByRef objDoc As Object) As Object
      ' A focused element that is not a frame or iframe is returned as is. Otherwise the frames
      ' are searched for the real target.
      Dim objEle As Object = objDoc.activeElement
      If Not objEle Is Nothing Then
        If objEle.tagName.ToLower <> "frame" And objEle.tagName.ToLower <> "iframe" Then
          Return objEle
        End If
      End If
      ' The first frame whose search returns a non-body element wins, and objDoc is switched to
      ' that frame's document. If none does, the original element is returned, which may be the
      ' frame element or Nothing.
      For f As Integer = 0 To objDoc.frames.length - 1
        Try
          Dim objFrmDoc As Object = objDoc.frames.item(f).document
          Dim objRet As Object = GetActiveElement(objFrmDoc)
          If Not objRet Is Nothing AndAlso objRet.tagName.ToLower <> "body" Then
            objDoc = objFrmDoc
            Return objRet
          End If
        Catch ex As Exception
        End Try
      Next
      Return objEle
    End Function

    '' 要素を含むフォームの名前（名前が無ければid、フォーム外ならFORM_NONE）
    Private Function GetFormName(ByVal objDoc As Object, ByVal objEle As Object) As String
      ' Elements are compared by object identity (Is) against each descendant of each form, in
      ' document order. The first form that contains the element supplies its name or id.
      For i As Integer = 0 To objDoc.forms.length - 1
        Dim objFrm As Object = objDoc.forms.item(i)
        For j As Integer = 0 To objFrm.all.length - 1
          If objFrm.all.item(j) Is objEle Then
            Return OneLine(GetEleName(objFrm))
          End If
        Next
      Next
      Return FORM_NONE
    End Function

    '' 要素の名前（名前が無ければid）
    Private Function GetEleName(ByVal objEle As Object) As String
      ' An element with neither a name nor an id gives an empty string.
      GetEleName = GetEleProp(objEle, "name")
      If GetEleName = "" Then
        GetEleName = GetEleProp(objEle, "id")
      End If
    End Function

    '' 要素のプロパティ（無い場合は""）
    Private Function GetEleProp(ByVal objEle As Object, ByVal strProp As String) As String
      Try
        ' The property is read late-bound with CallByName. A missing property or any other failure
        ' gives "" instead of an exception.
        GetEleProp = CStr(CallByName(objEle, strProp, CallType.Get))
      Catch ex As Exception
        GetEleProp = ""
      End Try
    End Function

    '' 記録ファイルは１行１レコード、タブ区切りのため改行・タブを除く
    Private Function OneLine(ByVal str As String) As String
      If str Is Nothing Then
        Return ""
      End If
      ' Records are one line each and tab-separated. For example, "a" & vbTab & "b" & vbCrLf
      ' becomes "a b".
      Return str.Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, " ")
    End Function

    ''-------------------------------------------------------
    ' 機能: マクロコマンド記録用コレクションデータ操作関数群
    ''-------------------------------------------------------

    '' 記録用コレクションの削除
    Private Sub RecDelete()
      Try
        ''ブラウザ生成カウンタ初期化
        FrontIeDocNum = 0

        ''デフォルト記録データ存在すれば削除
        If File.Exists(clsMain.AppPath & DEF_PATH) Then
          File.Delete(clsMain.AppPath & DEF_PATH)
        End If
      Catch ex As Exception
      End Try
    End Sub

    '' 記録用コレクションへのデータ追加
    Private Sub RecCollect(ByVal cmd As String, ByVal ttl As String, ByVal url As String, _
     Optional ByVal frm As String = "", Optional ByVal tag As String = "", _
     Optional ByVal typ As String = "", Optional ByVal nam As String = "", _
     Optional ByVal val As String = "", Optional ByVal chk As String = "", _
     Optional ByVal lnk As String = "", Optional ByVal txt As String = "", _
     Optional ByVal ur2 As String = "")
      Try
        Dim objLN As Object
        Dim arrStr() As String
        Dim strBufFrm As String

        'データ作成
        objLN = Now.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & _
          cmd & vbTab & ttl & vbTab & url & vbTab & frm & vbTab & _
          tag & vbTab & typ & vbTab & nam & vbTab & val & vbTab & _
          chk & vbTab & lnk & vbTab & txt & vbTab & ur2 & vbTab
        arrStr = Split(objLN, vbTab)

        If cmd = REC_CMD_ACTN Then
          strBufFrm = ""
          ' FORM_NONE is compared as an empty form name against the form column (4) of earlier
          ' rows.
          If frm <> FORM_NONE Then
            strBufFrm = frm
          End If
          'input[type=radio, checkbox]要素上でのchecked、onfocus、onchange、onclick操作を回避
          If (tag.ToLower = "input") And ((typ.ToLower = "radio") Or (typ.ToLower = "checkbox")) Then
            ' FORM行処理
            Dim i As Integer
            'radio,checkboxによるchecked操作スキップ処理準備
            For i = RecdCollectn.Count To 1 Step -1
              If RecdCollectn.Item(RecdCollectn.Count)(1) <> REC_CMD_FORM Then
                Exit For
              End If
              If ttl.ToLower = RecdCollectn.Item(RecdCollectn.Count)(2).ToLower _
                  And url.ToLower = RecdCollectn.Item(RecdCollectn.Count)(3).ToLower _
                  And strBufFrm.ToLower = RecdCollectn.Item(RecdCollectn.Count)(4).ToLower _
                  And tag.ToLower = RecdCollectn.Item(RecdCollectn.Count)(5).ToLower _
                  And typ.ToLower = RecdCollectn.Item(RecdCollectn.Count)(6).ToLower _
                  And nam.ToLower = RecdCollectn.Item(RecdCollectn.Count)(7).ToLower _
                  Then
                RecdCollectn.Remove(RecdCollectn.Count)
              End If
            Next
          ElseIf (tag.ToLower = "select") Then
            ' FORM行処理
            Dim i As Integer
            'Selectオプション項目選択操作重複スキップ処理準備
            For i = RecdCollectn.Count To 1 Step -1
              If RecdCollectn.Item(RecdCollectn.Count)(1) <> REC_CMD_FORM Then
                Exit For
              End If
              If ttl.ToLower = RecdCollectn.Item(RecdCollectn.Count)(2).ToLower _
                  And url.ToLower = RecdCollectn.Item(RecdCollectn.Count)(3).ToLower _
                  And strBufFrm.ToLower = RecdCollectn.Item(RecdCollectn.Count)(4).ToLower _
                  And tag.ToLower = RecdCollectn.Item(RecdCollectn.Count)(5).ToLower _
                  And typ.ToLower = RecdCollectn.Item(RecdCollectn.Count)(6).ToLower _
                  And nam.ToLower = RecdCollectn.Item(RecdCollectn.Count)(7).ToLower _
                  Then
                RecdCollectn.Remove(RecdCollectn.Count)
              End If
            Next
          End If
        ElseIf (cmd = REC_CMD_URL_) Or (cmd = REC_CMD_URLX) Then
          '連続URL行処理（ナビゲーション動作発生時にコレクション最下位行にURLの記録が存在する場合は現ナビゲーションは記録スキップ）
          RecdPagesCnt += 1
          If RecdCollectn.Count > 0 Then
            If _
                ((RecdCollectn.Item(RecdCollectn.Count)(1) = REC_CMD_URL_) _
                Or (RecdCollectn.Item(RecdCollectn.Count)(1) = REC_CMD_URLX)) _
                Then
              If RecdCollectn.Item(RecdCollectn.Count)(3) = url Then
                RecdCollectn.Remove(RecdCollectn.Count)
                RecdPagesCnt -= 1
              End If
            End If
          End If
        ElseIf (cmd = REC_CMD_URLW) Then
          'URLW行処理（ナビゲーション動作発生時の直前にページ数インクリメントのみ実行）
          RecdPagesCnt += 1
        End If

        'コレクション追加（戻り値不要）
        Call RecdCollectn.Add(arrStr)
      Catch ex As Exception
        Call SystemError("RecCollect", ex, False)
      End Try
    End Sub

    '' 記録用コレクションデータをファイル保存
    Private Sub RecSave(ByVal strPath As String)
      ' The writer is declared outside the Try so the Finally block can close it even when writing
      ' fails part-way.
      Dim objSW As StreamWriter = Nothing
      Try
        Dim strBuf1 As String
        Dim i As Integer
        'ファイル作成
        If File.Exists(strPath) Then
          File.Delete(strPath)
        End If
        objSW = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("SHIFT-JIS"))
        strBuf1 = ""
        For i = 1 To Me.RecdCollectn.Count
          ''行情報をシリアライズする（一部項目の簡易暗号化処理）
          Me.RecdCollectn.Item(i)(8) = clsCriptDes3.CryptDesStrs(Me.RecdCollectn.Item(i)(8), True, "20050530")
          If i = 1 Then
            Me.RecdCollectn.Item(i)(13) = clsCriptDes3.CryptDesStrs(clsEnv.Fields.VersionDate2, True, "20050530")
          Else
            Me.RecdCollectn.Item(i)(13) = ""
          End If
          ' The 14 columns are joined by tabs with no trailing tab, giving one line per row in
          ' collection order.
          strBuf1 = _
            Me.RecdCollectn.Item(i)(0) & vbTab & _
            Me.RecdCollectn.Item(i)(1) & vbTab & _
            Me.RecdCollectn.Item(i)(2) & vbTab & _
            Me.RecdCollectn.Item(i)(3) & vbTab & _
            Me.RecdCollectn.Item(i)(4) & vbTab & _
            Me.RecdCollectn.Item(i)(5) & vbTab & _
            Me.RecdCollectn.Item(i)(6) & vbTab & _
            Me.RecdCollectn.Item(i)(7) & vbTab & _
            Me.RecdCollectn.Item(i)(8) & vbTab & _
            Me.RecdCollectn.Item(i)(9) & vbTab & _
            Me.RecdCollectn.Item(i)(10) & vbTab & _
            Me.RecdCollectn.Item(i)(11) & vbTab & _
            Me.RecdCollectn.Item(i)(12) & vbTab & _
            Me.RecdCollectn.Item(i)(13)
          objSW.WriteLine(strBuf1)
        Next
      Catch ex As Exception
        Call SystemError("RecSave", ex)
      Finally
        If objSW IsNot Nothing Then
          objSW.Close()
        End If
      End Try
    End Sub

  End Class
