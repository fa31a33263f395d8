Option Explicit On
''' <summary>
''' Licence key entry. OK writes the key to License.dat and keeps it only when LicCheck accepts it;
''' otherwise License.dat and clsLicense.Licensekey go back to what they held.
''' </summary>
Public Class frmLicense
    Private Sub frmLicense_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ProgTitle
        Me.txtKey.Text = ""
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim sFunc As String = Me.GetType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Try
            Dim sPath As String = AppPath & "License.dat"
            Dim bOld As Byte() = Nothing
            Dim sOldKey As String = Licensekey
            Dim ok As Boolean = False
            If System.IO.File.Exists(sPath) Then bOld = System.IO.File.ReadAllBytes(sPath)
            Try
                System.IO.File.WriteAllText(sPath, Me.txtKey.Text.Trim & vbCrLf, System.Text.Encoding.GetEncoding("Shift-JIS"))
                ok = LicCheck()
            Finally
                If Not ok Then
                    If bOld Is Nothing Then System.IO.File.Delete(sPath) Else System.IO.File.WriteAllBytes(sPath, bOld)
                    Licensekey = sOldKey
                End If
            End Try
            My.Forms.frmMain.blnLicenseOK = ok
            If ok Then
                MessageBox.Show("ライセンスキーを登録しました。" & vbCrLf & "(The license key was accepted)", ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Else
                MessageBox.Show("ライセンスキーが正しくありません。" & vbCrLf & "(The license key is not valid)", ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.txtKey.Focus()
            End If
        Catch oExcept As Exception
            Call SystemError(sFunc, oExcept)
        End Try
    End Sub

    ' Shown with ShowDialog, which leaves the form undisposed: dispose it here, so that Mono's finalizer
    ' does not tear it down after the display has closed. My.Forms makes a new one on the next use.
    Private Sub frmLicense_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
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
