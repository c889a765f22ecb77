''' <summary>The jobs of the main window at start: settings, language, connection test, licence.</summary>
Public Class AdminStartTests
    Inherits AdminTestBase

    <Fact>
    Public Sub MainWindowLoadsTheSettingsInTheirLanguage()
        Dim s As New Settings
        ' LANGUAGE "0" selects German labels and menu checks.
        s.SaveSetting("LANGUAGE", "0")
        ' The names in SETTINGS are split at ";" and listed in their stored order.
        s.SaveSetting("SETTINGS", "Rechnungen;Verträge")
        Dim main = ShowMain()
        Assert.Equal({"Rechnungen", "Verträge"}, main._Configs.Items.Cast(Of String).ToArray())
        Assert.Equal("Verbindung testen", main._ButtonTest.Text)
        Assert.True(main.DeutschToolStripMenuItem.Checked)
    End Sub

    <Fact>
    Public Sub FirstStartCreatesAnEmptySettingsFile()
        ' Nothing was written beforehand, so the main window itself must create the file, and with
        ' no names stored the list stays empty.
        Dim main = ShowMain()
        Assert.True(File.Exists(ConfigFile))
        Assert.Empty(main._Configs.Items)
    End Sub

    <Theory>
    <InlineData("admin", "admin", "dwserver", "Connected to DocuWare successfully")>
    <InlineData("admin", "", "dwserver", "Enter your DocuWare username and password or activate the windows authentication")>
    <InlineData("admin", "wrong", "dwserver", "Logon failed: the user name or the password is incorrect.")>
    Public Sub TestConnectionReportsTheServersAnswer(user As String, password As String, server As String, message As String)
        Dim s As New Settings
        ' English is chosen so that each server answer can be compared with its English text.
        s.SaveSetting("LANGUAGE", "1")
        Dim main = ShowMain()
        main._DWServer.Text = server
        main._DWOrg.Text = "Telmevio"
        main._UseWinAuth.Checked = False
        main._User.Text = user
        main._Pass.Text = password
        ' Each case raises exactly one message box, and Drive answers it OK.
        Assert.Equal({message}, Drive(Sub() main._ButtonTest.PerformClick()))
    End Sub

    <Fact>
    Public Sub LicenceManagementShowsThatNoLicenceIsValid()
        Dim s As New Settings
        s.SaveSetting("LANGUAGE", "1")
        s.SaveSetting("ORGANISATION", "Telmevio")
        ' The licence string is stored encrypted, the same way the program reads it back, and it
        ' still fails the check.
        s.SaveSetting("LICSTRING", mCrypt.QuickEncrypt("TELMEVIOTELMEVIOARCHIVEXPLORER"))
        Dim main = ShowMain()
        main.LizenzverwaltungToolStripMenuItem.PerformClick()
        Assert.Equal("No valid licence", main._LicStatus.Text)
    End Sub
End Class
