' Keeps the program's settings in one shared clsEnvF instance, Fields, and stores it as XML in
' Env\Env.xml under the application base directory. initialize only calls deserialize. deserialize
' reads the file into Fields. If the file or folder is missing, it writes the defaults through
' serialize, and if the file's VersionDate is older it stamps the current one and rewrites the
' file. serialize creates the folder if needed and overwrites the file. Both log failures through
' WriteTraceLog; serialize rethrows them wrapped, while deserialize logs read or parse errors and
' leaves Fields as it was.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Public Class clsEnv

    'フォルダ定義
    Const FLD_SETTINGS As String = "Env"
    Const FIL_SETTINGS As String = "Env.xml"


    '*************************************************
    '環境設定項目はここ！　環境設定アドイン項目修正箇所その１
    '*************************************************
    Public Class clsEnvF
        ''' <summary>
        ''' Public fields become XML elements. The initializers are the defaults written when no
        ''' file exists, and any element absent from an existing file keeps its initializer after
        ''' deserializing.
        ''' </summary>
        Public RecdLoopTimer As Integer = 1000 '記録処理用タイマー
        Public PlayLoopATimer As Integer = 300 '再生用タイマー間隔（通常時）
        Public PlayLoop1Timer As Integer = 300 '再生用タイマー間隔(最初のループ時)
        Public UrlToUrlTimer As Integer = 5000 'URLが変わりったときに次に移るまでのタイマー
        Public TimeoutTimer As Integer = 15000 'タイムアウトタイマー
        Public TimeoutTimerR As Integer = 1000 'タイムアウトタイマー記録用
        Public TimeoutTimerP As Integer = 5000 'タイムアウトタイマー再生用
        Public PlayLoopCount As Integer = 1 'シナリオの再生回数
        Public PlayFilePath As String = "Dat\Default.wrp"
        ''' <summary>
        ''' Stored as the text of a Boolean, so the XML holds "True" or "False" as a string.
        ''' </summary>
        Public MultiIe As String = CStr(False) 'マルチIEフラグ(Default)
        Public MsgEnt As String = CStr(False) '最終メッセージ標準出力
        Public EvaFlag As Boolean = False 'Evaフラグ
        Public EvaDate As String = ""             '評価開始日付
        Public License As String = "***KOHdaKKYDAJoaJDKHGeLKKanJJdjuSUKOHR***"

        ''' <summary>
        ''' deserialize compares this against VersionDateOrg; a file holding a smaller value is
        ''' rewritten with VersionDateOrg.
        ''' </summary>
        Public VersionDate As String = CStr(VersionDateOrg) 'バージョン識別用の日付

        ''' <summary>
        ''' Set to the clock when the object is constructed; a value present in the file replaces it
        ''' on deserialize.
        ''' </summary>
        Public VersionDate2 As String = Now.ToString("yyyyMMddHHmmss")  'バージョン識別用の日付
    End Class
    Private Const VersionDateOrg As Long = 20100403000001
    ''' <summary>
    ''' deserialize replaces this instance as a whole, so code should read clsEnv.Fields again
    ''' rather than keep an earlier reference.
    ''' </summary>
    Public Shared Fields As New clsEnvF

    Public Shared Sub initialize()
        ' environment variables.
        Call deserialize()
    End Sub

    Public Shared Sub serialize()
        Dim sAppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sXmlPath As String = sAppPath & FLD_SETTINGS & "\" & FIL_SETTINGS
        Dim sMsg As String

        Try
            ' シリアライザを作成する
            If IO.Directory.Exists(sAppPath & FLD_SETTINGS) = False Then
                IO.Directory.CreateDirectory(sAppPath & FLD_SETTINGS)
            End If
            ' False overwrites rather than appends; Encoding.Default must match the StreamReader
            ' in deserialize.
            Dim sw As New StreamWriter(sXmlPath, False, System.Text.Encoding.Default)
            Try
                Dim xs As New  _
                    XmlSerializer(GetType(clsEnvF))
                xs.Serialize(sw, Fields)
            Catch ex As Exception
                sMsg = "環境設定ファイル(" & sXmlPath & ")の書き込みに失敗しました。"
                Call WriteTraceLog("Serialize Error:" & sMsg, Nothing)
                Call WriteTraceLog("Serialize Error:" & ex.Message, Nothing)
                Throw New Exception(sMsg, ex)
            Finally
                ' Closing in Finally flushes and releases the file even when Serialize fails.
                sw.Close()
            End Try
        Catch ex As Exception
            sMsg = "環境設定ファイル(" & sXmlPath & ")の書き込みに失敗しました。"
            Call WriteTraceLog("Serialize Error:" & sMsg, Nothing)
            Call WriteTraceLog("Serialize Error:" & ex.Message, Nothing)
            Throw New Exception(sMsg, ex)
        End Try
    End Sub

    Public Shared Sub deserialize()
        Dim sAppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sXmlPath As String = sAppPath & FLD_SETTINGS & "\" & FIL_SETTINGS
        Dim sMsg As String


        Try
            ' シリアライザを作成する
            Dim sr As New StreamReader(sXmlPath, System.Text.Encoding.Default)
            Try
                Dim xs As New XmlSerializer(GetType(clsEnvF))
                ' Deserialize returns Object, which is assigned here by implicit conversion. If it
                ' throws, Fields keeps its previous instance.
                Fields = xs.Deserialize(sr)
            Catch ex As Exception
                sMsg = "環境設定ファイル(" & sXmlPath & ")の読み込みに失敗しました。"
                Call WriteTraceLog("Deserialize Error:" & sMsg, Nothing)
                Call WriteTraceLog("Deserialize Error:" & ex.Message, Nothing)
                Throw New Exception(sMsg, ex)
            Finally
                sr.Close()
            End Try
            'バージョンが古ければファイルを再生成する。
            If Fields.VersionDate < VersionDateOrg Then
                Fields.VersionDate = VersionDateOrg
                Call serialize()
            End If

        Catch ex As FileNotFoundException
            'ファイルが無い場合はデフォルトを書き込む
            Call serialize()
            ' Reached when the StreamReader cannot find the file; defaults are written first, and
            ' a write failure propagates to the caller.
            sMsg = "環境設定ファイル(" & sXmlPath & ")を作成しました。"
            Call WriteTraceLog("Deserialize Info:" & sMsg, Nothing)

        Catch ex As DirectoryNotFoundException
            'フォルダが無い場合はデフォルトを書き込む
            Call serialize()
            ' Same recovery when the Env folder is missing; serialize creates the folder.
            sMsg = "環境設定ファイル(" & sXmlPath & ")を作成しました。"
            Call WriteTraceLog("Deserialize Info:" & sMsg, Nothing)

        Catch ex As Exception
            ' Parse and other read errors are logged but not rethrown, so startup continues with
            ' the current Fields.
            sMsg = "環境設定ファイル(" & sXmlPath & ")の読み込みに失敗しました。"
            Call WriteTraceLog("Deserialize Error:" & sMsg, Nothing)
            Call WriteTraceLog("Deserialize Error:" & ex.Message, Nothing)
        End Try
    End Sub


End Class
