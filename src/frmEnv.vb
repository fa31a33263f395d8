Option Explicit On
''' <summary>
''' Edits the settings of clsEnv.Fields that the program reads. OK checks the numbers, stores them in
''' Fields and writes Env.xml; Cancel leaves Fields as it was.
''' </summary>
Public Class frmEnv
    ''' <summary>
    ''' Load and OK both walk this one array, so a box added here is shown, checked and saved alike,
    ''' provided its name matches an Integer field of clsEnvF.
    ''' </summary>
    Private Function NumBoxes() As TextBox()
        Return New TextBox() {txtRecdLoopTimer, txtPlayLoopATimer, txtPlayLoop1Timer, txtUrlToUrlTimer, txtTimeoutTimer, txtTimeoutTimerR, txtTimeoutTimerP, txtPlayLoopCount}
    End Function
    ' Each number box is named "txt" & the clsEnvF field it edits.
    Private Shared Function Fld(ByVal t As TextBox) As System.Reflection.FieldInfo
        ' Dropping the three-letter prefix gives the field name, so txtRecdLoopTimer maps to
        ' RecdLoopTimer; with no such public field GetField returns Nothing and the later GetValue
        ' or SetValue throws into SystemError.
        Return GetType(clsEnvF).GetField(t.Name.Substring(3))
    End Function

    Private Sub frmEnv_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sFunc As String = Me.GetType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Try
            Me.Text = ProgTitle
            For Each t As TextBox In NumBoxes()
                t.Text = CStr(Fld(t).GetValue(Fields))
            Next
            txtPlayFilePath.Text = Fields.PlayFilePath
            ' MultiIe and MsgEnt are held as text, which CBool reads here and CStr writes back in
            ' OK, so "True" and "False" round-trip.
            chkMultiIe.Checked = CBool(Fields.MultiIe)
            chkMsgEnt.Checked = CBool(Fields.MsgEnt)
        Catch oExcept As Exception
            Call SystemError(sFunc, oExcept)
        End Try
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim sFunc As String = Me.GetType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Try
            Using dlg As New OpenFileDialog
                dlg.Filter = "WebRecPlay (*.wrp;*.wls)|*.wrp;*.wls"
                dlg.InitialDirectory = AppPath & "Dat"
                If dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    txtPlayFilePath.Text = dlg.FileName
                End If
            End Using
        Catch oExcept As Exception
            Call SystemError(sFunc, oExcept)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim sFunc As String = Me.GetType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim n As Integer
        Try
            ' Every box is checked before any is stored, so one bad entry such as "0" or "abc"
            ' leaves Fields untouched, moves focus to that box and keeps the dialog open.
            For Each t As TextBox In NumBoxes()
                If Not Integer.TryParse(t.Text, n) OrElse n < 1 Then
                    MessageBox.Show(t.Name.Substring(3) & " には 1 以上の整数を入力してください。" & vbCrLf & "(Enter a whole number of 1 or more)", ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    t.Focus()
                    Exit Sub
                End If
            Next
            For Each t As TextBox In NumBoxes()
                ' Integer.Parse cannot fail here, since the loop above already accepted each text.
                Fld(t).SetValue(Fields, Integer.Parse(t.Text))
            Next
            Fields.PlayFilePath = txtPlayFilePath.Text
            Fields.MultiIe = CStr(chkMultiIe.Checked)
            Fields.MsgEnt = CStr(chkMsgEnt.Checked)
            Call serialize()
            ' Setting DialogResult closes the modal dialog; it comes last, so an exception in any
            ' earlier step leaves the form open.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Catch oExcept As Exception
            Call SystemError(sFunc, oExcept)
        End Try
    End Sub

    ' Shown with ShowDialog, which leaves the form undisposed: dispose it here, so that Mono's finalizer
    ' does not tear it down after the display has closed. My.Forms makes a new one on the next use.
    Private Sub frmEnv_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' The two-argument form always shows the message box as well as logging.
    ''' </summary>
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
        ' Any failure while logging or showing the message is swallowed, so the error handler
        ' never throws back into its caller.
        Try
            Call WriteTraceLog(funcnm, ex)
            If dsp Then
                MessageBox.Show("<System Error>" & vbCrLf & funcnm & "  " & vbCrLf & vbCrLf & ex.Message, ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch oExcept As Exception
            Exit Sub
        End Try
    End Sub
End Class
