' Shows a simple message window. The caller assigns MessageStr before the form loads, and the Load
' handler copies it into the label and sets the caption to the program title. Errors are written
' to the trace log and shown through this form's own SystemError pair.
Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic.ControlChars

Public Class frmMessage
    Public MessageStr As String = ""
    '-------------------------------------------
    '   機能：フォームロード
    '   引数：
    ' 戻り値：
    '-------------------------------------------
    Private Sub frmMessage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Frame 0 of a new stack trace is this handler, which supplies the type and method name
        ' used in the error log entry.
        Dim typStackTrace As New System.Diagnostics.StackTrace(False)
        Dim strModuleName As String = typStackTrace.GetFrame(0).GetMethod.ReflectedType.FullName
        Dim strFunctionName As String = typStackTrace.GetFrame(0).GetMethod.Name
        Try
            Me.Text = clsMain.ProgTitle
            Me.lblMessage.Text = MessageStr

        Catch oExcept As Exception
            Call SystemError(strModuleName & "." & strFunctionName, oExcept)
        End Try
    End Sub

    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
        Try
            ' Reporting itself is wrapped in Try so a failing log write cannot raise out of the
            ' Load handler.
            Call WriteTraceLog(funcnm, ex)
            If dsp Then
                MessageBox.Show("<System Error>" & vbCrLf & funcnm & "  " & vbCrLf & vbCrLf & ex.Message, clsMain.ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch oExcept As Exception
            Exit Sub
        End Try
    End Sub
End Class
