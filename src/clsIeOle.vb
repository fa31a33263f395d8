''' <summary>
''' Pairs a late-bound browser reference with a typed WithEvents field for its events.
''' </summary>
Public Class clsIeOle
    Public IeObj As Object
    Public WithEvents IeEvt As SHDocVw.WebBrowser
    ' True while recording: the events go to frmMain's RecdIeOleEvt_* handlers, else to the play ones.
    Private RecdMode As Boolean

    Public Sub New(ByVal ie As Object, ByVal recd As Boolean)
        IeObj = ie
        IeEvt = ie
        RecdMode = recd
    End Sub

    ''' <summary>
    ''' Releases the events; with recd False (a browser that playback created or adopted) it also
    ''' quits that browser.
    ''' </summary>
    Public Sub Close(ByVal recd As Boolean)
        IeEvt = Nothing
        Try
            If Not recd AndAlso IeObj IsNot Nothing Then IeObj.Quit()
        Catch ex As Exception
            WriteTraceLog("clsIeOle.Close", ex)
        End Try
        IeObj = Nothing
    End Sub

    Private Sub IeEvt_BeforeNavigate2(ByVal pDisp As Object, ByRef URL As Object, ByRef Flags As Object, ByRef TargetFrameName As Object, ByRef PostData As Object, ByRef Headers As Object, ByRef Cancel As Boolean) Handles IeEvt.BeforeNavigate2
        If RecdMode Then My.Forms.frmMain.RecdIeOleEvt_BeforeNavigate2(pDisp, URL, Flags, TargetFrameName, PostData, Headers, Cancel)
    End Sub

    Private Sub IeEvt_NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object) Handles IeEvt.NavigateComplete2
        If RecdMode Then
            My.Forms.frmMain.RecdIeOleEvt_NavigateComplete2(pDisp, URL)
        Else
            My.Forms.frmMain.PlayIeOleEvt_NavigateComplete2(pDisp, URL)
        End If
    End Sub

    Private Sub IeEvt_OnQuit() Handles IeEvt.OnQuit
        If RecdMode Then
            My.Forms.frmMain.RecdIeOleEvt_OnQuit()
        Else
            My.Forms.frmMain.PlayIeOleEvt_OnQuit()
        End If
    End Sub

End Class
