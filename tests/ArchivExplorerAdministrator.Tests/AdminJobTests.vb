Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Win32

''' <summary>The configuration jobs of the admin tool, driven through fMain and fDetails as a user would.</summary>
Public Class AdminJobTests
    Inherits AdminTestBase

    ''' <summary>
    ''' This is the GUID that the fixture gives the Invoices configuration. The saved-key checks
    ''' compare against it.
    ''' </summary>
    Private Const Invoices As String = "5d6e7f80-0000-4000-8000-000000000011"

    ''' <summary>Writes one configuration named Invoices as the admin tool saves it.</summary>
    Private Function WithInvoices(Optional turbo As Boolean = False) As Settings
        ' Connected writes the demo server connection and returns the Settings, so the
        ' configuration keys land in the same file.
        Dim s = Connected()
        ' SETTINGS lists the configuration names. A second name would be joined with ";", as the
        ' closing test shows.
        s.SaveSetting("SETTINGS", "Invoices")
        ' ConfigurationNames maps each display name to its section, here Config1, where all of its
        ' keys live.
        s.SaveSetting("Invoices", "Config1", "ConfigurationNames")
        ' Each pair is a key and a value. TURBOMODE and EXTENSIONFIELD are the only ones that
        ' depend on turbo: "True" with "EXT" when turbo is set, or "False" with an empty field.
        For Each kv In {({"GUID", Invoices}), ({"TREE", "COMPANY,DOCTYPE"}), ({"COLUMNS", "AMOUNT"}), ({"COLUMNSTEXT", "Betrag"}), ({"COLUMNFORMATS", "Decimal"}),
                        ({"FILENAME", "DOCNO"}), ({"DIALOGID", "a1b2c3d4-1000-4000-8000-000000000011"}), ({"DIALOGIDSEARCH", "a1b2c3d4-1001-4000-8000-000000000011"}),
                        ({"DIALOGIDI", "a1b2c3d4-2000-4000-8000-000000000011"}), ({"DIALOGIDS", "a1b2c3d4-3000-4000-8000-000000000011"}), ({"FOLDERSASINDEX", "True"}),
                        ({"DEFAULTCLICK", "1"}), ({"PROPERTYCREATIONDATE", "DOCDATE"}), ({"TURBOMODE", turbo.ToString()}), ({"EXTENSIONFIELD", If(turbo, "EXT", "")})}
            s.SaveSetting(kv(0), kv(1), "Config1")
        Next
        Return s
    End Function

    Private Shared Sub Pick(d As fDetails, field As String)
        ' Fields are picked by their display name in the archive field list. The add, column and
        ' file-name buttons then act on that selection.
        d._ArchivFields.SelectedItem = field
    End Sub

    Private Shared Function Trimmed(items As IEnumerable) As String()
        ' List entries are trimmed before comparing, so any padding the editor adds to list items
        ' does not break the assertions.
        Return items.Cast(Of Object).Select(Function(i) i.ToString().Trim()).ToArray()
    End Function

    <Fact>
    Public Sub AddedConfigurationIsSavedWithTheKeysTheExtensionReads()
        Connected()
        Dim main = ShowMain()
        ' Drive hands the editor that ButtonAdd opens to the handler, and any message boxes it
        ' raises are answered OK.
        Drive(Sub() main._ButtonAdd.PerformClick(),
              Sub(f)
                  Dim d = DirectCast(f, fDetails)
                  d._Archiv.SelectedItem = "Verträge"
                  d._ButtonSelect.PerformClick()
                  d._Archiv.SelectedItem = "Rechnungen"
                  d._ButtonSelect.PerformClick()
                  ' After a second cabinet is selected, the hidden GUID list and the visible
                  ' search dialog names must still have the same number of entries.
                  Assert.Equal(d._SearchDialogGUID.Items.Count, d._SearchDialogs.Items.Count)
                  d._Name.Text = "Invoices"
                  ' The display names are saved as field names: Firma and Dokumentart become TREE
                  ' "COMPANY,DOCTYPE", Betrag becomes COLUMNS AMOUNT with text Betrag and format
                  ' Decimal, and Belegnummer becomes FILENAME DOCNO.
                  Pick(d, "Firma") : d._ButtonAdd.PerformClick()
                  Pick(d, "Dokumentart") : d._ButtonAdd.PerformClick()
                  Pick(d, "Betrag") : d._ButtonAddCol.PerformClick()
                  Pick(d, "Belegnummer") : d._ButtonFileName.PerformClick()
                  d._Dialogs.SelectedIndex = 0
                  ' Search dialog index 1 is saved as DIALOGIDSEARCH with the 1001 GUID. The edit
                  ' test reads the same GUID back as Schnellsuche.
                  d._SearchDialogs.SelectedIndex = 1
                  d._IDialogs.SelectedIndex = 0
                  d._SDialogs.SelectedIndex = 0
                  d._NewFolderPerm.Checked = True
                  ' The combo index is not saved as it stands: index 2 is stored as DEFAULTCLICK
                  ' "1", and on editing "1" restores index 2.
                  d._defaultClick.SelectedIndex = 2
                  d._PropCreate.SelectedItem = "Belegdatum"
                  d._ButtonSave.PerformClick()
              End Sub)
        ' Saving the editor only changes the list in the main window. The file is written by the
        ' Save menu item below.
        Assert.Equal({"Invoices"}, main._Configs.Items.Cast(Of String).ToArray())
        ' The first message box the save raises is answered No, and the success report must be the
        ' last text.
        Dim texts = Drive(Sub() main.SpeichernToolStripMenuItem.PerformClick(), answers:={DialogResult.No})
        Assert.Equal("The configuration was saved successfully", texts.Last())
        Dim s As New Settings
        Assert.Equal("Invoices", s.GetSetting("SETTINGS"))
        Assert.Equal("Config1", s.GetSetting("Invoices", "ConfigurationNames"))
        ' The expected pairs are the fixture's pairs without TURBOMODE and EXTENSIONFIELD, so the
        ' added configuration must reproduce what WithInvoices writes.
        For Each kv In {({"GUID", Invoices}), ({"TREE", "COMPANY,DOCTYPE"}), ({"COLUMNS", "AMOUNT"}), ({"COLUMNSTEXT", "Betrag"}), ({"COLUMNFORMATS", "Decimal"}),
                        ({"FILENAME", "DOCNO"}), ({"DIALOGID", "a1b2c3d4-1000-4000-8000-000000000011"}), ({"DIALOGIDSEARCH", "a1b2c3d4-1001-4000-8000-000000000011"}),
                        ({"DIALOGIDI", "a1b2c3d4-2000-4000-8000-000000000011"}), ({"DIALOGIDS", "a1b2c3d4-3000-4000-8000-000000000011"}), ({"FOLDERSASINDEX", "True"}),
                        ({"DEFAULTCLICK", "1"}), ({"PROPERTYCREATIONDATE", "DOCDATE"})}
            Assert.Equal(kv(1), s.GetSetting(kv(0), "Config1"))
        Next
    End Sub

    <Fact>
    Public Sub EditRestoresTheSavedValuesAndCancelKeepsThem()
        WithInvoices()
        Dim main = ShowMain()
        main._Configs.SelectedItem = "Invoices"
        Drive(Sub() main._ButtonConfig.PerformClick(),
              Sub(f)
                  Dim d = DirectCast(f, fDetails)
                  ' Editing maps the saved field names back to display names, so the tree shows
                  ' Firma and Dokumentart, not COMPANY and DOCTYPE.
                  Assert.Equal({"Firma", "Dokumentart"}, Trimmed(d._Treeview.Items))
                  Assert.Equal({"Betrag"}, Trimmed(d._ColumnView.Items))
                  Assert.Equal("Belegnummer", d._FileName.Text)
                  Assert.Equal("Schnellsuche", d._SearchDialogs.Text)
                  Assert.Equal("Ergebnisliste (Standard)", d._IDialogs.Text)
                  Assert.True(d._NewFolderPerm.Checked)
                  Assert.Equal(2, d._defaultClick.SelectedIndex)
                  Assert.Equal("Belegdatum", d._PropCreate.Text)
                  ' Renaming replaces the entry in the main list rather than adding a second one.
                  d._Name.Text = "Renamed"
                  d._ButtonSave.PerformClick()
              End Sub)
        Assert.Equal({"Renamed"}, main._Configs.Items.Cast(Of String).ToArray())
        main._Configs.SelectedItem = "Renamed"
        Drive(Sub() main._ButtonConfig.PerformClick(),
              Sub(f)
                  Dim d = DirectCast(f, fDetails)
                  ' This change is discarded by Cancel, so the name saved before stays in the
                  ' list.
                  d._Name.Text = "Thrown away"
                  d._ButtonCancel.PerformClick()
              End Sub)
        Assert.Equal({"Renamed"}, main._Configs.Items.Cast(Of String).ToArray())
    End Sub

    <Theory>
    <InlineData("1", "Copy of Invoices")>
    <InlineData("0", "Kopie von Invoices")>
    Public Sub CtrlEditCopiesAndDeleteRemovesAfterConfirmation(language As String, copyName As String)
        ' WithInvoices returns its Settings so that LANGUAGE can overwrite the "1" that Connected
        ' wrote. The expected copy name follows the language: "1" gives "Copy of", "0" gives
        ' "Kopie von".
        WithInvoices().SaveSetting("LANGUAGE", language)
        Dim main = ShowMain()
        main._Configs.SelectedItem = "Invoices"
        ' fMain_KeyDown is private, so it is called by reflection with Control held. The config
        ' button then copies the selection instead of editing it.
        Dim keyEvent = GetType(fMain).GetMethod("fMain_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        keyEvent.Invoke(main, {main, New KeyEventArgs(Keys.Control)})
        ' This click runs without Drive, so copying must open no modal window, or the test would
        ' hang.
        main._ButtonConfig.PerformClick()
        Assert.Equal({"Invoices", copyName}, main._Configs.Items.Cast(Of String).ToArray())
        main._Configs.SelectedItem = copyName
        ' Deleting must raise exactly one message box, the confirmation, and answering Yes removes
        ' the copy.
        Assert.Single(Drive(Sub() main._ButtonDel.PerformClick(), answers:={DialogResult.Yes}))
        Assert.Equal({"Invoices"}, main._Configs.Items.Cast(Of String).ToArray())
    End Sub

    <Fact>
    Public Sub EditorThatCannotLoadClosesAndKeepsTheConfiguration()
        WithInvoices()
        Dim main = ShowMain()
        ' Removing the server copy leaves the stored connection with nothing to reach.
        Directory.Delete(Path.Combine(ServerRoot, "dwserver"), True)
        main._Configs.SelectedItem = "Invoices"
        ' Without a connection the editor does not open.
        Dim texts = Drive(Sub() main._ButtonConfig.PerformClick(), Sub(f) Assert.Fail("opened " & f.Name))
        ' The handler fails if any window opens, and the connection error text must not appear
        ' either, so the editor is turned away before it connects.
        Assert.DoesNotContain(texts, Function(t) t.StartsWith("Error connecting to DocuWare: "))
        Assert.True(main.Visible)
        Assert.Equal({"Invoices"}, main._Configs.Items.Cast(Of String).ToArray())
        ' A new configuration whose editor cannot load leaves nothing in the list.
        fMain.serviceCon = Nothing
        fMain.CurrentConf = Nothing
        ' The editor is shown directly, so its own failure report is the single message.
        texts = Drive(Sub() Global.ArchivExplorerAdministrator.My.MyProject.Forms.fDetails.ShowDialog())
        Assert.StartsWith("Error connecting to DocuWare: ", texts.Single())
        ' The shared myConfs list is checked directly: the failed new configuration must not have
        ' been added to it.
        Assert.Equal({"Invoices"}, fMain.myConfs.Cast(Of fMain.myConfig).Select(Function(c) c.Name).ToArray())
    End Sub

    <Fact>
    Public Sub PerformanceModeFillsTheExtensionOfEveryDocument()
        ' Performance mode saves TURBOMODE "True" with EXT as the extension field.
        WithInvoices(turbo:=True)
        ' More documents than one result page (99), all without an extension.
        Dim serverFile = Path.Combine(ServerRoot, "dwserver", "server.xml")
        Dim server = XDocument.Load(serverFile)
        Dim cabinet = server.Root.Elements("cabinet").First()
        Dim docs = cabinet.Elements("document").ToList()
        ' The new ids run from one past the demo count up to 130, and each document is cloned
        ' round-robin with i Mod docs.Count. With 7 demo documents, for instance, id 8 clones
        ' docs(1) and id 14 clones docs(0).
        For i = docs.Count + 1 To 130
            ' The XElement copy constructor clones the whole element, so setting the new id leaves
            ' the source document unchanged.
            Dim copy = New XElement(docs(i Mod docs.Count))
            copy.SetAttributeValue("id", i)
            cabinet.Add(copy)
        Next
        ' The demo documents are blanked too, so every one of the 130 documents needs its
        ' extension filled.
        For Each ext In cabinet.Descendants("f").Where(Function(f) f.Attribute("n").Value = "EXT")
            ext.Value = ""
        Next
        server.Save(serverFile)
        Dim main = ShowMain()
        main._Configs.SelectedItem = "Invoices"
        Dim progress As String = Nothing
        Dim texts = Drive(Sub() main._ButtonConfig.PerformClick(),
                          Sub(f)
                              Dim d = DirectCast(f, fDetails)
                              ' The tif results asserted below are the ones produced with this box
                              ' unchecked.
                              d._ShowTifAsPDF.Checked = False
                              d.TabControl1.SelectedTab = d.TabPage2
                              ' btnSet on the second tab starts the update. Its confirmation is
                              ' the single message box, and Drive answers it OK.
                              d._btnSet.PerformClick()
                              ' The label is read after the click returns, so it shows the final
                              ' count: 130 means the second page of 31 after the first page of 99
                              ' was also processed.
                              progress = d._progLabel.Text
                              d._ButtonCancel.PerformClick()
                          End Sub)
        Assert.StartsWith("You are about to update 130 documents.", texts.Single())
        Assert.Equal("130 / 130", progress)
        ' The file is reloaded from disk and each document id is mapped to its EXT value, to check
        ' what the update wrote.
        Dim byName = XDocument.Load(serverFile).Root.Elements("cabinet").First().Elements("document") _
            .ToDictionary(Function(d) d.Attribute("id").Value, Function(d) d.Elements("f").First(Function(f) f.Attribute("n").Value = "EXT").Value)
        ' No document may keep an empty extension, including the clones beyond the first result
        ' page.
        Assert.DoesNotContain("", byName.Values)
        ' One section keeps its extension (DWTIFF as tif); several TIFs give tif, a mix gives zip.
        Assert.Equal({"docx", "tif", "tif", "zip", "jpg", "tif", "pdf"}, Enumerable.Range(1, 7).Select(Function(i) byName(i.ToString())).ToArray())
    End Sub

    <Fact>
    Public Sub ClosingWithChangesAsksToSaveAndOffersRegistration()
        WithInvoices()
        Dim main = ShowMain()
        main._Configs.SelectedItem = "Invoices"
        ' Copying with Control held leaves an unsaved change, which makes closing ask to save.
        GetType(fMain).GetMethod("fMain_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {main, New KeyEventArgs(Keys.Control)})
        main._ButtonConfig.PerformClick()
        ' Yes answers the save question, and No declines the registration offer that follows.
        Dim texts = Drive(Sub() main.Close(), answers:={DialogResult.Yes, DialogResult.No})
        Assert.Equal("Do you want to save your settings?", texts(0))
        Assert.StartsWith("You have not registered the Extension", texts(1))
        ' The saved list keeps the order of the main window, joined with ";".
        Assert.Equal("Invoices;Copy of Invoices", New Settings().GetSetting("SETTINGS"))
    End Sub

    ''' <summary>Answers a file dialog with the given file, as a user typing the name would.</summary>
    Private Shared Function Choose(dialog As FileDialog, file As String) As Action(Of Form)
        Return Sub(f)
                   ' FileDialog's private controls are reached by reflection, so that the dialog
                   ' can be answered without a real user.
                   Dim field = Function(name As String) GetType(FileDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                   ' Typing the path into the name box and pressing the open/save button closes
                   ' the dialog with that file.
                   DirectCast(field("fileNameComboBox"), ComboBox).Text = file
                   DirectCast(field("openSaveButton"), Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub ImportAndExportCarryTheSettingsFile()
        Dim aec = Path.Combine(ServerRoot, "central.aec")
        WithInvoices()
        ' The fixture is moved to the .aec file, so the local settings file then holds only the
        ' connection that Connected writes.
        File.Copy(ConfigFile, aec)
        File.Delete(ConfigFile)
        Connected()
        Dim main = ShowMain()
        Dim texts = Drive(Sub() main.ImportierenToolStripMenuItem.PerformClick(), Choose(main.OpenFileDialog, aec))
        Assert.Equal("The settings were imported successfully", texts.Single())
        Assert.Equal({"Invoices"}, main._Configs.Items.Cast(Of String).ToArray())
        Dim exported = Path.Combine(ServerRoot, "exported.aec")
        texts = Drive(Sub() main.ExportierenToolStripMenuItem.PerformClick(), Choose(main.SaveFileDialog, exported))
        Assert.Equal("The settings were exported successfully", texts.Single())
        ' The exported file must match the local settings file exactly, so export copies the file
        ' as it is.
        Assert.Equal(File.ReadAllText(ConfigFile), File.ReadAllText(exported))
    End Sub

    <Fact>
    Public Sub CentralPathIsStoredAndItsFileCopiedOverTheLocalOne()
        Dim central = Path.Combine(ServerRoot, "central")
        Directory.CreateDirectory(central)
        WithInvoices()
        ' The program reads the central folder's file under the name archivexplorer.aec.
        File.Copy(ConfigFile, Path.Combine(central, "archivexplorer.aec"))
        File.Delete(ConfigFile)
        Connected()
        Dim main = ShowMain()
        Drive(Sub() main.SetCentralConfigToolStripMenuItem.PerformClick(),
              Sub(f)
                  ' The path dialog is found by its only TextBox and by the OK button's text, not
                  ' by its form type.
                  f.Controls.OfType(Of TextBox).Single().Text = central
                  f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
              End Sub)
        ' The folder is stored in the local machine registry as CENTRALCONFIGFILE, and setting it
        ' copies that folder's file over the local one.
        Assert.Equal(central, Registry.LocalMachine.OpenSubKey("SOFTWARE\ArchivExplorer").GetValue("CENTRALCONFIGFILE"))
        Assert.True(main.ZentraleEinstellungToolStripMenuItem.Checked)
        ' The local file was deleted earlier, so Invoices can only have come from the central
        ' copy.
        Assert.Equal("Invoices", New Settings().GetSetting("SETTINGS"))
        ' Cancel keeps the path.
        Drive(Sub() main.SetCentralConfigToolStripMenuItem.PerformClick(),
              Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick())
        Assert.Equal(central, Registry.LocalMachine.OpenSubKey("SOFTWARE\ArchivExplorer").GetValue("CENTRALCONFIGFILE"))
        ' Dispose only deletes ServerRoot, so the registry key is removed here.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ArchivExplorer")
    End Sub

    <Fact>
    Public Sub PasswordProtectionAsksAtTheNextStart()
        Connected()
        Dim main = ShowMain()
        Drive(Sub() main.ProtectWithPasswordToolStripMenuItem.PerformClick(),
              Sub(f)
                  Dim d = DirectCast(f, fLoginSet)
                  d.PasswordTextBox.Text = "secret"
                  d.OK.PerformClick()
              End Sub)
        ' Disposing the default instance makes the next ShowMain create a new one, so Load runs
        ' again and asks for the password.
        main.Dispose()
        Dim tries = 0
        ' The new instance is assigned inside the action, so the later assertions look at the
        ' window that opened after login.
        Dim texts = Drive(Sub() main = ShowMain(),
                          Sub(f)
                              Dim l = DirectCast(f, fLogin)
                              ' Both attempts run in one handler. The wrong one must raise exactly
                              ' one message, and the right one lets the window start.
                              l.PasswordTextBox.Text = "wrong"
                              l.OK.PerformClick()
                              l.PasswordTextBox.Text = "secret"
                              l.OK.PerformClick()
                          End Sub)
        Assert.Equal({"The password is incorrect"}, texts)
        ' After a successful login the window and its _G2 group are enabled.
        Assert.True(main.Enabled AndAlso main._G2.Enabled)
    End Sub

    <Theory>
    <InlineData(True, "http://web/DWWebClient/NTLM/Integration.aspx?i=int1&p=V&rl=RL1")>
    <InlineData(False, "https://web/DWWebClient/Integration.aspx?i=int1&p=V&rl=RL1&lc=VXNlcj1hZG1pbgpQd2Q9YWRtaW4%3D")>
    Public Sub UrlBuilderWritesTheIntegrationUrlIntoTheDetails(windowsAuthentication As Boolean, url As String)
        Connected()
        Dim main = ShowMain()
        ' Windows authentication selects the NTLM path over http. Without it the URL uses https
        ' and carries an lc parameter built from the stored login.
        main._UseWinAuth.Checked = windowsAuthentication
        ' fURL writes its result into the default fDetails instance, so both forms are taken from
        ' the same My.Forms.
        Dim forms = Global.ArchivExplorerAdministrator.My.MyProject.Forms
        Drive(Sub() forms.fURL.ShowDialog(),
              Sub(f)
                  Dim u = DirectCast(f, fURL)
                  u._Server.Text = "web"
                  u._Integration.Text = "int1"
                  u._RLID.Text = "RL1"
                  u.OK_Button.PerformClick()
              End Sub)
        ' The URL box of fDetails is filled even though that form was never shown.
        Assert.Equal(url, forms.fDetails._URL.Text)
    End Sub
End Class
