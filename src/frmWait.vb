''' <summary>
''' Provides a wait window that hides itself when the user clicks either the form or its label.
''' Setting Visible to False leaves the instance undisposed so it can be shown again.
''' </summary>
Public Class frmWait

    Private Sub Label1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.Click
        Try
            Me.Visible = False
        Catch oExcept As System.Exception
            Exit Sub
        End Try
    End Sub

    Private Sub frmWait_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Try
            Me.Visible = False
        Catch oExcept As System.Exception
            Exit Sub
        End Try
    End Sub
End Class
