''' <summary>
''' Trace log: each call appends one line to Trace.log in the application folder. It never throws,
''' because it is called from Catch blocks.
''' </summary>
Module modTraceLog
    Private Const FIL_TRACE As String = "Trace.log"

    Public Sub WriteTraceLog(ByVal msg As String, ByVal ex As Exception)
        Try
            Dim strLine As String = Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & vbTab & msg
            If ex IsNot Nothing Then
                strLine = strLine & vbTab & ex.Message & vbNewLine & ex.StackTrace
            End If
            System.IO.File.AppendAllText(clsMain.AppPath & FIL_TRACE, strLine & vbNewLine)
        Catch oExcept As Exception
        End Try
    End Sub
End Module
