/*
 * Tests the extension's changing operations by resolving folders and items through _shell and
 * running drops, commands and the common dialogs inside Host. Run does this for actions without a
 * result, passing on an optional callback for forms shown and answers for prompts. Each test then
 * reads dwserver/server.xml under Root, where every stored document is a document element with f
 * children named by attribute n, plus section children for its files. Configure fixes the base
 * settings. Tests that change settings later do so through the kept Settings instance, then call
 * Initialize so the change is read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Explorer;
using LogicNP.EZNamespaceExtensions;
using Telmevio.ArchiveXplorer;
using Telmevio.Configuration.Legacy;
using Telmevio.Docuware;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The extension's changing jobs (store, new folder, rename, delete, index data, pages, mail, common dialogs) through the Explorer stand-in.</summary>
    public class ExtensionChangeTests : ExtensionHost
    {
        /// <summary>
        /// Folder levels match fields: Weber AG is COMPANY, Rechnung DOCTYPE and 7 RATE, as the
        /// whole-folder edit checks.
        /// </summary>
        private const string Weber = Cabinet + @"\Weber AG";
        private const string Invoice = Weber + @"\Rechnung\7";
        private Settings _settings;

        /// <summary>
        /// Keeps the settings so tests can change them later. Files are mapped by size into
        /// QUANTITY and by their folder's name into NOTES.
        /// </summary>
        protected override void Configure(Settings settings)
        {
            _settings = settings;
            settings.SaveSetting("WEBCLIENTDIALOGS", "False", "Config1");
            settings.SaveSetting("PROPERTYSIZE", "QUANTITY", "Config1");
            settings.SaveSetting("PROPERTYFOLDER", "NOTES", "Config1");
        }

        /// <summary>Files on disk: a.txt, b.txt and the folder Mahnung with m.txt and the empty folder leer.</summary>
        private string[] Files()
        {
            string folder = Path.Combine(Root, "files");
            Directory.CreateDirectory(Path.Combine(folder, "Mahnung", "leer"));
            foreach (var name in new[] { "a.txt", "b.txt", Path.Combine("Mahnung", "m.txt") })
                File.WriteAllText(Path.Combine(folder, name), name);
            // Only top-level entries are returned, so Mahnung is dropped as a whole folder with
            // its file and its empty subfolder.
            return new[] { "a.txt", "b.txt", "Mahnung" }.Select(n => Path.Combine(folder, n)).ToArray();
        }

        /// <summary>The store dialog on, and NOTES free of the file's folder, so that what is typed there stays for every file.</summary>
        private void StoreDialog()
        {
            _settings.SaveSetting("SHOWSTOREDIALOG", "True", "Config1");
            _settings.SaveSetting("PROPERTYFOLDER", "", "Config1");
            LegacySettingsProvider.Configs.Initialize(true, false);
        }

        /// <summary>
        /// Loads the file afresh on every call, so counts taken before and after an action reflect
        /// the change.
        /// </summary>
        private List<XElement> Documents() => XDocument.Load(Path.Combine(Root, "dwserver", "server.xml")).Descendants("document").ToList();

        /// <summary>
        /// Gives null when no document has this DOCNO, and throws if more than one has it.
        /// </summary>
        private XElement Stored(string docNo) => Documents().SingleOrDefault(d => Value(d, "DOCNO") == docNo);

        /// <summary>
        /// A null document or a missing field gives null, so a failed lookup turns into an
        /// assertion failure rather than an exception here.
        /// </summary>
        private static string Value(XElement document, string field) => document?.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == field)?.Value;

        /// <summary>
        /// Host expects a result, so the action is wrapped to return 0.
        /// </summary>
        private void Run(Action action, Action<Form> onForm = null, params DialogResult[] answers) => Host(() => { action(); return 0; }, onForm, answers);

        /// <summary>Hands on only the field dialog, not the progress window beside it.</summary>
        private static Action<Form> InDialog(Action<Form> onDialog) => form => { if (form is FieldDialog) onDialog(form); };

        [Fact]
        public void DropStoresFilesWithPathAndFileValuesAndEmptyFoldersAsRecords()
        {
            var weber = (NSEFolder)Host(() => _shell.Resolve(Weber));
            Run(() => _shell.Drop(weber, Shell.FileData(Files())));
            var a = Stored("a");
            // Dropped on Weber AG, a.txt gets COMPANY from the folder and an empty DOCTYPE.
            // QUANTITY is 5 from its 5 bytes, and NOTES is files, its folder on disk.
            Assert.Equal(new[] { "Weber AG", "", "5", "files" }, new[] { "COMPANY", "DOCTYPE", "QUANTITY", "NOTES" }.Select(f => Value(a, f)));
            // Inside the dropped folder, Mahnung fills DOCTYPE. m.txt lies directly in it, so RATE
            // stays empty.
            Assert.Equal(("Mahnung", ""), (Value(Stored("m"), "DOCTYPE"), Value(Stored("m"), "RATE")));
            // The empty folder is a record without a file, and shows as a folder.
            Assert.Contains(Documents(), d => Value(d, "DOCTYPE") == "Mahnung" && Value(d, "RATE") == "leer" && !d.Elements("section").Any());
            Assert.Contains("leer", Names(Weber + @"\Mahnung"));
        }

        [Fact]
        public void FileValuesFillTheTreeBelowTheFolderAndOnlyPresentPropertyFields()
        {
            var weber = (ArchiveXplorerFolder)Host(() => _shell.Resolve(Weber));
            // The file lies at files/Sub/Deep/Deeper/f.txt and holds 3 bytes.
            string deep = Path.Combine(Root, "files", "Sub", "Deep", "Deeper");
            Directory.CreateDirectory(deep);
            File.WriteAllText(Path.Combine(deep, "f.txt"), "123");
            // Folders below the drop's source fill the levels from this folder on; deeper ones are left out.
            var values = new MetadataCollection();
            // QUANTITY is preset so it is the only property field that gets filled. That gives 3
            // entries: DOCTYPE Sub, RATE Deep and QUANTITY 3.
            values.SetValue("QUANTITY", "", true);
            weber.AddFileRelatedMetadata(values, new FileInfo(Path.Combine(deep, "f.txt")), Path.Combine(Root, "files"));
            Assert.Equal(("Sub", "Deep", "3", 3), (values["DOCTYPE"].FieldValue, values["RATE"].FieldValue, values["QUANTITY"].FieldValue, values.Count()));
            // A shallower path empties the deeper levels; a new entry takes every mapped property.
            weber.AddFileRelatedMetadata(values, new FileInfo(Path.Combine(deep, "f.txt")), deep);
            Assert.Equal(("", ""), (values["DOCTYPE"].FieldValue, values["RATE"].FieldValue));
            var all = new MetadataCollection();
            // With true, every mapped property is added. DOCDATE's value is not compared; NOTES
            // takes Deeper, QUANTITY 3, and DOCNO the name without extension.
            weber.AddFilePropertyRelatedItems(all, new FileInfo(Path.Combine(deep, "f.txt")), true);
            Assert.Equal(new[] { "DOCDATE", "NOTES=Deeper", "QUANTITY=3", "DOCNO=f" }, all.Select(m => m.FieldName == "DOCDATE" ? m.FieldName : m.FieldName + "=" + m.FieldValue));
        }

        [Fact]
        public void StoreDialogValuesAreStoredAndAbortAllStops()
        {
            StoreDialog();
            var weber = (NSEFolder)Host(() => _shell.Resolve(Weber));
            var files = Files().Take(2).ToArray();
            int dialogs = 0;
            // Commit-all on the first dialog applies its values to both files, so only one dialog
            // is shown.
            Run(() => _shell.Drop(weber, Shell.FileData(files)), InDialog(form => { dialogs++; form.Field("NOTES").LeftValue = "Ablage"; form.Press("btnCommitAll"); }));
            Assert.Equal(new[] { "Ablage", "Ablage" }, new[] { "a", "b" }.Select(n => Value(Stored(n), "NOTES")));
            Assert.Equal(1, dialogs);
            // OK for all asks once; OK asks again for the next file.
            Run(() => _shell.Drop(weber, Shell.FileData(files)), InDialog(form => { dialogs++; form.Press("btnCommit"); }));
            // Plain commit asks once for each of the two files, raising the count from 1 to 3.
            Assert.Equal(3, dialogs);
            int count = Documents().Count;
            // Cancel, with Yes to the abort-all question, stores nothing, so the document count is
            // unchanged.
            Run(() => _shell.Drop(weber, Shell.FileData(files)), InDialog(form => form.Press("btnCancel")), DialogResult.Yes);
            Assert.Equal(count, Documents().Count);
        }

        [Fact]
        public void FileContentsAreStoredAndCommitAllKeepsTheEnteredValues()
        {
            StoreDialog();
            var weber = (NSEFolder)Host(() => _shell.Resolve(Weber));
            int dialogs = 0;
            // Here the drop carries the file contents instead of file paths, and the same single
            // commit-all covers both.
            Run(() => _shell.Drop(weber, Shell.ContentData(Files().Take(2))), InDialog(form => { dialogs++; form.Field("NOTES").LeftValue = "Anhang"; form.Press("btnCommitAll"); }));
            Assert.Equal(new[] { "Anhang", "Anhang" }, new[] { "a", "b" }.Select(n => Value(Stored(n), "NOTES")));
            Assert.Equal(1, dialogs);
            Assert.Equal("Weber AG", Value(Stored("b"), "COMPANY"));
        }

        [Fact]
        public void WebClientDialogsStoreIntoTheUsersBasketAndOpenTheStoreView()
        {
            _settings.SaveSetting("WEBCLIENTDIALOGS", "True", "Config1");
            _settings.SaveSetting("WEBBASKETNAME", "Web basket", "Config1");
            LegacySettingsProvider.Configs.Initialize(true, false);
            // WebInfusion.exe shows the store view until the user closes it; here it is read and ended.
            string command = null;
            // Polls the process list every 100 ms for up to 30 s. When it finds one whose second
            // command-line element ends in WebInfusion.exe, it decodes the third element as Base64
            // UTF-8 and kills the process.
            var helper = System.Threading.Tasks.Task.Run(() =>
            {
                for (var until = DateTime.Now.AddSeconds(30); DateTime.Now < until; Thread.Sleep(100))
                    foreach (var process in Processes().Where(p => p.Value.Length > 2 && p.Value[1].EndsWith("WebInfusion.exe")))
                    {
                        command = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(process.Value[2]));
                        System.Diagnostics.Process.GetProcessById(process.Key).Kill();
                        return;
                    }
            });
            Run(() => _shell.Drop((NSEFolder)_shell.Resolve(Weber), Shell.FileData(Files().Take(1))));
            // If no such process appears within 30 s, command stays null and the assertions below
            // fail.
            helper.Wait();
            var stored = Documents().Last();
            Assert.Equal("a", Value(stored, "DOCNO"));
            // The decoded command names the cabinet, the store dialog id and the user's basket,
            // and ends with the new document's id.
            Assert.Contains($"p=SV&fc={Invoices}&sv=a1b2c3d4-3000-4000-8000-000000000011&src=b_{Basket}", command);
            Assert.EndsWith($" -ids{stored.Attribute("id").Value} -ha\"ArchiveXplorer\" ", command);
        }

        [Fact]
        public void CabinetWithoutTheStoreRightRefusesTheDrop()
        {
            // Logging out the shared connection makes the next access log in with the demo
            // credentials saved below.
            ArchiveXplorerFolder.Dms.Logout();
            _settings.SaveSetting("USER", "demo");
            _settings.SaveSetting("PASSWORD", Telmevio.Common.Crypt.QuickEncrypt("demo"));
            LegacySettingsProvider.Configs.Initialize(true, false);
            int count = Documents().Count;
            Run(() => _shell.Drop((NSEFolder)_shell.Resolve(@"DocuWare\Verträge"), Shell.FileData(Files().Take(1))));
            Assert.Equal(count, Documents().Count);
            Assert.Contains("You may not store documents in this file cabinet.", _messages);
        }

        [Fact]
        public void NewFolderIsARecordPutIntoRenameAndRenamingAFolderChangesEveryDocument()
        {
            // Answers the rename that the new folder is put into, so it ends up named Mahnung
            // instead of New folder.
            _shell.AskNewName = item => "Mahnung";
            Run(() => _shell.Execute((NSEFolder)_shell.Resolve(Weber), new NSEItem[0], "actionNewFolder"));
            Assert.Contains("Mahnung", Names(Weber));
            Assert.DoesNotContain("New folder", Names(Weber));
            // Fischer KG holds 9 documents, so the rename asks first.
            _shell.AskNewName = item => "Fischer AG";
            // The rename is confirmed with Yes, after a message that names the 9 documents
            // affected.
            Run(() => _shell.Execute((NSEFolder)_shell.Resolve(Cabinet), Items(Cabinet, "Fischer KG"), "rename"), null, DialogResult.Yes);
            Assert.Contains(_messages, m => m.Contains("9"));
            Assert.Equal(9, Documents().Count(d => Value(d, "COMPANY") == "Fischer AG"));
            Assert.DoesNotContain("Fischer KG", Names(Cabinet));
        }

        [Fact]
        public void RenamingADocumentChangesItsFileNameFieldAndRefusesInvalidNames()
        {
            var folder = (NSEFolder)Host(() => _shell.Resolve(Invoice));
            _shell.AskNewName = item => "RE-9006.pdf";
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1006.pdf"), "rename"));
            // The lookup uses the whole new name, extension included, as DOCNO; COMPANY is
            // unchanged.
            Assert.Equal("Weber AG", Value(Stored("RE-9006.pdf"), "COMPANY"));
            _shell.AskNewName = item => "RE:9*";
            // A name with ':' or '*' is refused with a message, and the document keeps its
            // previous name.
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-9006.pdf"), "rename"));
            Assert.NotNull(Stored("RE-9006.pdf"));
            Assert.Contains(_messages, m => m.StartsWith("A name must not contain"));
        }

        [Fact]
        public void DeleteAsksAndRemovesTheDocument()
        {
            var folder = (NSEFolder)Host(() => _shell.Resolve(Invoice));
            // No to the question leaves the document; Yes removes it.
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1006.pdf"), "delete"), null, DialogResult.No);
            Assert.NotNull(Stored("RE-1006"));
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1006.pdf"), "delete"), null, DialogResult.Yes);
            Assert.Null(Stored("RE-1006"));
        }

        [Fact]
        public void EditIndexWritesOneSeveralAndAWholeFolder()
        {
            var folder = (NSEFolder)Host(() => _shell.Resolve(Invoice));
            string preset = null;
            // With one document, DOCNO is preset from it, and the commit writes NOTES.
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1006.pdf"), "actionEditIndex"), InDialog(form => { preset = form.Field("DOCNO").LeftValue; form.Field("NOTES").LeftValue = "eins"; form.Press("btnCommit"); }));
            Assert.Equal(("RE-1006", "eins"), (preset, Value(Stored("RE-1006"), "NOTES")));
            // Several documents: only the values they share are preset.
            string company = null, amount = null;
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1006.pdf", "RE-1018.tif"), "actionEditIndex"), InDialog(form =>
            {
                (company, amount) = (form.Field("COMPANY").LeftValue, form.Field("AMOUNT").LeftValue);
                form.Field("NOTES").LeftValue = "zwei";
                form.Press("btnCommit");
            }));
            // With two documents, COMPANY is shared and so preset, while AMOUNT differs and stays
            // blank.
            Assert.Equal(("Weber AG", ""), (company, amount));
            Assert.Equal(new[] { "zwei", "zwei" }, new[] { "RE-1006", "RE-1018" }.Select(n => Value(Stored(n), "NOTES")));
            // Selecting the folder 7 edits every document below it, after a Yes to the prompt. The
            // check covers all RE- documents of Weber AG, Rechnung, 7.
            Run(() => _shell.Execute((NSEFolder)_shell.Resolve(Weber + @"\Rechnung"), Items(Weber + @"\Rechnung", "7"), "actionEditIndex"),
                InDialog(form => { form.Field("NOTES").LeftValue = "alle"; form.Press("btnCommit"); }), DialogResult.Yes);
            Assert.All(Documents().Where(d => Value(d, "DOCNO").StartsWith("RE-") && Value(d, "COMPANY") == "Weber AG" && Value(d, "DOCTYPE") == "Rechnung" && Value(d, "RATE") == "7"), d => Assert.Equal("alle", Value(d, "NOTES")));
        }

        [Fact]
        public void DroppedFilesAndModifiedPagesAreAppendedToTheDocument()
        {
            var folder = (NSEFolder)Host(() => _shell.Resolve(Invoice));
            string page = Files()[0];
            var document = Items(Invoice, "RE-1006.pdf")[0];
            // Dropping a file onto a document, confirmed with Yes, appends it as a new section
            // after the existing one.
            Run(() => _shell.Drop(document, Shell.FileData(new[] { page })), null, DialogResult.Yes);
            Assert.Equal(new[] { "RE-1006.DWTIFF", "a.txt" }, Stored("RE-1006").Elements("section").Select(s => (string)s.Attribute("name")));
            // Data that is not a file list is ignored.
            Run(() => _shell.Drop(document, Shell.ContentData(new[] { page })));
            // The callback also runs for forms matching neither branch, which it leaves alone.
            Run(() => _shell.Execute(folder, Items(Invoice, "RE-1018.tif"), "actionEditPages"), form =>
            {
                if (form is DocumentEditingDialog)
                {
                    form.Press("btnAttachDocument");
                    form.Press("btnOk");
                }
                else if (UiDriver.AllControls(form).OfType<ComboBox>().FirstOrDefault(c => c.DropDownStyle == ComboBoxStyle.DropDown && c.GetType() == typeof(ComboBox)) is ComboBox name)
                {
                    name.Text = page;
                    UiDriver.AllControls(form).OfType<Button>().First(b => b.Text.Replace("&", "") == "Open").PerformClick();
                }
            }, DialogResult.Yes);
            // The file attached through the page editor becomes the last section.
            Assert.Equal("a.txt", (string)Stored("RE-1018").Elements("section").Last().Attribute("name"));
        }

        [Fact]
        public void SendToMailHandsTheDownloadsToTheMailProgramAndRemovesThem()
        {
            string outbox = Path.Combine(Root, "outbox");
            // The variable names the outbox where the mail handler writes. One folder, holding
            // mail.txt, is expected for the mail.
            Environment.SetEnvironmentVariable("MAPI_STANDIN_OUTBOX", outbox);
            Run(() => _shell.Execute((NSEFolder)_shell.Resolve(Invoice), Items(Invoice, "RE-1006.pdf", "RE-1018.tif"), "actionSendEmail"));
            string mail = Directory.GetDirectories(outbox).Single();
            Assert.Equal(new[] { "Subject: RE-1006.pdf; RE-1018.tif", "Attachment: RE-1006.pdf", "Attachment: RE-1018.tif" }, File.ReadAllLines(Path.Combine(mail, "mail.txt")).Take(3));
            string local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            // The downloaded attachments are removed from local application data after sending.
            Assert.Empty(Directory.GetFiles(local, "RE-10*", SearchOption.AllDirectories));
        }

        [Fact]
        public void SaveDialogStoresTheFileAndOpenDialogDownloadsWritable()
        {
            var folder = (NSEFolder)Host(() => _shell.Resolve(Invoice));
            // The returned path uses backslashes, which are turned into slashes before it is used
            // on this file system. The copy is writable and has a .sync file beside it.
            var opened = Host(() => _shell.OpenDialog(folder, Items(Invoice, "RE-1006.pdf")));
            Assert.False(new FileInfo(opened.Single().Replace('\\', '/')).IsReadOnly);
            Assert.True(File.Exists(opened.Single().Replace('\\', '/') + ".sync"));
            // Mono posts a Windows Forms context's work to the thread that first used Windows Forms, which
            // need not be this test's; with a plain context the helper reports from the thread pool.
            var context = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
            // A name without extension is found as it is, or with the extension the program adds; a file
            // the program has written before the helper looks is taken too. The extension takes one OK in two seconds.
            foreach (var (letter, typed) in new[] { ("Brief.txt", null), ("Notiz", null), ("Notiz2.txt", "Notiz2"), ("Vorab.txt", "") })
            {
                // Keeps each save more than two seconds after the last one.
                Thread.Sleep(2100);
                File.WriteAllText(Path.Combine(Root, letter), "Brief");
                // For the empty case, a copy is placed in the folder's file-system path before the
                // save.
                if (typed == "")
                {
                    // Copied with its own, older time, as a program may save.
                    string early = Path.Combine(folder.GetDisplayNameEx(DisplayNameFlags.NSE_DISPLAYNAME_FILESYSPATH), letter);
                    File.Copy(Path.Combine(Root, letter), early);
                    // Backdated by a minute so the copy is older than the save.
                    File.SetLastWriteTime(early, DateTime.Now.AddMinutes(-1));
                }
                Run(() =>
                {
                    // The helper stores in the background and reports through the window's message loop.
                    int shown = UiDriver.MessagesShown;
                    // The empty typed name passes null, as for the first two cases. Notiz2 is
                    // typed without the .txt the file has.
                    _shell.SaveDialog(folder, Path.Combine(Root, letter), typed == "" ? null : typed);
                    // Pumps messages until the helper's report raises the message count, or 30 s
                    // pass.
                    for (var until = DateTime.Now.AddSeconds(30); UiDriver.MessagesShown == shown && DateTime.Now < until; Thread.Sleep(50))
                        Application.DoEvents();
                });
            }
            // Puts back the context saved before the loop.
            SynchronizationContext.SetSynchronizationContext(context);
            // Each of the four saves gives one report.
            Assert.Equal(Enumerable.Repeat("The file was stored in the archive.", 4), _messages.Where(m => m.Contains("archive")));
            // Brief gets COMPANY and RATE from the folder path Weber AG\Rechnung\7.
            Assert.Equal(("Weber AG", "7"), (Value(Stored("Brief"), "COMPANY"), Value(Stored("Brief"), "RATE")));
            Assert.NotNull(Stored("Notiz"));
            Assert.NotNull(Stored("Vorab"));
            // The local copy keeps the extension the program gave the file.
            string local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            Assert.Equal(new[] { "Notiz2.txt", "Notiz2.txt.sync" }, Directory.GetFiles(local, "Notiz2*", SearchOption.AllDirectories).Select(Path.GetFileName).OrderBy(n => n));
            // In a Save dialog a new name stands for a document still to be stored, an existing one for itself.
            using (var window = new Form { Text = "Speichern unter" })
            {
                // This shown window's handle is passed along with each name asked for.
                window.Show();
                var typedName = (ArchiveXplorerItem)Host(() => folder.GetChildFromDisplayName(new GetChildFromDisplayNameEventArgs("Neu.pdf", false, window.Handle)));
                var existing = (ArchiveXplorerItem)Host(() => folder.GetChildFromDisplayName(new GetChildFromDisplayNameEventArgs("RE-1006.pdf", false, window.Handle)));
                // A new name gives an item with DocId 0, while an existing document gives its
                // positive id.
                Assert.Equal((0, true), (typedName?.DocId, existing?.DocId > 0));
            }
        }
    }
}
