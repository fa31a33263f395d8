Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Threading
Imports mshtml
Imports Microsoft.Win32


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '###########################################################################
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' The return value is the value previously stored at the given index, so with GWL_HWNDPARENT
    ''' it is the window's previous owner handle.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' A nonzero return means the window was brought to the foreground; Windows can refuse the
    ''' request, in which case it returns zero.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' The byte array is the buffer the target window fills for WM_GETTEXT, so it must be sized
    ''' before the call; the A alias means the text is in the system ANSI code page.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam() As Byte) As Integer
    ''' <summary>
    ''' Returns 0 when the window has neither a parent nor an owner.
    ''' </summary>
    Private Declare Function GetParent Lib "user32.dll" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' LPStr marshals both strings as ANSI to match the A alias; passing Nothing for a class or
    ''' window name matches any, and a hwndChildAfter of 0 starts the search at the first child.
    ''' </summary>
    Private Declare Function FindWindowEx Lib "user32.dll" Alias "FindWindowExA" (ByVal hwndParent As Integer, ByVal hwndChildAfter As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpszClass As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpszWindow As String) As Integer
    ''' <summary>
    ''' The high bit of the returned Short is set while the key is down at the moment of the call.
    ''' </summary>
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As System.Windows.Forms.Keys) As Short

    ''' <summary>
    ''' Attaching this thread's input to another thread's input lets GetFocus report the focused
    ''' window of that other thread.
    ''' </summary>
    Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Integer) As Integer
    ''' <summary>
    ''' Together with GetWindowThreadProcessId this supplies the two thread ids that
    ''' AttachThreadInput takes.
    ''' </summary>
    Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    ''' <summary>
    ''' The process id is passed ByVal, so pass 0 to skip it; only the thread id is returned.
    ''' </summary>
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByVal lpdwProcessId As Integer) As Integer
    ''' <summary>
    ''' Returns 0 when no window in the calling thread's input queue, or in a queue attached to it,
    ''' has the focus.
    ''' </summary>
    Declare Function GetFocus Lib "user32" () As Integer
    Declare Function GetForegroundWindow Lib "user32" () As Integer
    ''' <summary>
    ''' PostMessage only queues this message for the target window and returns at once, so the key
    ''' has not been handled when the call returns.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = &H100
    ''' <summary>
    ''' With SetWindowLong this index sets a window's owner rather than reading or changing its
    ''' style.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8
    ''' <summary>
    ''' For WM_GETTEXT, wParam is the buffer size in characters including the terminating null, and
    ''' the return value is the count copied without that null.
    ''' </summary>
    Private Const WM_GETTEXT As Integer = &HD
    ''' <summary>
    ''' WM_SETTEXT reads lParam up to its first zero, so a byte array sent with it needs a trailing
    ''' zero byte.
    ''' </summary>
    Private Const WM_SETTEXT As Integer = &HC


    '記録用コマンド
    Public blnLicenseOK As Boolean
    ''' <summary>
    ''' Every command tag, and FORM_NONE, is four characters long.
    ''' </summary>
    Private Const REC_CMD_URL_ As String = "URL_" 'WebBrowserのDoucmentCompleteのとき
    Private Const REC_CMD_URLX As String = "URLX" 'WebBrowserのDoucmentComplete後監視
    Private Const REC_CMD_URLW As String = "URLW" '不明ページ
    Private Const REC_CMD_ACTN As String = "ACTN" 'WebBrowserのDoucmentCompleteのとき
    Private Const REC_CMD_ACTX As String = "ACTX" 'WebBrowserのDoucmentComplete後監視
    Private Const REC_CMD_FORM As String = "FORM" '記録データのform部分
    Private Const FORM_NONE As String = "F<*>"

    ''' <summary>
    ''' Relative paths resolve against the process's current directory, not necessarily the
    ''' executable's folder.
    ''' </summary>
    Private Const DEF_PATH As String = "Dat\Default.dat"


    ''' <summary>
    ''' Uses the same folder and base name as DEF_PATH, with only the extension different.
    ''' </summary>
    Private Const DEF_PATH2 As String = "Dat\Default.wrp"

#Region "録画中用"
    '録画中用
    Private LockObj As New Object

    ''' <summary>
    ''' Recording and playback each keep their own Shell and clsIeOle objects, so the two modes do
    ''' not share this state.
    ''' </summary>
    Private RecdShellObj As Shell32.Shell = Nothing
    Private RecdIeOleObj As clsIeOle = Nothing
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so String methods can be called on it before
    ''' anything is stored.
    ''' </summary>
    Private RecdStrTtlBk As String = ""
    Private RecdStrUrlBk As String = ""
    ''' <summary>
    ''' -1 means no shell window index has been stored yet.
    ''' </summary>
    Private RecdShlIdxBk As Integer = -1
    ''' <summary>
    ''' 0 is never a valid window handle, so it marks that no window is stored.
    ''' </summary>
    Private RecdLastHWnd As Integer = 0
    Private RecdStartFlg As Boolean = False
    ''' <summary>
    ''' These are Microsoft.VisualBasic.Collection objects, which index from 1, not 0.
    ''' </summary>
    Private RecdFormValu As New Collection
    Private RecdCollectn As New Collection
    Private RecdPagesCnt As Integer = 0
    Private RecdBeforTic As Long = 0 '前回記録処理を行った時間

    Private RecdNaviFlg1 As Boolean = False
    Private RecdNaviFlg2 As Boolean = False
    Private RecdFUrlActn As Boolean = False
#End Region

#Region "再生中用"
    '再生中用
    Private PlayShellObj As Shell32.Shell = Nothing
    Private PlayIeOleObj As clsIeOle = Nothing
    Private PlayStartFlg As Boolean = False
    ''' <summary>
    ''' Stays Nothing until playback has records to run.
    ''' </summary>
    Private PlayRecdsCol As Collection = Nothing
    ''' <summary>
    ''' Starts at 0, but a VB Collection indexes from 1, so reading item 0 of PlayRecdsCol raises an
    ''' error.
    ''' </summary>
    Private PlayRecdsIdx As Integer = 0
    Private PlayBeforTic As Long = 0 '定間隔処理用
    Private PlayActinFlg As Boolean = False '重複チェック
    Private PlayLoopNums As Integer = 0
    Private PlayPauseMod As Boolean = False
    Private PlayPauseFlg As Boolean = False

    Private PlayDownload As Boolean = False
    Private PlayPagesTtl As Integer = 0
    Private PlayPagesCnt As Integer = 0
    Private PlayBatchMod As Boolean = False
    Private PlayBatchPau As Boolean = False

#End Region

    '待つ画面
    Private objWait As System.Windows.Forms.Form = New frmWait

    Private NaviFlg As Boolean
    Private NaviClk As Long = 0
    Private NaviKey As Long = 0

    ''' <summary>
    ''' These five fields hold the same arguments, in the same order, as IWebBrowser2.Navigate; they
    ''' are typed Object so that, with Option Strict Off, they pass through late-bound calls as
    ''' variants.
    ''' </summary>
    Private Navi_Active As Boolean
    Private Navi_Url As Object
    Private Navi_Flags As Object
    Private Navi_TargetFrameName As Object
    Private Navi_PostData As Object
    Private Navi_Headers As Object

#Region "Windows フォーム デザイナーで生成されたコード "
    ''' <summary>
    ''' Field initializers such as New Collection and New frmWait run after MyBase.New and before
    ''' InitializeComponent.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Other managed objects are released only when called from Dispose, never from the
        ' finalizer path.
        If disposing Then
            ' Every timer, the tray icon, the context menu and the image list are created with
            ' Me.components, so disposing the container stops the timers and removes the tray
            ' icon.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' tmrRecd, tmrPlay and tmrBat get no settings in InitializeComponent, so each stays disabled
    ''' with the default 100 ms interval until code changes it.
    ''' </summary>
    Friend WithEvents tmrRecd As System.Windows.Forms.Timer
    ''' <summary>
    ''' The icon is made visible during initialization, and the form starts minimized with
    ''' ShowInTaskbar False, so this tray icon and its menu are the main way to reach the program.
    ''' </summary>
    Friend WithEvents nicMain As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' The order of the AddRange call, not the order of these declarations, sets the menu order.
    ''' </summary>
    Friend WithEvents mnuMain As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLicense As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSepa1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEnd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecordStart As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The doubled ampersand in this item's text displays one literal ampersand instead of marking
    ''' a mnemonic key.
    ''' </summary>
    Friend WithEvents mnuRecordStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPlayAllFrame As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPlaySeting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSepa2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSepa3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSepa4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tmrPlay As System.Windows.Forms.Timer
    Friend WithEvents mnuPlayOneFrame As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents tmrBat As System.Windows.Forms.Timer
    ''' <summary>
    ''' Its images are loaded from the form's resources under the keys icon0.ico, iconR.ico and
    ''' iconP.ico at indexes 0 to 2, so a lookup by key needs exactly those names.
    ''' </summary>
    Friend WithEvents imgList As System.Windows.Forms.ImageList
    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.tmrRecd = New System.Windows.Forms.Timer(Me.components)
        Me.nicMain = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLicense = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSepa1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuRecordStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSepa2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuRecordStop = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSepa3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuPlaySeting = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPlayAllFrame = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPlayOneFrame = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSepa4 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEnd = New System.Windows.Forms.ToolStripMenuItem
        Me.tmrPlay = New System.Windows.Forms.Timer(Me.components)
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog
        Me.lblMessage = New System.Windows.Forms.Label
        Me.tmrBat = New System.Windows.Forms.Timer(Me.components)
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrNavi = New System.Windows.Forms.Timer(Me.components)
        Me.mnuWebPage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuVersion = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'tmrRecd
        '
        '
        'nicMain
        '
        Me.nicMain.ContextMenuStrip = Me.mnuMain
        Me.nicMain.Visible = True
        '
        'mnuMain
        '
        Me.mnuMain.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWebPage, Me.mnuVersion, Me.mnuSepa1, Me.mnuLicense, Me.mnuSepa2, Me.mnuRecordStart, Me.mnuRecordStop, Me.mnuSepa3, Me.mnuPlaySeting, Me.mnuPlayAllFrame, Me.mnuPlayOneFrame, Me.mnuSepa4, Me.mnuEnd})
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.ShowImageMargin = False
        Me.mnuMain.Size = New System.Drawing.Size(220, 248)
        '
        'mnuLicense
        '
        Me.mnuLicense.Name = "mnuLicense"
        Me.mnuLicense.Size = New System.Drawing.Size(219, 22)
        Me.mnuLicense.Text = "License Key"
        '
        'mnuSepa1
        '
        Me.mnuSepa1.Name = "mnuSepa1"
        Me.mnuSepa1.Size = New System.Drawing.Size(216, 6)
        '
        'mnuRecordStart
        '
        Me.mnuRecordStart.Name = "mnuRecordStart"
        Me.mnuRecordStart.Size = New System.Drawing.Size(219, 22)
        Me.mnuRecordStart.Text = "Start Record     (記録)"
        '
        'mnuSepa2
        '
        Me.mnuSepa2.Name = "mnuSepa2"
        Me.mnuSepa2.Size = New System.Drawing.Size(216, 6)
        '
        'mnuRecordStop
        '
        Me.mnuRecordStop.Name = "mnuRecordStop"
        Me.mnuRecordStop.Size = New System.Drawing.Size(219, 22)
        Me.mnuRecordStop.Text = "Stop  Rec&&Play   (停止)"
        '
        'mnuSepa3
        '
        Me.mnuSepa3.Name = "mnuSepa3"
        Me.mnuSepa3.Size = New System.Drawing.Size(216, 6)
        '
        'mnuPlaySeting
        '
        Me.mnuPlaySeting.Name = "mnuPlaySeting"
        Me.mnuPlaySeting.Size = New System.Drawing.Size(219, 22)
        Me.mnuPlaySeting.Text = "Play  Setting    (設定)"
        '
        'mnuPlayAllFrame
        '
        Me.mnuPlayAllFrame.Name = "mnuPlayAllFrame"
        Me.mnuPlayAllFrame.Size = New System.Drawing.Size(219, 22)
        Me.mnuPlayAllFrame.Text = "Play  All Frame  (再生)"
        '
        'mnuPlayOneFrame
        '
        Me.mnuPlayOneFrame.Name = "mnuPlayOneFrame"
        Me.mnuPlayOneFrame.Size = New System.Drawing.Size(219, 22)
        Me.mnuPlayOneFrame.Text = "Play  One Frame  (再生)"
        '
        'mnuSepa4
        '
        Me.mnuSepa4.Name = "mnuSepa4"
        Me.mnuSepa4.Size = New System.Drawing.Size(216, 6)
        '
        'mnuEnd
        '
        Me.mnuEnd.Name = "mnuEnd"
        Me.mnuEnd.Size = New System.Drawing.Size(219, 22)
        Me.mnuEnd.Text = "End"
        '
        'tmrPlay
        '
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(0, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(227, 47)
        Me.lblMessage.TabIndex = 1
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrBat
        '
        '
        'imgList
        '
        Me.imgList.ImageStream = CType(resources.GetObject("imgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgList.Images.SetKeyName(0, "icon0.ico")
        Me.imgList.Images.SetKeyName(1, "iconR.ico")
        Me.imgList.Images.SetKeyName(2, "iconP.ico")
        '
        'tmrNavi
        '
        Me.tmrNavi.Enabled = True
        Me.tmrNavi.Interval = 50
        '
        'mnuWebPage
        '
        Me.mnuWebPage.Name = "mnuWebPage"
        Me.mnuWebPage.Size = New System.Drawing.Size(219, 22)
        Me.mnuWebPage.Text = "RalroLin Web Page (作者ＷＥＢ)"
        '
        'mnuVersion
        '
        Me.mnuVersion.Name = "mnuVersion"
        Me.mnuVersion.Size = New System.Drawing.Size(219, 22)
        Me.mnuVersion.Text = "Version Info.    (バージョン)"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(227, 44)
        Me.Controls.Add(Me.lblMessage)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.mnuMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' This timer is enabled in InitializeComponent with a 50 ms interval, so it ticks about 20
    ''' times a second from the moment the form is created, before any record or play command.
    ''' </summary>
    Friend WithEvents tmrNavi As System.Windows.Forms.Timer
    ''' <summary>
    ''' These two items are declared after InitializeComponent, but AddRange places them first in
    ''' the menu.
    ''' </summary>
    Friend WithEvents mnuWebPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVersion As System.Windows.Forms.ToolStripMenuItem
#End Region

    '###########################################################################
End Class
