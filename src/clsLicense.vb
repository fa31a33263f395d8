' Decides whether the program may run, based on one line read from License.dat (Shift-JIS) in the
' base directory. LicCheck decrypts a key prefixed with "***" through clsCriptDes3 and accepts
' Licensekey1 & Licensekey2 outright. Otherwise the key must equal clsEnv.Fields.EvaDate and fall
' inside the evaluation window. The first time DefLicensekey is found with no EvaDate, SetLicEva
' records now as the start, both encrypted in License.dat and in the settings through
' clsEnv.serialize. clsEnv.Fields must therefore be loaded before LicCheck runs.
Imports Microsoft.VisualBasic

Public Class clsLicense
    Public Shared KeyNo As Integer = 1003
    Public Shared Licensekey1 = "WebRecPlay"
    Public Shared LicenseDummy1 = "WebRecPlay" & "#" & "200908011222"
    Public Shared LicenseDummy2 = "1122331222" & "#" & "RalroLin"
    Public Shared Licensekey2 = "@" & "RalroLin" & "#" & KeyNo & "@@"
    Public Shared LicenseDummy3 = "RalroLin" & "#" & "200908011222"
    Public Const DefLicensekey As String = "20090921112233"
    Public Const EvaDays As Integer = 15         '評価期間の日数
    Public Const EvaDays2 As Integer = 10         '警告開始日数
    Public Shared Licensekey As String = ""
    ''' <summary>
    ''' Set only by LicCheck and never cleared here.
    ''' </summary>
    Public Shared EvaWarning As Boolean = False  '警告が必要かどうかのフラグ

    Public Shared Function LicCheck() As Boolean
        Dim cName As String
        Dim PName As String
        Dim rtn As Boolean = True
        Dim sTrace As System.Diagnostics.StackTrace
        sTrace = New System.Diagnostics.StackTrace(False)
        cName = sTrace.GetFrame(0).GetMethod().ReflectedType.FullName
        PName = sTrace.GetFrame(0).GetMethod().Name

        Try
            Dim sAppPath As String = AppDomain.CurrentDomain.BaseDirectory

            Dim sr As System.IO.StreamReader = Nothing
            Try
                sr = New System.IO.StreamReader(sAppPath & "License.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
                ' A missing or unreadable file is ignored, so Licensekey keeps its previous value
                ' (initially empty), which then fails every check below.
                Licensekey = sr.ReadLine
            Catch ex As Exception

            Finally
                If Not (sr Is Nothing) Then
                    sr.Close()
                End If
            End Try
            Dim OpenKey As String = Licensekey
            ' Decryption applies only when "***" starts the key and at least one character follows
            ' it.
            If OpenKey.IndexOf("***") = 0 And OpenKey.Length > 3 Then
                OpenKey = OpenKey.Substring(3)
                OpenKey = clsCriptDes3.CryptDesStrs(OpenKey, False, "20050530")
            End If

            If OpenKey = Licensekey1 & Licensekey2 Then
                rtn = True
                ' Exit Try skips the evaluation checks and returns True.
                Exit Try
            End If
            If clsEnv.Fields.EvaDate = "" And OpenKey = DefLicensekey Then
                OpenKey = SetLicEva()
            End If
            If OpenKey = clsEnv.Fields.EvaDate Then
                If IsDate(OpenKey) Then
                    ' Accepts start ≤ now ≤ start + 15 days. With a start on the 1st, now on the
                    ' 13th gives a warning because the 3rd is later than the 1st, and now on the
                    ' 17th gives expiry because the 2nd is later than the 1st.
                    If DateTime.Now >= CDate(OpenKey) And DateTime.Now.AddDays(-EvaDays) <= CDate(OpenKey) Then
                        If DateTime.Now.AddDays(-EvaDays2) > CDate(OpenKey) Then
                            EvaWarning = True
                        End If
                        rtn = True
                    Else
                        rtn = False
                    End If
                Else
                    rtn = False
                End If
            Else
                rtn = False
            End If

        Catch ex As Exception
            ' Any unexpected error is logged and denies the license.
            WriteTraceLog(cName & "." & PName, ex)
            rtn = False
        End Try

        Return rtn
    End Function

    '有効期間設定関数
    Public Shared Function SetLicEva(Optional ByVal clear As Boolean = False) As String
        Dim rtn As String
        Try
            Dim sAppPath As String = AppDomain.CurrentDomain.BaseDirectory

            ' This format is what LicCheck later tests with IsDate and CDate.
            rtn = Now.ToString("yyyy/MM/dd HH:mm:ss")
            Licensekey = "***" & clsCriptDes3.CryptDesStrs(rtn, True, "20050530")
            Dim sw As System.IO.StreamWriter = Nothing
            Try
                ' A write failure is ignored, but EvaDate is still saved below.
                sw = New System.IO.StreamWriter(sAppPath & "License.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                sw.WriteLine(Licensekey)
            Catch ex As Exception

            Finally
                If Not (sw Is Nothing) Then
                    sw.Close()
                End If
            End Try

            clsEnv.Fields.EvaDate = rtn
            clsEnv.Fields.EvaFlag = True
            clsEnv.serialize()
        Catch ex As Exception
            Throw ex
        End Try

        Return rtn
    End Function

End Class
