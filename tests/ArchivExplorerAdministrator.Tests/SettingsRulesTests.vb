''' <summary>The rules the jobs rest on: the settings file and the server address.</summary>
Public Class SettingsRulesTests
    Inherits AdminTestBase

    <Fact>
    Public Sub SettingsKeepSectionsApartAndTakeKeysWithQuotes()
        Dim s As New Settings
        ' A key containing both quote kinds is kept apart in each section. A second Settings
        ' object below re-reads the values from the file.
        s.SaveSetting("a""b'c", "1", "Config1")
        s.SaveSetting("a""b'c", "2", "Config2")
        ' An empty section name stores in General, and the second save overwrites the first, so
        ' "4" is read back.
        s.SaveSetting("plain", "3", "")
        s.SaveSetting("plain", "4", "")
        Dim reread As New Settings
        Assert.Equal("1", reread.GetSetting("a""b'c", "Config1"))
        Assert.Equal("2", reread.GetSetting("a""b'c", "Config2"))
        Assert.Equal("4", reread.GetSetting("plain", "General"))
        ' A missing key yields an empty string, not an error.
        Assert.Equal("", reread.GetSetting("missing", "Config1"))
    End Sub

    <Theory>
    <InlineData("dwserver", "http://dwserver/DocuWare/Platform/")>
    <InlineData("https://dwserver:8443/any/path", "https://dwserver:8443/DocuWare/Platform/")>
    <InlineData("dwserver:8080", "http://dwserver:8080/DocuWare/Platform/")>
    <InlineData("http://dwserver/DocuWare/Platform/", "http://dwserver/DocuWare/Platform/")>
    Public Sub BuildPlatformUriPointsAtThePlatform(server As String, expected As String)
        Assert.Equal(expected, ShowMain().BuildPlatformUri(server).ToString())
    End Sub
End Class
