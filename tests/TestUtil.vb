Imports System.Reflection
Imports System.Threading
Imports System.Collections.Concurrent

''' <summary>
''' Test helpers. Every test that uses forms runs on one UI thread, since Mono's message queues and
''' My.Forms are per thread. The program's private members are reached by reflection.
''' </summary>
Public Module TestUtil
    Private ReadOnly UiQueue As New BlockingCollection(Of Action)
    Private UiThread As Thread
    Private Const AnyMember As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>Runs body on the UI thread and rethrows its failure here.</summary>
    Public Sub OnUi(ByVal body As Action)
        SyncLock UiQueue
            If UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each a As Action In UiQueue.GetConsumingEnumerable()
                                              a()
                                          Next
                                      End Sub)
                UiThread.IsBackground = True
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.Start()
            End If
        End SyncLock
        Dim err As Exception = Nothing
        Using done As New ManualResetEvent(False)
            UiQueue.Add(Sub()
                            Try
                                body()
                            Catch ex As Exception
                                err = ex
                            End Try
                            done.Set()
                        End Sub)
            done.WaitOne()
        End Using
        If err IsNot Nothing Then Throw New Exception(err.Message, err)
    End Sub

    ''' <summary>Lets timers and posted work run on the UI thread until cond holds or ms pass.</summary>
    Public Function PumpUntil(ByVal cond As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim limit As Date = Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            If cond() Then Return True
            Thread.Sleep(20)
        Loop While Now < limit
        Return False
    End Function

    Public Sub Pump(ByVal ms As Integer)
        PumpUntil(Function() False, ms)
    End Sub

    ''' <summary>The program's own frmMain (its My.Forms default instance on the UI thread), loaded.</summary>
    Public Function MainForm() As WebRecPlay.frmMain
        Dim asm As Assembly = GetType(WebRecPlay.frmMain).Assembly
        Dim forms As Object = asm.GetType("WebRecPlay.My.MyProject").GetProperty("Forms", AnyMember).GetValue(Nothing)
        Dim frm As WebRecPlay.frmMain = forms.GetType().GetProperty("frmMain", AnyMember).GetValue(forms)
        If Not frm.Visible Then
            frm.Show()
            ' Load took the test runner's command line for an unattended play: undo that before it starts.
            CType(GetPrivate(frm, "_tmrBat"), System.Windows.Forms.Timer).Enabled = False
            SetPrivate(frm, "PlayBatchMod", False)
            WebRecPlay.clsEnv.initialize()
        End If
        Return frm
    End Function

    Public Function CallPrivate(ByVal obj As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return obj.GetType().InvokeMember(name, BindingFlags.InvokeMethod Or AnyMember, Nothing, obj, args)
    End Function

    Public Function GetPrivate(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType().GetField(name, AnyMember).GetValue(obj)
    End Function

    Public Sub SetPrivate(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        obj.GetType().GetField(name, AnyMember).SetValue(obj, value)
    End Sub

    ''' <summary>
    ''' Runs body while a timer closes each modal dialog it opens (as Cancel) and returns the texts
    ''' the dialogs showed.
    ''' </summary>
    Public Function Answering(ByVal body As Action) As String
        Dim seen As New System.Text.StringBuilder
        Using t As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       If f.Modal Then
                                           seen.Append(f.Text).Append("|")
                                           For Each fi As FieldInfo In f.GetType().GetFields(AnyMember)
                                               If fi.FieldType Is GetType(String) Then seen.Append(fi.GetValue(f)).Append("|")
                                           Next
                                           f.DialogResult = DialogResult.Cancel
                                           f.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            body()
        End Using
        Return seen.ToString()
    End Function

    ''' <summary>The repository's folder (tests run from tests/bin/Debug/net48).</summary>
    Public Function RepoDir() As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    End Function

    ''' <summary>
    ''' A fresh install in a new folder: the built program with the shipped License.dat, no settings,
    ''' data, log or licence state.
    ''' </summary>
    Public Function FreshInstall() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wrp" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Path.GetFileName(f) <> "Trace.log" Then File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(RepoDir(), "src", "License.dat"), Path.Combine(dir, "License.dat"), True)
        Return dir
    End Function

    ''' <summary>Starts the program as a user does (mono WebRecPlay.exe args) in dir.</summary>
    Public Function StartProgram(ByVal dir As String, ByVal args As String) As Process
        Dim psi As New ProcessStartInfo("mono", "WebRecPlay.exe " & args)
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Writes Env\Env.xml in dir with the given settings; the others keep their defaults (clsEnvF's
    ''' initial values fill what the file lacks).
    ''' </summary>
    Public Sub WriteSettings(ByVal dir As String, ByVal ParamArray nameValues() As String)
        Dim xml As String = "<?xml version=""1.0""?><clsEnvF>"
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            xml &= "<" & nameValues(i) & ">" & System.Security.SecurityElement.Escape(nameValues(i + 1)) & "</" & nameValues(i) & ">"
        Next
        Directory.CreateDirectory(Path.Combine(dir, "Env"))
        File.WriteAllText(Path.Combine(dir, "Env", "Env.xml"), xml & "<VersionDate>20100403000001</VersionDate></clsEnvF>")
    End Sub

    ''' <summary>A record file row (14 fields) as RecSave writes it: field 8 encrypted.</summary>
    Public Function Row(ByVal cmd As String, ByVal title As String, ByVal url As String, Optional ByVal frm As String = "",
                        Optional ByVal tag As String = "", Optional ByVal typ As String = "", Optional ByVal name As String = "",
                        Optional ByVal value As String = "", Optional ByVal chk As String = "", Optional ByVal html As String = "",
                        Optional ByVal text As String = "", Optional ByVal target As String = "") As String
        Return String.Join(vbTab, New String() {"2026/12/16 10:00:00", cmd, title, url, frm, tag, typ, name,
            WebRecPlay.clsCriptDes3.CryptDesStrs(value, True, "20050530"), chk, html, text, target, ""})
    End Function
End Module
