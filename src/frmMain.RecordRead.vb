' Reads saved record files into a Collection of 20-element string arrays for the main form, and
' also holds the form's error reporting and two Help-menu handlers. RecRead chooses the path by
' extension. A normal record file is parsed directly by RecRead_Sub. A .wls file is a list whose
' lines each name a record file, and the rows of all those files are joined in order. RecRead_Sub
' shows its own error box when a read fails and returns an empty collection, so its callers always
' get a collection back.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.ControlChars
Imports System.Reflection.Assembly

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 記録ファイル読み込み(Start Page Change or Auto Complete)
    ''' </summary>
    ''' <param name="strPath">記録ファイル</param>
    ''' <returns>データ Collection</returns>
    ''' <remarks>startアドレスチェンジまたは、AutoCompleteメニュー作成に使われる。</remarks>
    Private Function RecRead(ByVal strPath As String) As Collection
        Dim rtCol As New Collection
        ' The extension test is case-insensitive, so a name ending in .WLS also takes the list
        ' branch.
        If System.IO.Path.GetExtension(strPath).ToLower <> ".wls" Then
            '―――通常の記録読込(My Web Rec 1.0完全互換'04.10.09追加)
            Dim retCol As Collection = RecRead_Sub(strPath)
            ' Rows are moved into a new Collection object, but the arrays inside are the same ones
            ' RecRead_Sub built.
            For i As Integer = 1 To retCol.Count
                rtCol.Add(retCol.Item(i))
            Next
            Return rtCol
        Else
            '―――記録条件の入った拡張Altファイル専用(0.1.8.x)
            Dim objReader As System.IO.StreamReader = Nothing
            Try
                ' blnIsFirst turns False after the first row added from any file. If the first
                ' listed file yields no rows, the flag stays True, and the next file's first row
                ' is then treated as the very first row.
                Dim blnIsFirst As Boolean = True
                objReader = New System.IO.StreamReader(strPath, System.Text.Encoding.GetEncoding("SHIFT-JIS"))
                Do While objReader.Peek() >= 0
                    Dim strLine As String = objReader.ReadLine()
                    Dim retCol As Collection = RecRead_Sub(strLine)
                    For i As Integer = 1 To retCol.Count
                        ' For every listed file after the first row overall, the first row's
                        ' command field (index 1) is changed from REC_CMD_URLW to REC_CMD_URLX.
                        ' Other rows and values are kept as read.
                        If (Not blnIsFirst) AndAlso (i = 1) Then
                            ' retCol(i) is the same array that is added below, so assigning
                            ' element 1 changes the stored row. Late binding under Option Strict
                            ' Off allows the double indexing.
                            If retCol(i)(1) = REC_CMD_URLW Then
                                retCol(i)(1) = REC_CMD_URLX
                            End If
                            rtCol.Add(retCol.Item(i))
                        Else
                            rtCol.Add(retCol.Item(i))
                        End If
                        blnIsFirst = False
                    Next
                Loop
            Catch oExcept As Exception
                ' Any failure in the list branch ends reading quietly, and the rows gathered so
                ' far are still returned after Finally closes the reader.
                Exit Try
            Finally
                If objReader IsNot Nothing Then
                    objReader.Close()
                End If
            End Try
        End If
        Return rtCol
    End Function

    Private Function RecRead_Sub(ByVal strPath As String) As Collection
        Dim rtCol As New Collection
        Dim objReader As System.IO.StreamReader = Nothing
        Try
            objReader = New System.IO.StreamReader(strPath, System.Text.Encoding.GetEncoding("SHIFT-JIS"))
            Do While objReader.Peek() >= 0
                Dim strLine As String = objReader.ReadLine()
                ' Eleven tabs are appended so that Split always yields at least twelve fields, and
                ' index 8 exists even for an empty line. ReDim Preserve then fixes the array at 20
                ' elements (0 to 19), padding with Nothing or dropping extra fields. Example: a
                ' 3-field line plus 11 tabs splits into 14 elements, which grow to 20.
                Dim buff1() As String = Split(strLine & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab, vbTab)
                ReDim Preserve buff1(19)
                ' Fields 8 and 13 are converted by clsCriptDes3.CryptDesStrs with False and a
                ' fixed key string before the row is stored. All other fields are kept as read.
                buff1(8) = clsCriptDes3.CryptDesStrs(buff1(8), False, "20050530")
                buff1(13) = clsCriptDes3.CryptDesStrs(buff1(13), False, "20050530")
                rtCol.Add(buff1)
            Loop
        Catch oExcept As Exception
            MessageBox.Show("ファイル読込エラー(File Read ERROR!!)        " & vbCrLf & vbCrLf & strPath, clsMain.ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' A failed read throws away any rows already parsed, so the caller never gets part of
            ' a file.
            rtCol = New Collection
            Exit Try
        Finally
            If objReader IsNot Nothing Then
                objReader.Close()
            End If
        End Try
        Return rtCol
    End Function

    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception)
        Call SystemError(funcnm, ex, True)
    End Sub
    Private Sub SystemError(ByVal funcnm As String, ByVal ex As Exception, ByVal dsp As Boolean)
        Try
            ' Logs first and shows the box only when dsp is True. Errors while reporting are
            ' swallowed, so reporting never throws back into the caller.
            Call WriteTraceLog(funcnm, ex)
            If dsp Then
                MessageBox.Show("<System Error>" & vbCrLf & funcnm & "  " & vbCrLf & vbCrLf & ex.Message, clsMain.ProgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch oExcept As Exception
            Exit Try
        End Try
    End Sub

    Private Sub mnuWebPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWebPage.Click
        Try
            ' DoEvents lets the form repaint after the menu closes, before the default browser is
            ' started. A failed launch is ignored.
            Application.DoEvents()
            System.Diagnostics.Process.Start("http://www.webrecplay-home.example/")
        Catch oExcept As Exception
            Exit Try
        End Try
    End Sub

    Private Sub mnuVersion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVersion.Click
        Try
            Application.DoEvents()
            ' The version shown is the file version resource of the running assembly.
            Dim FVI As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetExecutingAssembly().Location)
            MessageBox.Show(clsMain.ProgTitle & " Ver." & FVI.FileVersion & vbCrLf & vbCrLf & "Copyright (C) 2010 RalroLin All Rights Reserved." & Space(3), clsMain.ProgTitle)
        Catch oExcept As Exception
            Exit Try
        End Try
    End Sub
End Class
