' Keeps string settings in an XML file in the user's application-data folder, grouped under
' section elements inside appSettings. The constructor builds the file path, creates the folder
' and an empty configuration skeleton when missing, then calls InitSettings. GetSetting and
' SaveSetting reload the whole file on every call, so there is no in-memory state beyond the path.
' SaveSetting writes the full document back after each change. Keys reach the XPath queries only
' through XPathLiteral, so quotes in a key cannot break the query.
Option Explicit On
Option Strict On
Public Class Settings

    Private configFileName As String

    Public Sub New()
        InitializeConfigFile()
    End Sub

    Private Sub InitializeConfigFile()
        ' Pfaddaten zusammenstellen und Werte klären
        Dim configPath As New System.Text.StringBuilder
        configPath.Append(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        configPath.Append("\")
        configPath.Append("ArchivExplorer")
        If Not IO.Directory.Exists(configPath.ToString) Then
            IO.Directory.CreateDirectory(configPath.ToString)
        End If

        configPath.Append("\")
        configPath.Append("ArchivExplorer.config")
        configFileName = configPath.ToString

        ' An existing file is left untouched; the skeleton is only written when no file is there
        ' yet.
        If Not IO.File.Exists(configFileName) Then
            ' Neue Konfigurationsdatei erzeugen
            Dim FileWriter As New System.IO.StreamWriter(System.IO.File.Open(configFileName, System.IO.FileMode.Create))
            FileWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            FileWriter.WriteLine("<configuration>")
            FileWriter.WriteLine("  <appSettings>")
            FileWriter.WriteLine("  </appSettings>")
            FileWriter.WriteLine("</configuration>")
            FileWriter.Close()
        End If

        ' Runs after the file is known to exist, so later reads can load it.
        InitSettings()
    End Sub

    Public Function GetSetting(ByVal key As String, Optional ByVal config As String = "General") As String
        Dim xmlDocument As New Xml.XmlDocument

        ' An empty section name is treated like an omitted one and falls back to "General".
        If config = "" Then
            config = "General"
        End If

        xmlDocument.Load(configFileName)

        Dim settingNode As Xml.XmlNode
        settingNode = xmlDocument.DocumentElement.SelectSingleNode("/configuration/appSettings/" & config & "/setting[@name=" & XPathLiteral(key) & "]")
        If settingNode IsNot Nothing Then
            ' A missing key yields an empty string, so an absent setting and one saved as "" read
            ' back the same.
            Return settingNode.Attributes.GetNamedItem("value").Value
        Else
            Return ""
        End If
    End Function

    Public Sub SaveSetting(ByVal key As String, ByVal value As String, Optional ByVal config As String = "General")
        Dim xmlDocument As New Xml.XmlDocument

        If config = "" Then
            config = "General"
        End If

        xmlDocument.Load(configFileName)

        Dim xmlElement As Xml.XmlElement
        xmlElement = CType(xmlDocument.DocumentElement.SelectSingleNode("/configuration/appSettings/" & config & "/setting[@name=" & XPathLiteral(key) & "]"), Xml.XmlElement)

        If xmlElement IsNot Nothing Then
            xmlElement.Attributes.GetNamedItem("value").Value = value
        Else
            ' For an unknown key, a new setting element is built and then attached, creating
            ' appSettings and the section element first if either is missing.
            xmlElement = xmlDocument.CreateElement("setting")
            xmlElement.SetAttribute("name", key)
            xmlElement.SetAttribute("value", value)

            Dim node = xmlDocument.DocumentElement.SelectSingleNode("/configuration/appSettings/" & config)
            If node IsNot Nothing Then
                node.AppendChild(xmlElement)
            Else
                Try
                    node = xmlDocument.DocumentElement.SelectSingleNode("/configuration")
                    If node.SelectSingleNode("appSettings") Is Nothing Then node.AppendChild(xmlDocument.CreateElement("appSettings"))
                    node = xmlDocument.DocumentElement.SelectSingleNode("/configuration/appSettings")
                    node.AppendChild(xmlDocument.CreateElement(config))
                    node = xmlDocument.DocumentElement.SelectSingleNode("/configuration/appSettings/" & config)
                    node.AppendChild(xmlElement)
                Catch ex As Exception
                    ' Any failure while building the path is wrapped, for example when the
                    ' document root is not a configuration element.
                    Throw New Exception("Could not set value", ex)
                End Try
            End If
        End If

        xmlDocument.Save(configFileName)
    End Sub

    Public Sub InitSettings()
    End Sub

    ''' <summary>
    ''' Picks a quoting that XPath can parse. For example, say "hi" becomes 'say "hi"', and a"b'c,
    ''' which holds both quote kinds, becomes concat("a", '"', "b'c").
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal text As String) As String
        If text Is Nothing Then text = ""
        If Not text.Contains("""") Then Return """" & text & """"
        If Not text.Contains("'") Then Return "'" & text & "'"
        Return "concat(""" & text.Replace("""", """, '""', """) & """)"
    End Function
End Class
