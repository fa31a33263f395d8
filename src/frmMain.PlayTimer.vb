' Replays a recorded list of browser steps against an Internet Explorer window, carrying out at
' most one step, or one run of form steps, on each tick of tmrPlay. Each tick turns the timer off,
' takes LockObj and checks that playback is running and that records remain. It then either
' returns early to wait (IE busy, a download pending, paused, or the wait time not yet passed) or
' runs the record at PlayRecdsIdx: a navigation for URL records, a fill of consecutive form
' records, or a click or focus for action records. Ticks share state through PlayRecdsIdx,
' PlayBeforTic (millisecond time of the last navigation or action), PlayDownload, PlayActinFlg,
' PlayPauseFlg, PlayIeOleObj and the front-window data that GetFrontIeObj sets. When the index
' passes the last record, the tick either starts the next loop or ends playback through StopPlay.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.VisualBasic.ControlChars
Imports VB = Microsoft.VisualBasic
Imports System.Diagnostics

Imports Shell32
Imports mshtml
Imports SHDocVw


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each record in PlayRecdsCol is indexed from 1, and field 1 holds its command code, which
    ''' picks the branch below. Most waits are done by returning and letting a later tick try the
    ''' same record again, so PlayRecdsIdx moves forward only when a step has been carried out,
    ''' skipped or given up after a timeout.
    ''' </summary>
    Private Sub tmrPlay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPlay.Tick

        ' The class and method names are read here only so that the Catch block can name this
        ' handler in its error report.
        Dim trace As New StackTrace(False)
        Dim className As String = trace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim methodName As String = trace.GetFrame(0).GetMethod.Name

        Dim nowTime As Date

        Dim beIeBuzy As Boolean
        Dim beAllTimeout As Boolean
        Dim beIeFound As Boolean

        Dim PlayUrlWaitTime As Integer
        Dim PlayTimeout As Integer

        Try

            ' The timer is switched off before any work because the Sleep and DoEvents calls below
            ' could otherwise let another tick run inside this one. The Finally block switches it
            ' back on.
            tmrPlay.Enabled = False

            ' Every Return inside this block still passes through the Finally block, so the lock
            ' is released and the timer is re-armed whenever PlayStartFlg is still set.
            SyncLock LockObj

                ' PlayStartFlg is false here, so the Finally block leaves the timer off and ticks
                ' stop.
                If Not (PlayStartFlg) Then
                    ' 再生が開始できるでない場合

                    Return
                End If

                ' With no record collection there is nothing to replay, so playback is stopped.
                If PlayRecdsCol Is Nothing Then
                    StopPlay()
                    Return
                End If

                ' An empty collection is treated the same way as a missing one.
                If PlayRecdsCol.Count <= 0 Then
                    StopPlay()
                    Return
                End If

                '----------------------------
                ' ＩＥ読込み中を調査する
                '
                If clsEnv.Fields.MsgEnt Then

                    ' EnterIeMsg runs on every tick, but only when the MsgEnt setting is on.
                    Call EnterIeMsg()
                End If

                '-----------------------------
                ' クリックデータの終了を調査
                '
                If PlayRecdsCol.Count < PlayRecdsIdx Then

                    ' The end of the list is handled only once no download is pending. Until then
                    ' the tick just returns, and a later tick finds the index still past the end.
                    If Not (PlayDownload) Then

                        '※ログが流れる時間を考慮する(guiの 俺*1000)
                        Thread.Sleep(1000)
                        ' The one-second sleep gives the log time to update, and DoEvents then
                        ' processes messages that queued up during the sleep.
                        System.Windows.Forms.Application.DoEvents()

                        ' Loops are counted from 1. For example, with PlayLoopCount 3, loops 1 and
                        ' 2 restart from the first record and loop 3 finishes playback.
                        If PlayLoopNums >= clsEnv.Fields.PlayLoopCount Then

                            ' ページ数表示
                            Call NotifyMsg(PlayPagesTtl)

                            ' Interactive runs show a closing message. Batch runs close the whole
                            ' form instead.
                            If Not (PlayBatchMod) Then

                                ' The closing dialog is attached to the IE window, so it is shown
                                ' only when an IE wrapper is still held.
                                If Not (PlayIeOleObj Is Nothing) Then

                                    ' Message.win冷まし＆再生時foucus消し用
                                    SetForegroundWindow(PlayIeOleObj.IeObj.HWND)

                                    ' Message.winを前面にする
                                    SetWindowLong(frmMessage.Handle, GWL_HWNDPARENT, PlayIeOleObj.IeObj.HWND)

                                    ' 再生終了!のメッセージ
                                    frmMessage.MessageStr = "再生が終了しました。" & CrLf & _
                                                                "(Play was finished)"
                                    ' ShowDialog blocks this tick until the user closes the
                                    ' message. The timer is already off, so no other tick runs
                                    ' meanwhile.
                                    frmMessage.ShowDialog()
                                End If

                                ' 止める
                                StopPlay()
                            Else

                                ' In batch mode, pending messages are processed and there is a
                                ' short pause before the form stops playback and closes itself.
                                System.Windows.Forms.Application.DoEvents()
                                Thread.Sleep(1500)

                                StopPlay()

                                ' バッチモード
                                Me.Close()
                                ' The form is closing, so the tick ends here.
                                Return
                            End If
                        Else
                            ' A new loop starts from record 1 with the page counter reset. The
                            ' next tick then begins replaying.
                            PlayLoopNums = PlayLoopNums + 1
                            PlayRecdsIdx = 1
                            PlayPagesCnt = 0

                        End If
                    End If

                    ' 終わり
                    Return
                End If

                ' A static local keeps its value between ticks. It records that IE was seen busy,
                ' so that the tick after the busy state clears can take a single 500 ms settling
                ' pause.
                Static beNavigat As Boolean = False

                '------------------------------------
                ' IE読み込み前に見えない所で他の
                '    IE操作防止
                If Not (PlayIeOleObj Is Nothing) Then
                    ' While IE reports Busy, the tick returns until TimeoutTimer milliseconds have
                    ' passed since PlayBeforTic. After that it logs the timeout and carries on
                    ' regardless.
                    If PlayIeOleObj.IeObj.Busy = True Then

                        nowTime = Now()
                        ' Ticks divided by 10000 gives milliseconds, the same unit stored in
                        ' PlayBeforTic. For example, with TimeoutTimer 30000, a busy IE is waited
                        ' on for 30 seconds after the last navigation.
                        If (nowTime.Ticks / 10000) - PlayBeforTic >= clsEnv.Fields.TimeoutTimer Then

                            WriteTraceLog("Ie.Busy Timeout!!", Nothing)
                        Else
                            ' Returning here leaves the record untouched, so the next tick checks
                            ' Busy again.
                            beNavigat = True
                            Return
                        End If
                    Else
                        If beNavigat = True Then
                            beNavigat = False
                            ' This pause runs only on the first tick after a busy state ends.
                            Thread.Sleep(500)
                        End If
                    End If
                End If

                ' 初期セット
                beAllTimeout = False

                '------------------------------------
                ' 画像を全読込み後にクリックする
                '
                If PlayDownload Then

                    ' PlayDownload is set just before each navigation or action. The tick keeps
                    ' returning until TimeoutTimer has passed, and then it gives up waiting.
                    nowTime = Now()
                    If (nowTime.Ticks / 10000) - PlayBeforTic >= clsEnv.Fields.TimeoutTimer Then
                        ' IE読込み待ち処理を解除

                        WriteTraceLog("Ie.Download Timeout!!", Nothing)
                        ' Clearing FrontIeDocWnC makes the check below look up the front IE window
                        ' again. Setting beAllTimeout lets this tick run even when playback is
                        ' paused.
                        PlayDownload = False

                        FrontIeDocWnC = 0
                        beAllTimeout = True

                    Else
                        Return
                    End If
                End If

                '------------------------------------
                ' フロント中ＩＥを取得
                '
                If FrontIeDocWnC = 0 Then
                    ' A front document window handle of 0 means it is unknown, so it is fetched
                    ' again from the current IE window.
                    If Not (PlayIeOleObj Is Nothing) Then
                        Call GetFrontIeObj(PlayIeOleObj.IeObj.HWND)
                    End If
                End If

                '----------------------------------------------------------------
                ' ページ数を変更するか進行状況メッセージを表示
                '
                If PlayActinFlg = False Then
                    ' ページ数表示
                    Call NotifyMsg(PlayPagesCnt)
                End If

                ' url to url待ち時間
                PlayUrlWaitTime = clsEnv.Fields.UrlToUrlTimer
                ' The wait between URLs is skipped in pause mode, right after an action, and for
                ' the very first record of the first loop, so playback starts without delay.
                If PlayPauseMod Or PlayActinFlg Or _
                                    (PlayLoopNums = 1 And PlayRecdsIdx = 1) Then

                    PlayUrlWaitTime = 0
                End If

                ' タイムアウト時間
                PlayTimeout = clsEnv.Fields.TimeoutTimer
                ' Pause mode uses its own timeout, TimeoutTimerP. After this line, the timeout is
                ' forced to 0 for record 1 or when no action came before, so a page that does not
                ' match is navigated to as soon as the URL wait has passed.
                If PlayPauseMod Then PlayTimeout = clsEnv.Fields.TimeoutTimerP

                ' url to url検索前にアクション(タイムアウト時間設定)
                If PlayRecdsIdx = 1 Or PlayActinFlg = False Then PlayTimeout = 0

                '----------------------------------------------------------------
                ' pause中にIEや他のキー操作防止(１回通すため!get中は通さない)
                '

                ' 設定 : pause中でない
                beIeBuzy = False

                ' While paused, the tick normally stops before doing anything. A download timeout
                ' on this tick overrides the pause so that the stalled step can move on.
                If PlayPauseFlg And Not (beAllTimeout) Then
                    ' 設定 : pause中
                    beIeBuzy = True
                End If

                ' フォームは待たない
                If PlayRecdsCol(PlayRecdsIdx)(1) = REC_CMD_FORM Then
                    ' Form records are never held back by a pause.
                    beIeBuzy = False
                End If

                '------------------------------------
                ' pauseコードをチェック
                '
                If PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URL_ _
                        Or PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URLX _
                        Then

                    ' For plain URL records, the pause is lifted when the front IE already shows
                    ' the recorded page, so reaching the expected page counts as progress even
                    ' while paused.
                    If Not (PlayIeOleObj Is Nothing) Then
                        ' フロントIE取得
                        Call GetFrontIeObj(PlayIeOleObj.IeObj.HWND)

                        ' PlayUrlCheck compares the front IE's title and URL with the record's
                        ' fields 2 and 3.
                        If PlayUrlCheck(FrontIeDocTtl, PlayRecdsCol(PlayRecdsIdx)(2), _
                                                        FrontIeDocUrl, PlayRecdsCol(PlayRecdsIdx)(3), True) Then

                            ' URL to URL
                            beIeBuzy = False
                        End If
                    End If
                End If

                ' pause中にｗｉｎｄｏｗｓなどのキー操作不可
                If beIeBuzy Then
                    ' Still paused, so the record stays where it is and no keys or clicks reach
                    ' IE.
                    Return
                End If

                '------------------------------------
                ' 前回の続きの Wait 処理 (まだPlayRecdsIdx > 1)
                '
                If PlayLoopNums > 1 Then
                    ' From the second loop onward, a URLW record in first position is rewritten in
                    ' the collection itself to URLX. It then uses the branch that keeps the
                    ' current IE instead of searching all windows, and it stays URLX for every
                    ' later loop.
                    If PlayRecdsIdx = 1 Then
                        If PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URLW Then

                            PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URLX
                        End If
                    End If
                End If

                '------------------------------------
                ' pauseコード分類
                '
                If PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URLW Then

                    '------------------------------------------------
                    ' ＩＥが複数の時は前のIEでurl to url を繰り返す為
                    nowTime = Now()
                    ' URLW records search every shell window for the recorded page, but only after
                    ' the URL wait has passed since the last step.
                    If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayUrlWaitTime Then

                        ' The window list is scanned from the last entry to the first. The first
                        ' window found whose front document matches the record and whose own
                        ' document title equals that front title becomes the playback window.
                        beIeFound = False

                        ' 後ろ側から正しいIEかチェック
                        For i As Integer = PlayShellObj.Windows().Count - 1 To 0 Step -1

                            ' An exception from any one window is ignored, and the scan moves on
                            ' to the next window.
                            Try
                                Call GetFrontIeObj(PlayShellObj.Windows()(i).HWND)

                                If PlayUrlCheck(FrontIeDocTtl, PlayRecdsCol(PlayRecdsIdx)(2), _
                                                                FrontIeDocUrl, PlayRecdsCol(PlayRecdsIdx)(3), True) Then

                                    ' フロント側IEをClose
                                    If FrontIeDocTtl = PlayShellObj.Windows()(i).Document.title Then

                                        If Not (PlayIeOleObj Is Nothing) Then
                                            ' If the match is the window already wrapped, the
                                            ' wrapper is kept as it is.
                                            If PlayIeOleObj.IeObj Is PlayShellObj.Windows()(i) Then
                                                ' close で処理せず
                                                beIeFound = True
                                                Exit For
                                            End If
                                        End If

                                        If Not (PlayIeOleObj Is Nothing) Then
                                            ' The previous wrapper is closed before the matching
                                            ' window is wrapped in its place.
                                            PlayIeOleObj.Close(False)
                                        End If

                                        PlayIeOleObj = New clsIeOle(PlayShellObj.Windows()(i), False)

                                        beIeFound = True

                                        Exit For
                                    End If
                                End If

                            Catch ex As Exception
                            End Try

                        Next i

                        ' When no window matches, the current wrapper is dropped. Once PlayTimeout
                        ' has passed, a new visible IE instance is started through its COM ProgID.
                        If beIeFound = False Then

                            If Not (PlayIeOleObj Is Nothing) Then
                                PlayIeOleObj.Close(False)
                                PlayIeOleObj = Nothing
                            End If

                            ' もし非表示なら? (つまんなそう!やんね)
                            nowTime = Now()
                            If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayTimeout Then

                                If Not (PlayIeOleObj Is Nothing) Then
                                    PlayIeOleObj.Close(False)
                                End If

                                PlayIeOleObj = New clsIeOle(CreateObject("InternetExplorer.Application"), False)

                                PlayIeOleObj.IeObj.Visible = True

                                ' A short pause gives the new IE window time to appear before it
                                ' is brought to the front and used to navigate.
                                Thread.Sleep(500)

                            End If
                        End If

                        ' なぜ２つIEが動いてるのか?予想じゃこんな感じ
                        '      ⇒timeout? 正しいIEのcountがとれてない？
                        If Not (PlayIeOleObj Is Nothing) Then

                            ' ウランに乗っ取り？みたい!
                            SetForegroundWindow(PlayIeOleObj.IeObj.HWND)

                            Try

                                ' PlayDownload is set before Navigate, so later ticks wait in the
                                ' download check until the page loads or TimeoutTimer runs out.
                                PlayDownload = True

                                If PlayActinFlg Then

                                    WriteTraceLog("Warning!! Navigate!! " & _
                                                        PlayRecdsCol.Item(PlayRecdsIdx)(1) & ":" & _
                                                        PlayRecdsCol.Item(PlayRecdsIdx)(3), Nothing)
                                End If

                                ' URL指定したところに行く
                                PlayIeOleObj.IeObj.Navigate(PlayRecdsCol.Item(PlayRecdsIdx)(3))

                            Catch ex As Exception
                            End Try
                            ' The counters move forward even when Navigate threw, so a failing URL
                            ' does not stall playback. Resetting PlayBeforTic starts the timing
                            ' again for the next wait and timeout.
                            PlayPagesCnt = PlayPagesCnt + 1
                            PlayRecdsIdx = PlayRecdsIdx + 1
                            If PlayPauseMod Then PlayPauseFlg = True
                            PlayBeforTic = (Now.Ticks / 10000)
                            PlayActinFlg = False


                            ' This long sleep runs while the timer is off and the lock is held, so
                            ' it holds back the next step by at least 2.5 seconds.
                            System.Threading.Thread.Sleep(2500)
                        End If

                    Else
                        ' The URL wait has not passed yet, so the same record is tried again on a
                        ' later tick.
                        Return
                    End If

                ElseIf PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URL_ _
                            Or PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_URLX Then

                    '------------------------------------------------
                    ' フロントにＩＥが無い時の再表示処理
                    '
                    If Not (PlayIeOleObj Is Nothing) Then

                        ' ロードは未完なので一回待ってからチェック
                        nowTime = Now()
                        ' Plain URL records reuse the current IE. Nothing is checked until the URL
                        ' wait has passed, because the page load may not have finished yet.
                        If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayUrlWaitTime Then

                            ' フロントに正しいIEが"1つ"あれば問題がない
                            Call GetFrontIeObj(PlayIeOleObj.IeObj.HWND)

                            If PlayUrlCheck(FrontIeDocTtl, PlayRecdsCol(PlayRecdsIdx)(2), _
                                                            FrontIeDocUrl, PlayRecdsCol(PlayRecdsIdx)(3), True) Then

                                ' puase中? url to url
                                '   (title check: 拡張ボタンなど消せないページも考えてる)

                                Dim beDoc As mshtml.IHTMLDocument2
                                Dim curDoc As String
                                Dim beUrlOnly As Boolean

                                ' The IE window's own document title is compared with the front
                                ' document title, so that a page opened in a frame or popup with a
                                ' different title does not count as a match.
                                beDoc = PlayIeOleObj.IeObj.Document
                                curDoc = beDoc.title

                                ' When the titles differ, nothing moves forward and the check runs
                                ' again on the next tick.
                                If FrontIeDocTtl = curDoc Then

                                    If PlayActinFlg = False Then
                                        ' 画像をクリックせずurlだけならfoucus、動作の終了
                                        beUrlOnly = True
                                    End If

                                    ' The page is already showing, so the record counts as done
                                    ' without navigating.
                                    PlayPagesCnt = PlayPagesCnt + 1
                                    PlayRecdsIdx = PlayRecdsIdx + 1
                                    PlayActinFlg = False
                                End If
                            Else

                                ' もし非表示なら? (つまんなそう!やんね)
                                nowTime = Now()
                                ' When the page does not match and PlayTimeout has passed, the
                                ' recorded URL in field 3 is loaded into the current IE.
                                If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayTimeout Then

                                    Try

                                        PlayDownload = True

                                        If PlayActinFlg Then

                                            WriteTraceLog("Warning!! Navigate!! " & _
                                                                PlayRecdsCol.Item(PlayRecdsIdx)(1) & ":" & _
                                                                PlayRecdsCol.Item(PlayRecdsIdx)(3), Nothing)
                                        End If

                                        ' URL指定したところに行く
                                        PlayIeOleObj.IeObj.Navigate(PlayRecdsCol.Item(PlayRecdsIdx)(3))

                                    Catch ex As Exception
                                    End Try
                                    PlayPagesCnt = PlayPagesCnt + 1
                                    PlayRecdsIdx = PlayRecdsIdx + 1
                                    If PlayPauseMod Then PlayPauseFlg = True
                                    PlayBeforTic = (Now.Ticks / 10000)
                                    PlayActinFlg = False

                                    ' After this navigation only a short pause is taken, unlike
                                    ' the 2.5 seconds used after a URLW navigation.
                                    System.Threading.Thread.Sleep(100)
                                End If
                            End If

                        Else
                            Return
                        End If
                    Else
                        ' With no IE to act on, the URL record is skipped.
                        PlayPagesCnt = PlayPagesCnt + 1
                        PlayRecdsIdx = PlayRecdsIdx + 1
                        PlayActinFlg = False
                    End If

                ElseIf PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_FORM Then
                    ' Consecutive form records are filled as one group, and only when an IE
                    ' wrapper exists. Without one, the record is skipped.
                    If Not (PlayIeOleObj Is Nothing) Then

                        '----------------------------------------------------------------
                        ' フォーム内容を設定
                        Dim col As Collection
                        Dim wk() As String
                        Dim j As Integer
                        Dim getIdx As Integer

                        ' The first index of the group is saved so that the whole group can be
                        ' retried.
                        getIdx = PlayRecdsIdx
                        col = New Collection

                        '---------------------------------
                        ' コレクションにまとめる
                        For i As Integer = PlayRecdsIdx To PlayRecdsCol.Count()

                            ' PlayRecdsIdx moves forward together with i, so this test checks
                            ' record i and ends the group at the first record that is not a form
                            ' record.
                            If Not (PlayRecdsCol(PlayRecdsIdx)(1) = REC_CMD_FORM) Then

                                Exit For
                            End If

                            ' Each entry gets 20 slots. Slots 0 to 7 are filled from record fields
                            ' 2 to 9, and the rest start as Nothing. Slot 16 is read after
                            ' SetWebFormValue.
                            ReDim wk(20 - 1)
                            wk(0) = PlayRecdsCol(i)(2)
                            wk(1) = PlayRecdsCol(i)(3)
                            wk(2) = PlayRecdsCol(i)(4)
                            wk(3) = PlayRecdsCol(i)(5)
                            wk(4) = PlayRecdsCol(i)(6)
                            wk(5) = PlayRecdsCol(i)(7)
                            wk(6) = PlayRecdsCol(i)(8)
                            wk(7) = PlayRecdsCol(i)(9)

                            col.Add(wk)
                            PlayRecdsIdx = PlayRecdsIdx + 1
                        Next i

                        '---------------------------------
                        ' フォーム要素をセット
                        Call SetWebFormValue(FrontIeDocWnC, col)

                        '---------------------------------
                        ' セットしたらcomboboxは外す
                        ' チェックしたいので外せないかも…forのみ外して無理ならエラー出力
                        For j = 1 To col.Count

                            ' With Option Strict Off, a slot that is Nothing equals "", so an
                            ' unset slot 16 is treated the same as an empty one. For example, if
                            ' records 4 to 6 are form records, the index is at 7 here. An empty
                            ' slot 16 in entry 2 within the timeout puts the index back to 4 for a
                            ' retry.
                            If col(j)(16) = "" Then

                                nowTime = Now()
                                ' PlayBeforTic is not reset for form records, so the timeout is
                                ' measured from the last navigation or action.
                                If (nowTime.Ticks / 10000) - PlayBeforTic < clsEnv.Fields.TimeoutTimer Then

                                    PlayRecdsIdx = getIdx

                                    Return
                                Else

                                    ' After the timeout, the failed entry's slots 3 to 5 (record
                                    ' fields 5 to 7) are logged. The index stays past the group,
                                    ' so playback moves on.
                                    WriteTraceLog("Warning!! SetFormValue!! " & col(j)(3) & ":" & _
                                                        col(j)(4) & ":" & _
                                                        col(j)(5), Nothing)
                                    Exit For
                                End If
                            End If

                        Next j

                    Else

                        ' 不要な先頭form(ログイン画面でのwebrec導入等)の軽減処理
                        PlayRecdsIdx = PlayRecdsIdx + 1
                    End If

                ElseIf PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_ACTN Then
                    '----------------------------
                    ' (クリック・フォーカス)処理

                    ' アクション時処理済みの最終ページを表示
                    PlayActinFlg = False

                    ' Action records run once the URL wait has passed. SearchElement receives the
                    ' whole record and the current IE document.
                    If Not (PlayIeOleObj Is Nothing) Then

                        ' 後ろ側から正しいIEかチェック
                        nowTime = Now()
                        If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayUrlWaitTime Then

                            Dim tagEle As IHTMLElement
                            Dim mode As Integer

                            tagEle = SearchElement(PlayRecdsCol(PlayRecdsIdx), PlayIeOleObj.IeObj.Document)

                            If Not (tagEle Is Nothing) Then

                                PlayDownload = True

                                mode = 0

                                ' The tag name in field 5 and the type in field 6 are compared in
                                ' lower case. Text and password inputs, textarea, select, anchor
                                ' and form elements are focused and sent Enter, and every other
                                ' tag is clicked. For example, INPUT with type Password gives mode
                                ' 1.
                                If (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "input" And _
                                    PlayRecdsCol.Item(PlayRecdsIdx)(6).ToLower() = "text") Then
                                    mode = 1

                                ElseIf (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "input" And _
                                    PlayRecdsCol.Item(PlayRecdsIdx)(6).ToLower() = "password") Then
                                    mode = 1

                                ElseIf (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "textarea") Then

                                    mode = 1
                                ElseIf (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "select") Then

                                    mode = 1
                                ElseIf (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "a") Then

                                    mode = 1
                                ElseIf (PlayRecdsCol.Item(PlayRecdsIdx)(5).ToLower() = "form") Then

                                    mode = 1
                                Else
                                    mode = 2
                                End If

                                ' obj_Elementエラーはここではしない!
                                Try

                                    If mode = 1 Then
                                        ' Option Strict Off allows this late-bound call to focus
                                        ' on the element.
                                        CObj(tagEle).focus()
                                        ' The Enter key-down is posted to the front document
                                        ' window found earlier, so it is queued rather than
                                        ' handled immediately.
                                        PostMessage(FrontIeDocWnC, WM_KEYDOWN, Keys.Enter, 30)
                                        ' ウランに乗っ取り？みたい!

                                    ElseIf mode = 2 Then
                                        tagEle.click()
                                    End If

                                Catch ex As Exception
                                End Try

                                ' The record is done even if focus or click threw. Setting
                                ' PlayActinFlg makes the next record skip the URL wait and use a
                                ' timeout instead.
                                PlayRecdsIdx = PlayRecdsIdx + 1
                                PlayBeforTic = (Now.Ticks / 10000)
                                If PlayPauseMod Then PlayPauseFlg = True

                                ' アクション時処理済みの最終ページを表示
                                PlayActinFlg = True

                                Thread.Sleep(100)
                            Else
                                ' If the element cannot be found within TimeoutTimer, the URL
                                ' stored in field 12 is loaded instead, so that playback still
                                ' reaches the page the action would have led to.
                                nowTime = Now()
                                If (nowTime.Ticks / 10000) - PlayBeforTic >= clsEnv.Fields.TimeoutTimer Then

                                    WriteTraceLog("Warning!! Navigate!! " & _
                                                        PlayRecdsCol.Item(PlayRecdsIdx)(1) & ":" & _
                                                        PlayRecdsCol.Item(PlayRecdsIdx)(3), Nothing)

                                    Try

                                        PlayDownload = True
                                        ' URL指定したところに行く
                                        PlayIeOleObj.IeObj.Navigate(PlayRecdsCol.Item(PlayRecdsIdx)(12))

                                    Catch ex As Exception
                                    End Try
                                    PlayRecdsIdx = PlayRecdsIdx + 1
                                    PlayBeforTic = (Now.Ticks / 10000)
                                    If PlayPauseMod Then PlayPauseFlg = True

                                    ' アクション時処理済みの最終ページを表示
                                    PlayActinFlg = True

                                    Thread.Sleep(100)
                                End If

                            End If
                        Else
                            ' The URL wait has not passed yet, so the action is tried again on a
                            ' later tick.
                            Return
                        End If
                    Else
                        ' ＩＥ処理がない場合には通す
                        PlayRecdsIdx = PlayRecdsIdx + 1
                    End If

                ElseIf PlayRecdsCol.Item(PlayRecdsIdx)(1) = REC_CMD_ACTX Then

                    ' アクション時処理済みの最終ページを表示
                    PlayActinFlg = False

                    ' ACTX records always navigate to the URL in field 12 once the URL wait has
                    ' passed. Without an IE wrapper the record is skipped.
                    If Not (PlayIeOleObj Is Nothing) Then

                        nowTime = Now()
                        If (nowTime.Ticks / 10000) - PlayBeforTic >= PlayUrlWaitTime Then

                            Try

                                PlayDownload = True
                                ' The one-second sleep after Navigate is taken only when Navigate
                                ' does not throw.
                                PlayIeOleObj.IeObj.Navigate(PlayRecdsCol.Item(PlayRecdsIdx)(12))

                                ' 遅らせることでスクロール?等うまくいく悪あがき!
                                ' moveもやり方なのか?
                                Thread.Sleep(1000)

                            Catch ex As Exception
                            End Try
                            ' The index moves forward even when Navigate failed, and the timing
                            ' restarts from now.
                            PlayRecdsIdx = PlayRecdsIdx + 1
                            PlayBeforTic = (Now.Ticks / 10000)
                            If PlayPauseMod Then PlayPauseFlg = True

                            ' アクション時処理済みの最終ページを表示
                            PlayActinFlg = True
                        End If
                    Else
                        ' Without an IE wrapper, the ACTX record is skipped.
                        PlayRecdsIdx = PlayRecdsIdx + 1
                    End If
                End If

            End SyncLock

        Catch ex As Exception

            ' The error report names this handler, and the failing record is then skipped so that
            ' the next tick does not repeat the same error.
            Call SystemError(className & "." & methodName, ex, False)

            ' 送りマーカー
            PlayRecdsIdx = PlayRecdsIdx + 1

        Finally

            ' The timer is re-armed only while PlayStartFlg is still set, so once that flag is
            ' cleared, ticks stop after this one.
            If PlayStartFlg Then
                tmrPlay.Enabled = True
            End If

        End Try
    End Sub


End Class
