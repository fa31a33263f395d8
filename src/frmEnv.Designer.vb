<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEnv
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblRecdLoopTimer = New System.Windows.Forms.Label
        Me.txtRecdLoopTimer = New System.Windows.Forms.TextBox
        Me.lblPlayLoopATimer = New System.Windows.Forms.Label
        Me.txtPlayLoopATimer = New System.Windows.Forms.TextBox
        Me.lblPlayLoop1Timer = New System.Windows.Forms.Label
        Me.txtPlayLoop1Timer = New System.Windows.Forms.TextBox
        Me.lblUrlToUrlTimer = New System.Windows.Forms.Label
        Me.txtUrlToUrlTimer = New System.Windows.Forms.TextBox
        Me.lblTimeoutTimer = New System.Windows.Forms.Label
        Me.txtTimeoutTimer = New System.Windows.Forms.TextBox
        Me.lblTimeoutTimerR = New System.Windows.Forms.Label
        Me.txtTimeoutTimerR = New System.Windows.Forms.TextBox
        Me.lblTimeoutTimerP = New System.Windows.Forms.Label
        Me.txtTimeoutTimerP = New System.Windows.Forms.TextBox
        Me.lblPlayLoopCount = New System.Windows.Forms.Label
        Me.txtPlayLoopCount = New System.Windows.Forms.TextBox
        Me.lblPlayFilePath = New System.Windows.Forms.Label
        Me.txtPlayFilePath = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.chkMultiIe = New System.Windows.Forms.CheckBox
        Me.chkMsgEnt = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblRecdLoopTimer
        '
        Me.lblRecdLoopTimer.Location = New System.Drawing.Point(12, 15)
        Me.lblRecdLoopTimer.Name = "lblRecdLoopTimer"
        Me.lblRecdLoopTimer.Size = New System.Drawing.Size(140, 12)
        Me.lblRecdLoopTimer.TabIndex = 0
        Me.lblRecdLoopTimer.Text = "RecdLoopTimer (ms)"
        '
        'txtRecdLoopTimer
        '
        Me.txtRecdLoopTimer.Location = New System.Drawing.Point(160, 12)
        Me.txtRecdLoopTimer.Name = "txtRecdLoopTimer"
        Me.txtRecdLoopTimer.Size = New System.Drawing.Size(80, 19)
        Me.txtRecdLoopTimer.TabIndex = 1
        '
        'lblPlayLoopATimer
        '
        Me.lblPlayLoopATimer.Location = New System.Drawing.Point(12, 41)
        Me.lblPlayLoopATimer.Name = "lblPlayLoopATimer"
        Me.lblPlayLoopATimer.Size = New System.Drawing.Size(140, 12)
        Me.lblPlayLoopATimer.TabIndex = 2
        Me.lblPlayLoopATimer.Text = "PlayLoopATimer (ms)"
        '
        'txtPlayLoopATimer
        '
        Me.txtPlayLoopATimer.Location = New System.Drawing.Point(160, 38)
        Me.txtPlayLoopATimer.Name = "txtPlayLoopATimer"
        Me.txtPlayLoopATimer.Size = New System.Drawing.Size(80, 19)
        Me.txtPlayLoopATimer.TabIndex = 3
        '
        'lblPlayLoop1Timer
        '
        Me.lblPlayLoop1Timer.Location = New System.Drawing.Point(12, 67)
        Me.lblPlayLoop1Timer.Name = "lblPlayLoop1Timer"
        Me.lblPlayLoop1Timer.Size = New System.Drawing.Size(140, 12)
        Me.lblPlayLoop1Timer.TabIndex = 4
        Me.lblPlayLoop1Timer.Text = "PlayLoop1Timer (ms)"
        '
        'txtPlayLoop1Timer
        '
        Me.txtPlayLoop1Timer.Location = New System.Drawing.Point(160, 64)
        Me.txtPlayLoop1Timer.Name = "txtPlayLoop1Timer"
        Me.txtPlayLoop1Timer.Size = New System.Drawing.Size(80, 19)
        Me.txtPlayLoop1Timer.TabIndex = 5
        '
        'lblUrlToUrlTimer
        '
        Me.lblUrlToUrlTimer.Location = New System.Drawing.Point(12, 93)
        Me.lblUrlToUrlTimer.Name = "lblUrlToUrlTimer"
        Me.lblUrlToUrlTimer.Size = New System.Drawing.Size(140, 12)
        Me.lblUrlToUrlTimer.TabIndex = 6
        Me.lblUrlToUrlTimer.Text = "UrlToUrlTimer (ms)"
        '
        'txtUrlToUrlTimer
        '
        Me.txtUrlToUrlTimer.Location = New System.Drawing.Point(160, 90)
        Me.txtUrlToUrlTimer.Name = "txtUrlToUrlTimer"
        Me.txtUrlToUrlTimer.Size = New System.Drawing.Size(80, 19)
        Me.txtUrlToUrlTimer.TabIndex = 7
        '
        'lblTimeoutTimer
        '
        Me.lblTimeoutTimer.Location = New System.Drawing.Point(12, 119)
        Me.lblTimeoutTimer.Name = "lblTimeoutTimer"
        Me.lblTimeoutTimer.Size = New System.Drawing.Size(140, 12)
        Me.lblTimeoutTimer.TabIndex = 8
        Me.lblTimeoutTimer.Text = "TimeoutTimer (ms)"
        '
        'txtTimeoutTimer
        '
        Me.txtTimeoutTimer.Location = New System.Drawing.Point(160, 116)
        Me.txtTimeoutTimer.Name = "txtTimeoutTimer"
        Me.txtTimeoutTimer.Size = New System.Drawing.Size(80, 19)
        Me.txtTimeoutTimer.TabIndex = 9
        '
        'lblTimeoutTimerR
        '
        Me.lblTimeoutTimerR.Location = New System.Drawing.Point(12, 145)
        Me.lblTimeoutTimerR.Name = "lblTimeoutTimerR"
        Me.lblTimeoutTimerR.Size = New System.Drawing.Size(140, 12)
        Me.lblTimeoutTimerR.TabIndex = 10
        Me.lblTimeoutTimerR.Text = "TimeoutTimerR (ms)"
        '
        'txtTimeoutTimerR
        '
        Me.txtTimeoutTimerR.Location = New System.Drawing.Point(160, 142)
        Me.txtTimeoutTimerR.Name = "txtTimeoutTimerR"
        Me.txtTimeoutTimerR.Size = New System.Drawing.Size(80, 19)
        Me.txtTimeoutTimerR.TabIndex = 11
        '
        'lblTimeoutTimerP
        '
        Me.lblTimeoutTimerP.Location = New System.Drawing.Point(12, 171)
        Me.lblTimeoutTimerP.Name = "lblTimeoutTimerP"
        Me.lblTimeoutTimerP.Size = New System.Drawing.Size(140, 12)
        Me.lblTimeoutTimerP.TabIndex = 12
        Me.lblTimeoutTimerP.Text = "TimeoutTimerP (ms)"
        '
        'txtTimeoutTimerP
        '
        Me.txtTimeoutTimerP.Location = New System.Drawing.Point(160, 168)
        Me.txtTimeoutTimerP.Name = "txtTimeoutTimerP"
        Me.txtTimeoutTimerP.Size = New System.Drawing.Size(80, 19)
        Me.txtTimeoutTimerP.TabIndex = 13
        '
        'lblPlayLoopCount
        '
        Me.lblPlayLoopCount.Location = New System.Drawing.Point(12, 197)
        Me.lblPlayLoopCount.Name = "lblPlayLoopCount"
        Me.lblPlayLoopCount.Size = New System.Drawing.Size(140, 12)
        Me.lblPlayLoopCount.TabIndex = 14
        Me.lblPlayLoopCount.Text = "PlayLoopCount"
        '
        'txtPlayLoopCount
        '
        Me.txtPlayLoopCount.Location = New System.Drawing.Point(160, 194)
        Me.txtPlayLoopCount.Name = "txtPlayLoopCount"
        Me.txtPlayLoopCount.Size = New System.Drawing.Size(80, 19)
        Me.txtPlayLoopCount.TabIndex = 15
        '
        'lblPlayFilePath
        '
        Me.lblPlayFilePath.Location = New System.Drawing.Point(12, 223)
        Me.lblPlayFilePath.Name = "lblPlayFilePath"
        Me.lblPlayFilePath.Size = New System.Drawing.Size(140, 12)
        Me.lblPlayFilePath.TabIndex = 16
        Me.lblPlayFilePath.Text = "PlayFilePath"
        '
        'txtPlayFilePath
        '
        Me.txtPlayFilePath.Location = New System.Drawing.Point(160, 220)
        Me.txtPlayFilePath.Name = "txtPlayFilePath"
        Me.txtPlayFilePath.Size = New System.Drawing.Size(260, 19)
        Me.txtPlayFilePath.TabIndex = 17
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(426, 219)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(30, 21)
        Me.btnBrowse.TabIndex = 18
        Me.btnBrowse.Text = "..."
        '
        'chkMultiIe
        '
        Me.chkMultiIe.Location = New System.Drawing.Point(12, 246)
        Me.chkMultiIe.Name = "chkMultiIe"
        Me.chkMultiIe.Size = New System.Drawing.Size(200, 16)
        Me.chkMultiIe.TabIndex = 19
        Me.chkMultiIe.Text = "MultiIe"
        '
        'chkMsgEnt
        '
        Me.chkMsgEnt.Location = New System.Drawing.Point(12, 270)
        Me.chkMsgEnt.Name = "chkMsgEnt"
        Me.chkMsgEnt.Size = New System.Drawing.Size(200, 16)
        Me.chkMsgEnt.TabIndex = 20
        Me.chkMsgEnt.Text = "MsgEnt"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(300, 300)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 21
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(381, 300)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmEnv
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(468, 335)
        Me.Controls.Add(Me.lblRecdLoopTimer)
        Me.Controls.Add(Me.txtRecdLoopTimer)
        Me.Controls.Add(Me.lblPlayLoopATimer)
        Me.Controls.Add(Me.txtPlayLoopATimer)
        Me.Controls.Add(Me.lblPlayLoop1Timer)
        Me.Controls.Add(Me.txtPlayLoop1Timer)
        Me.Controls.Add(Me.lblUrlToUrlTimer)
        Me.Controls.Add(Me.txtUrlToUrlTimer)
        Me.Controls.Add(Me.lblTimeoutTimer)
        Me.Controls.Add(Me.txtTimeoutTimer)
        Me.Controls.Add(Me.lblTimeoutTimerR)
        Me.Controls.Add(Me.txtTimeoutTimerR)
        Me.Controls.Add(Me.lblTimeoutTimerP)
        Me.Controls.Add(Me.txtTimeoutTimerP)
        Me.Controls.Add(Me.lblPlayLoopCount)
        Me.Controls.Add(Me.txtPlayLoopCount)
        Me.Controls.Add(Me.lblPlayFilePath)
        Me.Controls.Add(Me.txtPlayFilePath)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.chkMultiIe)
        Me.Controls.Add(Me.chkMsgEnt)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEnv"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRecdLoopTimer As System.Windows.Forms.Label
    Friend WithEvents txtRecdLoopTimer As System.Windows.Forms.TextBox
    Friend WithEvents lblPlayLoopATimer As System.Windows.Forms.Label
    Friend WithEvents txtPlayLoopATimer As System.Windows.Forms.TextBox
    Friend WithEvents lblPlayLoop1Timer As System.Windows.Forms.Label
    Friend WithEvents txtPlayLoop1Timer As System.Windows.Forms.TextBox
    Friend WithEvents lblUrlToUrlTimer As System.Windows.Forms.Label
    Friend WithEvents txtUrlToUrlTimer As System.Windows.Forms.TextBox
    Friend WithEvents lblTimeoutTimer As System.Windows.Forms.Label
    Friend WithEvents txtTimeoutTimer As System.Windows.Forms.TextBox
    Friend WithEvents lblTimeoutTimerR As System.Windows.Forms.Label
    Friend WithEvents txtTimeoutTimerR As System.Windows.Forms.TextBox
    Friend WithEvents lblTimeoutTimerP As System.Windows.Forms.Label
    Friend WithEvents txtTimeoutTimerP As System.Windows.Forms.TextBox
    Friend WithEvents lblPlayLoopCount As System.Windows.Forms.Label
    Friend WithEvents txtPlayLoopCount As System.Windows.Forms.TextBox
    Friend WithEvents lblPlayFilePath As System.Windows.Forms.Label
    Friend WithEvents txtPlayFilePath As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents chkMultiIe As System.Windows.Forms.CheckBox
    Friend WithEvents chkMsgEnt As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
