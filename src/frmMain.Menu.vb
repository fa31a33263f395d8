' Records and replays browser sessions from a tray-icon form: recording and playback are started,
' stopped and paused from menu handlers, and timers then do the per-step work. The flags
' RecdStartFlg and PlayStartFlg keep the two modes apart, and the menu handlers check and change
' them under LockObj. StopRecd writes the captured records to DEF_PATH and copies them to
' DEF_PATH2, which becomes the play file. PlaySub reads that file back, counts its pages and
' starts tmrPlay. TitleProgress and NotifyMsg show progress in the browser window title and the
' tray tooltip, and EnterIeMsg answers dialogs that belong to the front browser document.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Form Events"

    '*********************************************************************
    '* NAME        :frmMain_Load
    '* DESCRIPTION :ロード・イベント
    '* RETURN      :
    '*********************************************************************
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        ' Frame 0 of a trace built here is this method itself, so className and methodName name
        ' the running handler for the trace log and for SystemError; every handler below repeats
        ' this pattern.
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            Call WriteTraceLog(className & "-----START-----", Nothing)

            ' Set title
            Dim fvi As System.Diagnostics.FileVersionInfo
            ' The product version comes from the version resource of the running assembly file, so
            ' the title shows the stamped version rather than a hard-coded one.
            fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo( _
                        System.Reflection.Assembly.GetExecutingAssembly.Location)
            Me.Text = ProgTitle & " (Ver." & fvi.ProductVersion & ")"
            Me.lblMessage.Text = ProgTitle & " Execute..."

            ' 環境設定
            initialize()

            ' フォルダ定義
            If System.IO.Directory.Exists(AppPath & "Dat") = False Then
                ' The Dat folder under AppPath is created up front because the save dialog in
                ' mnuRecordStop_Click proposes a file name inside it.
                System.IO.Directory.CreateDirectory(AppPath & "Dat")
            End If

            'アイコン設定
            nicMain.Text = ProgTitle
            Call SetIcon(0)

            '引数を取得しパラメータ設定
            Dim arg() As String = System.Environment.GetCommandLineArgs
            ' Element 0 of GetCommandLineArgs is the program itself, so a first real argument
            ' means batch playback of that file; a second argument equal to "1" selects one-frame
            ' (paused) playback, and any other value plays all frames.
            If UBound(arg) >= 1 Then
                Fields.PlayFilePath = arg(1)
                PlayBatchMod = True
                PlayBatchPau = False
                If UBound(arg) >= 2 AndAlso arg(2) = "1" Then
                    PlayBatchPau = True
                End If
                ' Playback is not started inside Load; the 100 ms timer lets Load return first,
                ' and tmrBat_Tick then calls PlaySub from the message loop.
                Me.tmrBat.Interval = 100
                Me.tmrBat.Enabled = True
            End If

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :SetIcon
    '* DESCRIPTION :アイコン設定
    '* RETURN      :
    '*********************************************************************
    Private Sub SetIcon(ByVal idx As Integer)
        Try
            ' The index selects the tray state: 0 idle, 1 recording, 2 playing, as used by the
            ' callers in this class; any failure, such as an index outside imgList, leaves the
            ' current icon unchanged.
            Dim img As System.Drawing.Image = imgList.Images(idx)
            Using bmp As New System.Drawing.Bitmap(img)
                ' The icon stays undisposed: the tray reads it again on every later change.
                nicMain.Icon = System.Drawing.Icon.FromHandle(bmp.GetHicon())
            End Using
        Catch ex As Exception
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :tmrBat_Tick
    '* DESCRIPTION :自動再生
    '* RETURN      :
    '*********************************************************************
    Private Sub tmrBat_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrBat.Tick
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' The timer is disabled before PlaySub so the batch start runs once; a slow PlaySub
            ' cannot be re-entered by another tick.
            Me.tmrBat.Enabled = False
            Call PlaySub(PlayBatchPau)

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :frmMain_FormClosed
    '* DESCRIPTION :
    '* RETURN      :
    '*********************************************************************
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' Taking LockObj keeps the shutdown from interleaving with a menu handler that holds
            ' the same lock; StopRecd saves any pending recording before the form goes away.
            SyncLock LockObj
                ' 記録中の場合
                Call StopRecd()
                ' 再生中の場合
                Call StopPlay()
                ' 終了
                Me.nicMain.Visible = False
                ' The tray icon is hidden and released so no stale icon stays in the notification
                ' area after the process ends.
                Me.nicMain.Icon = Nothing
                Call WriteTraceLog(className & "-----E N D-----", Nothing)
            End SyncLock
        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

#End Region

#Region " Menu Events"

    '*********************************************************************
    '* NAME        :mnuLicense_Click
    '* DESCRIPTION :ライセンス
    '* RETURN      :
    '*********************************************************************
    Private Sub mnuLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLicense.Click
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' ライセンスチェック
            Call frmLicense.ShowDialog()
            If blnLicenseOK = False Then
            End If

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :mnuEnd_Click
    '* DESCRIPTION :終了
    '* RETURN      :
    '*********************************************************************
    Private Sub mnuEnd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEnd.Click
        ' Closing the form raises FormClosed, which performs the stop-and-save sequence, so ending
        ' from the menu goes through the same cleanup as closing the window.
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            Me.Close()

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :mnuRecordStart_Click
    '* DESCRIPTION :記録開始
    '* RETURN      :
    '*********************************************************************
    Private Sub mnuRecordStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRecordStart.Click
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            SyncLock LockObj
                ' Recording and playback exclude each other; Exit Sub inside SyncLock still
                ' releases LockObj, as the language guarantees for leaving the block.
                If PlayStartFlg = True Then
                    Call MessageBox.Show("再生中です。この操作を実行出来ません。　　　" & vbCrLf & _
                        "(Playing...Cannot execute this operation)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                ' 記録済み？
                If RecdStartFlg = True Then
                    Call MessageBox.Show("既に記録開始されています。　　　" & vbCrLf & _
                        "(It is already starting)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' A new Shell.Application COM object is created per recording session and released
                ' in StopRecd; failing to get one aborts the start through the Catch below.
                RecdShellObj = CreateObject("Shell.Application", "")
                If RecdShellObj Is Nothing Then
                    Throw New Exception("CreateObject(""Shell.Application"") Error")
                End If
                ' Every recording variable is reset before RecdStartFlg is raised, so tmrRecd
                ' never sees leftovers from an earlier session; the fresh Collection is what
                ' StopRecd later tests for a record count.
                FrontIeDocNum = 0
                RecdStrTtlBk = ""
                RecdShlIdxBk = -1
                RecdCollectn = New Collection
                Call RecDelete()
                RecdPagesCnt = 0
                RecdBeforTic = 0
                RecdNaviFlg1 = False
                RecdNaviFlg2 = False
                RecdFUrlActn = False
                RecdStartFlg = True
                ' tmrRecd runs at the configured RecdLoopTimer interval, and tmrNavi starts with
                ' it; both are stopped together in StopRecd.
                tmrRecd.Interval = Fields.RecdLoopTimer
                tmrRecd.Enabled = True
                tmrNavi.Enabled = True

                ' 処理待ちダイアログを開く
                If objWait.Visible = False Then
                    objWait.Visible = True
                    ' DoEvents lets the wait dialog paint now, since the handler still holds the
                    ' UI thread.
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Set TaskTray
                Me.nicMain.Text = ProgTitle & " (Recording...)"
                Call SetIcon(1)
            End SyncLock

        Catch ex As Exception
            ' Any failure while starting calls StopRecd, which turns the timers off, clears
            ' RecdStartFlg and restores the idle icon, so a half-started session does not keep
            ' running.
            Call StopRecd()
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :mnuRecordStop_Click
    '* DESCRIPTION :記録停止・再生停止
    '* RETURN      :
    '*********************************************************************
    Private Sub mnuRecordStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRecordStop.Click
        ' One menu item stops whichever mode is active: recording is stopped and offered for
        ' saving first, then playback is stopped if it is running.
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            SyncLock LockObj
                ' 記録を停止
                If RecdStartFlg = True Then

                    ' 記録停止
                    StopRecd()

                    ' 記録ファイル保存
                    If System.IO.File.Exists(AppPath & DEF_PATH) = True Then
                        ' Noneの場合は、保存確認後、ファイル変更
                        If objWait.Visible = True Then
                            ' The wait dialog is hidden before the save dialog so it does not stay
                            ' on screen over the file prompt.
                            objWait.Visible = False
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        Try
                            ' The name proposed is a 14-digit year-to-second timestamp with the
                            ' .wrp extension; errors while preparing the dialog are ignored and
                            ' the dialog opens with whatever values it already has.
                            dlgSaveFile.InitialDirectory = System.IO.Path.GetDirectoryName(AppPath & DEF_PATH2)
                            dlgSaveFile.FileName = System.IO.Path.GetFileName(AppPath & "Dat\" & Now.ToString("yyyyMMddHHmmss") & ".wrp")
                        Catch ex As Exception
                        End Try
                        dlgSaveFile.DefaultExt = ".wrp"
                        dlgSaveFile.Filter = ProgTitle & " files(*.wrp)|*.wrp|All files(*.*)|*.*"
                        If dlgSaveFile.ShowDialog() = DialogResult.OK Then
                            ' The chosen file overwrites any existing one and becomes the play
                            ' file, and serialize persists that choice; on Cancel PlayFilePath
                            ' keeps the DEF_PATH2 value set by StopRecd.
                            System.IO.File.Copy(AppPath & DEF_PATH, dlgSaveFile.FileName, True)
                            Fields.PlayFilePath = dlgSaveFile.FileName
                            serialize()
                        End If
                    Else
                        ' StopRecd writes DEF_PATH only when records exist, so a missing file
                        ' means no page was captured.
                        Call MessageBox.Show("記録に失敗しました。全てのIEを一度閉じて再度お試しください。    " & vbCrLf & _
                            "(Recording ERROR!! Please Close All IE and Retry...)    ", _
                            ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If

                ' 再生を停止
                If PlayStartFlg = True Then
                    ' 再生停止
                    StopPlay()
                End If
            End SyncLock
        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '*********************************************************************
    '* NAME        :StopRecd
    '* DESCRIPTION :記録停止
    '* RETURN      :
    '*********************************************************************
    Private Sub StopRecd()
        ' The timers are stopped first so no tick can add records while the collection is being
        ' saved.
        tmrRecd.Enabled = False
        tmrNavi.Enabled = False
        ' 記録ファイル保存
        If RecdStartFlg And RecdCollectn.Count > 0 Then
            ' This runs only while recording with at least one record. Afterwards PlayFilePath
            ' points to the DEF_PATH2 copy, and a failed copy is ignored.
            RecSave(AppPath & DEF_PATH)
            If System.IO.File.Exists(AppPath & DEF_PATH) = True Then
                Try
                    System.IO.File.Copy(AppPath & DEF_PATH, AppPath & DEF_PATH2, True)
                Catch ex As Exception
                End Try
            End If
            Fields.PlayFilePath = AppPath & DEF_PATH2
            serialize()
        End If
        ' RecdStartFlg is cleared even when nothing was saved, so the mode always ends;
        ' TitleProgress with del True then strips the progress suffix from the recorded window
        ' title.
        RecdStartFlg = False
        ' 進捗管理
        TitleProgress(True, True, 0, 0)
        RecdShellObj = Nothing
        If Not RecdIeOleObj Is Nothing Then
            ' The recording browser object is closed with True, while StopPlay closes its playback
            ' object with False; both references are dropped so the next session creates new ones.
            RecdIeOleObj.Close(True)
            RecdIeOleObj = Nothing
        End If
        RecdLastHWnd = 0
        RecdStrTtlBk = ""
        RecdShlIdxBk = -1
        ' Set TaskTray
        Me.nicMain.Text = ProgTitle
        Call SetIcon(0)
    End Sub

    '*********************************************************************
    '* NAME        :StopPlay
    '* DESCRIPTION :再生停止
    '* RETURN      :
    '*********************************************************************
    Private Sub StopPlay()
        ' The timer is stopped before the flags and the record collection are cleared, so a tick
        ' cannot run against a cleared PlayRecdsCol.
        tmrPlay.Enabled = False
        PlayStartFlg = False
        PlayPauseMod = False
        PlayRecdsCol = Nothing
        ' 進捗管理
        TitleProgress(False, True, 0, 0)
        ' 自動再生
        If PlayBatchMod = True Then
            ' Batch mode took its play file from the command line; initialize reloads the settings
            ' so the form continues with its normal configuration.
            PlayBatchMod = False
            ' 設定の初期化
            initialize()
        End If
        If Not PlayIeOleObj Is Nothing Then
            ' The playback browser object is closed only if one exists, after the title suffix has
            ' been removed by TitleProgress above.
            PlayIeOleObj.Close(False)
            PlayIeOleObj = Nothing
        End If
        PlayShellObj = Nothing
        ' Set TaskTray
        Me.nicMain.Text = ProgTitle
        Call SetIcon(0)
    End Sub

    '*********************************************************************
    '* NAME        :TitleProgress
    '* DESCRIPTION :タイトルを利用して進捗管理
    '*             :unuse:戻り値-頭無し
    '* RETURN      :
    '*********************************************************************
    Private Function TitleProgress(ByVal flg As Boolean, _
                            ByVal del As Boolean, ByVal cnt As Integer, ByVal ttl As Integer) As Boolean
        ' flg selects the window (True the recording browser, False the playback browser), del
        ' removes the progress suffix instead of writing it, and cnt and ttl are the numbers
        ' shown; the result is True only when the current title already held IeAddTitle.
        Dim lngHwnd As Integer
        Dim bytTitle() As Byte
        Dim lngIdx As Integer
        Dim strTitlb As String
        Dim strTitla As String

        TitleProgress = False
        lngHwnd = 0
        If flg = False Then
            If Not PlayIeOleObj Is Nothing Then
                If Not PlayIeOleObj.IeObj Is Nothing Then
                    lngHwnd = PlayIeOleObj.IeObj.HWND
                End If
            End If
        Else
            If Not RecdIeOleObj Is Nothing Then
                If Not RecdIeOleObj.IeObj Is Nothing Then
                    lngHwnd = RecdIeOleObj.IeObj.HWND
                End If
            End If
        End If
        ' With no browser window handle there is nothing to update and the function returns False.
        If lngHwnd <> 0 Then
            '上記で取得したHWNDでメッセージを送る
            ReDim bytTitle(1023)
            ' The buffer holds 1024 bytes but only 1023 are offered, so one byte is left for a
            ' terminating null.
            Call SendMessage(lngHwnd, WM_GETTEXT, bytTitle.Length - 1, bytTitle)
            strTitlb = StripNulls(bytTitle)
            strTitla = strTitlb

            ' LastIndexOf finds the most recent suffix, and strTitla keeps only the text before
            ' it; for example "Page" & IeAddTitle & "03/12)" becomes "Page".
            lngIdx = strTitlb.LastIndexOf(IeAddTitle)
            If lngIdx >= 0 Then
                TitleProgress = True
                strTitla = strTitlb.Substring(0, lngIdx)
                If del Then
                    '末尾文字列削除
                    bytTitle = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes(strTitla & vbNullChar)
                    Call SendMessage(lngHwnd, WM_SETTEXT, 0, bytTitle)
                End If
            End If
            If del = False Then
                If flg = False Then
                    ' For playback cnt=3 and ttl=12 append IeAddTitle & "03/12)"; for recording
                    ' only "03)" is appended. Both numbers are padded to two digits.
                    strTitla = strTitla & IeAddTitle & cnt.ToString("00") & "/" & ttl.ToString("00") & ")"
                Else
                    strTitla = strTitla & IeAddTitle & cnt.ToString("00") & ")"
                End If
                ' WM_SETTEXT is sent only when the text changes, so repeated calls with the same
                ' counts do not rewrite the title.
                If strTitla <> strTitlb Then
                    '末尾文字列追加
                    bytTitle = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes(strTitla & vbNullChar)
                    Call SendMessage(lngHwnd, WM_SETTEXT, 0, bytTitle)
                End If
            End If
        End If
    End Function

#End Region

#Region " Popup Menu Click Events"

    '初期設定
    Private Sub mnuPlaySeting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlaySeting.Click
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' 再生中？
            If PlayStartFlg = True Then
                Call MessageBox.Show("再生中です。この操作を実行出来ません。　　　" & vbCrLf & _
                    "(Playing...Cannot execute this operation)", _
                    ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' 記録中？
            If RecdStartFlg = True Then
                Call MessageBox.Show("記録中です。この操作を実行出来ません。　　　" & vbCrLf & _
                    "(Recording...Cannot execute this operation)", _
                    ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' フォームの表示
            frmEnv.ShowDialog()

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '一括再生
    Private Sub mnuPlayAllFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlayAllFrame.Click
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' 再生中？
            If PlayStartFlg = True Then
                ' While playing, this menu switches a paused run to continuous play and clears
                ' PlayPauseFlg instead of starting a second run.
                PlayPauseMod = False
                PlayPauseFlg = False
                Exit Sub
            End If

            Call PlaySub(False)

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '一画面ずつ再生
    Private Sub mnuPlayOneFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPlayOneFrame.Click
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' 再生中？
            If PlayStartFlg = True Then
                ' While playing, this menu switches a continuous run to one-frame mode and clears
                ' PlayPauseFlg; PlaySub is called only when idle.
                PlayPauseMod = True
                PlayPauseFlg = False
                Exit Sub
            End If

            Call PlaySub(True)

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    '一時停止で再生
    Private Sub nicMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles nicMain.MouseDown
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Try
            ' 一時停止&左クリックの場合
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' A left click on the tray icon clears PlayPauseFlg only during one-frame
                ' playback; other clicks and other states are ignored.
                If PlayStartFlg = True And PlayPauseMod = True Then
                    PlayPauseFlg = False
                End If
            End If

        Catch ex As Exception
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

#End Region

#Region " Play"

    '再生
    Private Sub PlaySub(ByVal mode As Boolean)
        Dim className As String
        Dim methodName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        className = st.GetFrame(0).GetMethod.ReflectedType.FullName
        methodName = st.GetFrame(0).GetMethod.Name

        Dim strPath As String
        Dim lngIndex As Integer

        Try
            ' ライセンスチェック
            If LicCheck() = False Then
                ' ライセンスが無効の場合は停止
                Call WriteTraceLog(className & "." & methodName & "-----License Error-----", Nothing)
                Call MessageBox.Show("License Error..." & vbCrLf & vbCrLf & _
                                     "Please Read ReadMe.txt.        ", _
                                     ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Call frmLicense.ShowDialog()
            Else
                If EvaWarning = True Then
                    Call MessageBox.Show("まもなく評価期間が終了します。　　　　　　　" & vbCrLf & _
                        "(An evaluation period is finished soon)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
            ' ライセンスチェック
            If LicCheck() = True Then
                ' すでに記録開始されていたらスルー
                If PlayStartFlg = True Then
                    Call MessageBox.Show("既に再生開始されています。　　　" & vbCrLf & _
                        "(It is already starting)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                If RecdStartFlg = True Then
                    Call MessageBox.Show("記録中です。この操作を実行出来ません。　　　" & vbCrLf & _
                        "(Recording...Cannot execute this operation)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' PATHチェック
                strPath = Fields.PlayFilePath
                ' A path counts as absolute with a drive colon at index 1, a leading "\\" or a leading
                ' "/" (the root on Mono). Anything else, including strings shorter than 2, is taken as
                ' relative to AppPath. For example, "Dat\a.wrp" becomes AppPath & "Dat\a.wrp".
                If strPath.Length < 2 OrElse (Not strPath.Substring(1, 1) = ":" And Not strPath.Substring(0, 2) = "\\" And Not strPath.StartsWith("/")) Then
                    strPath = AppPath & strPath
                End If
                ' Emptiness is tested on the stored setting, while existence is tested on the
                ' resolved path; either failure stops with a message before any COM object is
                ' created.
                If Fields.PlayFilePath = "" Or Not System.IO.File.Exists(strPath) Then
                    Call MessageBox.Show("再生ファイルＰＡＴＨが誤っています。　　　" & vbCrLf & _
                        "(Play file path error)", _
                        ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                PlayShellObj = CreateObject("Shell.Application", "")
                If PlayShellObj Is Nothing Then
                    Throw New Exception("CreateObject(""Shell.Application"") Error")
                End If
                ' RecRead returns the records as a Collection; in batch mode an empty file stops
                ' playback and closes the form, which ends the run.
                PlayRecdsCol = RecRead(strPath)
                If PlayRecdsCol.Count <= 0 And PlayBatchMod = True Then
                    Call StopPlay()
                    Me.Close()
                    Exit Sub
                End If
                ' Counters start at 1 because Collection indexes are 1-based; PlayPauseMod takes
                ' mode, so True means one-frame playback.
                PlayLoopNums = 1
                PlayRecdsIdx = 1
                PlayBeforTic = 0
                PlayPauseMod = mode
                PlayPauseFlg = False
                PlayDownload = False
                PlayPagesTtl = 0
                PlayPagesCnt = 0

                ' The page total counts only records whose field 1 is one of the three URL
                ' commands, so other record kinds do not raise the total shown in the progress
                ' text.
                For lngIndex = 1 To PlayRecdsCol.Count
                    If PlayRecdsCol(lngIndex)(1) = REC_CMD_URL_ Or _
                       PlayRecdsCol(lngIndex)(1) = REC_CMD_URLW Or _
                       PlayRecdsCol(lngIndex)(1) = REC_CMD_URLX Then
                        PlayPagesTtl = PlayPagesTtl + 1
                    End If
                Next

                ' PlayStartFlg is set just before tmrPlay starts, and the interval is
                ' PlayLoop1Timer for one-frame mode or PlayLoopATimer for all frames.
                Me.PlayStartFlg = True
                If PlayPauseMod = True Then
                    Me.tmrPlay.Interval = Fields.PlayLoop1Timer
                    Me.tmrPlay.Enabled = True
                    ' Set TaskTray
                    Me.nicMain.Text = ProgTitle & " (Play One Frame...)"
                    Call SetIcon(2)
                Else
                    Me.tmrPlay.Interval = Fields.PlayLoopATimer
                    Me.tmrPlay.Enabled = True
                    ' Set TaskTray
                    Me.nicMain.Text = ProgTitle & " (Play All Frame...)"
                    Call SetIcon(2)
                End If
            End If
        Catch ex As Exception
            ' A failure after objects were created calls StopPlay, which clears the flags,
            ' releases the COM objects and restores the idle icon.
            Call StopPlay()
            Call SystemError(className & "." & methodName, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tray tooltip and the browser title progress from PlayLoopNums, the page number
    ''' cnt and PlayPagesTtl.
    ''' </summary>
    Private Sub NotifyMsg(ByVal cnt As Integer)
        Dim prgNum As Integer

        prgNum = PlayLoopNums
        ' A cnt below 1 is shown as the completed previous pass: with PlayLoopNums=2, cnt=0 and 5
        ' pages the text reads 1回目(5/5); a cnt above the total is also clamped to the total.
        If cnt < 1 Then
            prgNum = prgNum - 1
        End If
        If cnt < 1 Or cnt > PlayPagesTtl Then
            cnt = PlayPagesTtl
        End If

        If PlayPauseMod = True Then
            Me.nicMain.Text = ProgTitle & " (Play One Frame...) " & prgNum & "回目(" & cnt & "/" & PlayPagesTtl & ")"
        Else
            Me.nicMain.Text = ProgTitle & " (Play All Frame...) " & prgNum & "回目(" & cnt & "/" & PlayPagesTtl & ")"
        End If
        ' The same numbers go into the playback window title, padded to two digits by
        ' TitleProgress.
        Call TitleProgress(False, False, cnt, PlayPagesTtl)
    End Sub

    Private Sub EnterIeMsg()
        Dim cName As String
        Dim mName As String
        Dim st As System.Diagnostics.StackTrace
        st = New System.Diagnostics.StackTrace(False)
        cName = st.GetFrame(0).GetMethod.ReflectedType.FullName
        mName = st.GetFrame(0).GetMethod.Name

        Dim childHWnd As Integer
        Dim parentHWnd As Integer
        Dim bytCaption() As Byte
        Dim strCaption As String

        Try
            ' With no parent handle for the front browser document there is nothing to match, so
            ' the method returns at once.
            If FrontIeDocWnP = 0 Then
                Exit Sub
            End If
            childHWnd = 0
            Do
                ' FindWindowEx with parent 0 steps through top-level windows of class #32770, each
                ' call continuing after the previous handle, until it returns 0.
                childHWnd = FindWindowEx(0, childHWnd, "#32770", vbNullString)
                '該当するウィンドウがあったら
                If childHWnd = 0 Then
                    Exit Do
                End If
                parentHWnd = GetParent(childHWnd)
                '探しているウィンドウかチェック
                If parentHWnd = FrontIeDocWnP Then
                    ' A dialog whose parent is the front document window gets an Enter key-down;
                    ' PostMessage queues it without waiting for the dialog to process it.
                    PostMessage(childHWnd, WM_KEYDOWN, Keys.Enter, &H1E)
                Else
                    '名前がIe_Name(=空白の場合)は無視
                    If FrontIeDocTtl = "" Then
                        ' When no title to match is known, the scan ends at the first dialog with
                        ' another parent, and any dialogs after it are not checked.
                        Exit Do
                    End If
                    ReDim bytCaption(1023)
                    Call SendMessage(parentHWnd, WM_GETTEXT, bytCaption.Length - 1, bytCaption)
                    strCaption = StripNulls(bytCaption)
                    ' A dialog whose parent caption starts with FrontIeDocTtl also gets Enter; any
                    ' error during the scan is swallowed so playback continues.
                    If strCaption.StartsWith(FrontIeDocTtl) = True Then
                        PostMessage(childHWnd, WM_KEYDOWN, Keys.Enter, &H1E)
                    End If
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
