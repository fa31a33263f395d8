''' <summary>
''' Starts the program. Main logs a start marker, runs frmMain's message loop through
''' Application.Run until the form closes, and then logs an end marker. An exception escaping the
''' loop goes to SystemError, which logs it through WriteTraceLog and shows an error box titled
''' ProgTitle, because the one-argument overload passes True. Failures inside SystemError are
''' ignored. The shared fields hold the program title, a tab-prefixed title fragment and the base
''' directory.
''' </summary>
Public Class clsMain

    Public Shared ProgTitle As String = "WebRecPlay"
    Public Shared IeAddTitle As String = vbTab & " (WebRecPlay:"
    Public Shared AppPath As String = AppDomain.CurrentDomain.BaseDirectory

    Public Shared Sub Main()
        Dim cName As String
        Dim PName As String
        Dim sTrace As System.Diagnostics.StackTrace
        sTrace = New System.Diagnostics.StackTrace(False)
        cName = sTrace.GetFrame(0).GetMethod().ReflectedType.FullName
        PName = sTrace.GetFrame(0).GetMethod().Name

        Try
            Call WriteTraceLog(cName & "." & PName & "-----START-----", Nothing)
            Application.Run(My.Forms.frmMain)
            Call WriteTraceLog(cName & "." & PName & "-----E N D-----", Nothing)
        Catch ex As Exception
            Call SystemError(cName & "." & PName, ex)
        End Try
    End Sub


    '発生したシステムエラーをログに出力する
    Private Shared Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub

    Private Shared Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
        Try
            WriteTraceLog(funcnm, ex)
            If dsp Then
                MessageBox.Show("<System Error>" & vbNewLine & _
                funcnm & "  " & vbNewLine & vbNewLine & _
                ex.Message, ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch exx As Exception
            '何もしない
        End Try
    End Sub

End Class
