using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Explorer;
using LogicNP.EZNamespaceExtensions;
using Microsoft.Win32;
using Telmevio.ArchiveXplorer;
using Telmevio.Docuware;
using Telmevio.Docuware.PlatformServices;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The extension's browsing, opening, searching and copying jobs, through the Explorer stand-in.</summary>
    public class ExtensionTests : ExtensionHost
    {
        [Fact]
        public void RegistrationMakesTheRootFindable()
        {
            // Registration puts the root's class id under the approved key, with the root's name
            // as its value.
            using (var approved = Registry.LocalMachine.OpenSubKey(Registration.Approved))
                Assert.Equal("DocuWare", approved.GetValue("{0C83238F-AE09-4467-89C1-5280BDD0A319}"));
            Assert.Equal(("DocuWare", "{0C83238F-AE09-4467-89C1-5280BDD0A319}"), (_shell.RootName, _shell.ClassId));
        }

        [Fact]
        public void RootListsProfilesGroupsAndSystemFolders()
        {
            // The system folders come before the profiles. Rechnungen is a group whose one child,
            // Eingang, is the Rechnungen\Eingang profile.
            Assert.Equal(new[] { "Search results", "Version history", "Recent locations", "Rechnungen", "Verträge" }, Names("DocuWare"));
            Assert.Equal(new[] { "Eingang" }, Names(@"DocuWare\Rechnungen"));
        }

        [Fact]
        public void TreeLevelsListTheServersValuesAndEmptyFolders()
        {
            Assert.Equal(new[] { "Fischer KG", "Müller GmbH", "Schmidt & Co", "Weber AG" }, Names(Cabinet));
            Assert.Contains("licence", _messages.Last());
            var proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin" };
            proxy.Login("");
            var index = proxy.NewMetadataList(Invoices);
            index.SetValue("COMPANY", "Weber AG", false);
            index.SetValue("RATE", "16", false);
            // This record has a company and a rate but no DOCTYPE. With empty folders shown, its
            // company gains a * folder after its document types, and that folder holds rate 16.
            proxy.StoreDbRecord(Invoices, index);
            Assert.Equal(new[] { "Angebot", "Lieferschein", "Rechnung", "*" }, Names(Cabinet + @"\Weber AG"));
            Assert.Equal(new[] { "16" }, Names(Cabinet + @"\Weber AG\*"));
        }

        [Fact]
        public void FolderListsItsDocumentsWithColumnsAndShowsMoreOnRequest()
        {
            string folder = Cabinet + @"\Weber AG\Rechnung\7";
            var documents = Host(() => _shell.Children((NSEFolder)_shell.Resolve(folder)));
            // The extension field names RE-1018's type; the TIF-only RE-1006 is shown as PDF.
            Assert.Equal(new[] { "RE-1006.pdf", "RE-1018.tif", "Show more documents" }, documents.Select(d => d.GetDisplayName()));
            // The columns are Name, Size and Type, then Belegdatum and Betrag, then the four
            // modified and stored columns. So columns[1] is Size, columns[3] is Belegdatum and
            // columns[8] is Stored by.
            var columns = _shell.Columns(Host(() => (NSEFolder)_shell.Resolve(folder)));
            Assert.Equal(new[] { "Name", "Size", "Type", "Belegdatum", "Betrag", "Modified", "Modified by", "Stored", "Stored by" }, columns.Select(c => c.Name));
            Assert.Equal((new DateTime(2026, 7, 7), "admin"), (DateTime.Parse(_shell.ColumnValue(documents[0], columns[3])), _shell.ColumnValue(documents[0], columns[8])));
            Assert.True(long.Parse(_shell.ColumnValue(documents[0], columns[1])) > 0);
            // Opening the Show more documents item shows a form, and clicking its btnShowMore
            // button makes the folder list three RE- documents afterwards instead of the
            // configured two.
            Host(() => { _shell.Open((NSEFolder)_shell.Resolve(folder), new[] { documents[2] }); return 0; }, form => form.Controls.Find("btnShowMore", true).OfType<Button>().Single().PerformClick());
            Assert.Equal(3, Names(folder).Count(n => n.StartsWith("RE-")));
        }

        /// <summary>Runs the verb and returns what the system's opener (the stand-in that build.sh puts on the PATH) was asked to open.</summary>
        private string Opened(string folder, string item, string verb)
        {
            string outbox = Path.Combine(Root, "opened"), list = Path.Combine(outbox, "opened.txt");
            Environment.SetEnvironmentVariable("OPENER_STANDIN_OUTBOX", outbox);
            // Lines already in the list are counted first. Until then polls, with the 10 it is
            // given, until the list has grown past that count, so this call's line is the last
            // one.
            int before = File.Exists(list) ? File.ReadAllLines(list).Length : 0;
            Host(() => { _shell.Execute((NSEFolder)_shell.Resolve(folder), Items(folder, item), verb); return 0; });
            TestServer.Until(() => File.ReadAllLines(list).Length > before, 10);
            return File.ReadAllLines(list).Last();
        }

        [Fact]
        public void OpenDownloadsTheDocumentReadOnlyAndRemembersTheLocation()
        {
            string folder = @"DocuWare\Verträge\Weber AG";
            string opened = Opened(folder, "2.txt", "actionOpen");
            // Single holds because ExtensionHost deletes earlier local copies, so only this
            // download is found.
            string local = Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "2.txt", SearchOption.AllDirectories).Single();
            Assert.Equal(local, opened.Replace('\\', '/'));
            Assert.True(new FileInfo(local).IsReadOnly);
            Assert.Equal("VE-1002 Weber AG", File.ReadAllText(local).Trim());
            // The location is remembered and browses like the folder itself.
            Assert.Equal(new[] { "Verträge" }, Names(@"DocuWare\Recent locations"));
            Assert.Equal(new[] { "Weber AG" }, Names(@"DocuWare\Recent locations\Verträge"));
            Assert.Equal(new[] { "2.txt", "6.txt" }, Names(@"DocuWare\Recent locations\Verträge\Weber AG"));
        }

        [Fact]
        public void WebClientVerbsHandTheDocumentOrTheFoldersQueryToTheBrowser()
        {
            // The document verb hands over a web client URL that ends in the document's id, 6 for
            // RE-1006.pdf.
            Assert.Equal("http://dwserver/DocuWare/Platform/WebClient&did=6", Opened(Cabinet + @"\Weber AG\Rechnung\7", "RE-1006.pdf", "actionOpenWebClient"));
            // The result-list verb on folder 7 puts its query, as base64 of UTF-8, after &q=. Each
            // path level becomes [FIELD]="value", and the levels are joined with AND.
            string url = Opened(Cabinet + @"\Weber AG\Rechnung", "7", "actionOpenWebResultList");
            Assert.Equal("[COMPANY]=\"Weber AG\" AND [DOCTYPE]=\"Rechnung\" AND [RATE]=\"7\"",
                System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(url.Substring(url.IndexOf("&q=") + 3))));
        }

        [Fact]
        public void SearchShowsItsHitsInTheSearchFolder()
        {
            // Only a form with a btnCommit button gets a click from this callback; other forms the
            // search shows are left alone by it.
            Host(() => { _shell.Execute((NSEFolder)_shell.Resolve(Cabinet), Items(Cabinet, "Fischer KG"), "actionSearch"); return 0; },
                form => form.Controls.Find("btnCommit", true).OfType<Button>().FirstOrDefault()?.PerformClick());
            Assert.EndsWith(@"\Search results", _browsed.Last());
            // Fischer KG has 9 documents; the first MAXRESULTS of them are listed.
            Assert.Equal(new[] { "RE-1003.pdf", "RE-1007.pdf", "Show more documents" }, Names(@"DocuWare\Search results"));
        }

        [Fact]
        public void VersionHistoryListsEveryVersion()
        {
            var proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin" };
            proxy.Login("");
            string file = Path.Combine(Root, "v2.txt");
            File.WriteAllText(file, "second");
            // A second version of contract 2 is stored from a file written here, before the
            // history is shown.
            proxy.StoreDocumentVersion(Contracts, new Document { DocumentId = 2, Files = new List<string> { file } }, new DocumentVersion(2, 0));
            string folder = @"DocuWare\Verträge\Weber AG";
            Host(() => { _shell.Execute((NSEFolder)_shell.Resolve(folder), Items(folder, "7.txt"), "actionShowVersionHistory"); return 0; });
            Assert.Equal(2, Names(@"DocuWare\Version history").Count);
        }

        [Fact]
        public void ShowCheckedOutToggleAndRootMenuReloadAndDisconnect()
        {
            var proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin" };
            proxy.Login("");
            // Document 1 of the invoices is checked out, so it starts out listed in folder 19.
            proxy.CheckoutDocument(Invoices, 1);
            string folder = Cabinet + @"\Schmidt & Co\Lieferschein\19";
            Assert.Contains("RE-1001.docx", Names(folder));
            // Running actionShowCheckedOut on folder 19 switches checked-out documents off, so
            // RE-1001.docx disappears from its listing.
            Host(() => { _shell.Execute((NSEFolder)_shell.Resolve(Cabinet + @"\Schmidt & Co\Lieferschein"), Items(Cabinet + @"\Schmidt & Co\Lieferschein", "19"), "actionShowCheckedOut"); return 0; });
            Assert.DoesNotContain("RE-1001.docx", Names(folder));
            var menu = (LogicNP.EZShellExtensions.ContextMenuExtension)_shell.Handlers("ContextMenuHandlers").Single();
            // Limiting SETTINGS to Verträge takes effect only after refreshsettings reloads the
            // configuration, which drops the Rechnungen group from the root.
            new Telmevio.Configuration.Legacy.Settings("ArchivExplorer").SaveSetting("SETTINGS", "Verträge");
            Assert.True(menu.Invoke("refreshsettings"));
            Assert.Equal(new[] { "Search results", "Version history", "Recent locations", "Verträge" }, Names("DocuWare"));
            Assert.True(menu.Invoke("disconnect"));
            Assert.False(ArchiveXplorerFolder.Dms.IsConnected);
        }

        [Fact]
        public void CopyWritesTheDocumentsIntoAFolder()
        {
            string target = Path.Combine(Root, "copied");
            Directory.CreateDirectory(target);
            string folder = Cabinet + @"\Weber AG\Angebot\7";
            var written = Host(() => _shell.CopyOut((NSEFolder)_shell.Resolve(folder), Items(folder, "RE-1002.pdf"), target));
            Assert.Equal(Path.Combine(target, "RE-1002.pdf"), written.Single());
            // The copy is checked by its first four bytes, the %PDF header that a PDF file starts
            // with.
            Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(written.Single()), 0, 4));
        }

        [Fact]
        public void PropertyPageShowsProductCompanyAndVersion()
        {
            var page = (Control)_shell.Handlers("PropertySheetHandlers").Single();
            using (var form = new Form())
            {
                form.Controls.Add(page);
                form.Show();
                Application.DoEvents();
                var rows = page.Controls.OfType<ListView>().Single().Items.Cast<ListViewItem>().Select(r => r.SubItems[1].Text).ToList();
                // The second column of each row holds the product, the company and the version.
                Assert.Equal(new[] { "ArchivExplorer", "Telmevio", "3.0.0.0" }, rows);
            }
        }
    }
}
