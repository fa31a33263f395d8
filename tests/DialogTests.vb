''' <summary>Play Setting and License Key (dialogs issue).</summary>
Public Class DialogTests

    <Fact>
    Public Sub PlaySettingWritesTheValuesAndRefusesLetters()
        Dim file As String = Path.Combine(WebRecPlay.clsMain.AppPath, "Env", "Env.xml")
        OnUi(Sub()
                 MainForm()
                 ' The dialog is shown so that its text boxes and OK handler behave as in use. A
                 ' letter in TimeoutTimer makes OK name that field and save nothing, so
                 ' PlayLoopCount stays at the 1 held before.
                 Using dlg As New WebRecPlay.frmEnv
                     dlg.Show()
                     dlg.txtPlayLoopCount.Text = "3"
                     dlg.txtPlayFilePath.Text = "Dat\other.wrp"
                     dlg.txtTimeoutTimer.Text = "abc"
                     Dim said As String = Answering(Sub() CallPrivate(dlg, "btnOK_Click", Nothing, EventArgs.Empty))
                     Assert.Contains("TimeoutTimer", said)
                     Assert.Equal(1, WebRecPlay.clsEnv.Fields.PlayLoopCount)
                     ' With a number in TimeoutTimer, OK sets DialogResult to OK and writes
                     ' Env.xml. There both the loop count and the relative play path appear as
                     ' typed.
                     dlg.txtTimeoutTimer.Text = "15000"
                     CallPrivate(dlg, "btnOK_Click", Nothing, EventArgs.Empty)
                     Assert.Equal(DialogResult.OK, dlg.DialogResult)
                 End Using
                 Dim xml As String = IO.File.ReadAllText(file)
                 Assert.Contains("<PlayLoopCount>3</PlayLoopCount>", xml)
                 Assert.Contains("<PlayFilePath>Dat\other.wrp</PlayFilePath>", xml)
                 ' Serializing a new clsEnvF puts default settings back in Env.xml for the tests
                 ' that follow.
                 WebRecPlay.clsEnv.Fields = New WebRecPlay.clsEnv.clsEnvF
                 WebRecPlay.clsEnv.serialize()
             End Sub)
    End Sub

    <Fact>
    Public Sub LicenseKeyRefusesAWrongKeyAndKeepsLicenseDat()
        Dim file As String = Path.Combine(WebRecPlay.clsMain.AppPath, "License.dat")
        ' The bytes of License.dat are taken before the attempt, so the test can show a refused
        ' key leaves the file unchanged byte for byte. It also shows blnLicenseOK on the main form
        ' stays False.
        Dim before() As Byte = IO.File.ReadAllBytes(file)
        OnUi(Sub()
                 Dim frm As WebRecPlay.frmMain = MainForm()
                 Using dlg As New WebRecPlay.frmLicense
                     dlg.Show()
                     dlg.txtKey.Text = "WRONG-KEY"
                     Dim said As String = Answering(Sub() CallPrivate(dlg, "btnOK_Click", Nothing, EventArgs.Empty))
                     Assert.Contains("not valid", said)
                     Assert.NotEqual(DialogResult.OK, dlg.DialogResult)
                 End Using
                 Assert.False(frm.blnLicenseOK)
             End Sub)
        Assert.Equal(before, IO.File.ReadAllBytes(file))
    End Sub
End Class
