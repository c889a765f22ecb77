/*
 * Runs a WatchDog inside the test process against a work area of its own (_base) and a copy of the
 * demo server, and checks its effect on server.xml and on the local files. A test builds the
 * watcher with Create, places a downloaded copy with Download, and registers it with
 * CreateSyncFile, which writes a .sync file beside the copy and a marker in AXFSSYNC. The test
 * then changes the file and waits with Until for a lock, a stored text or a notification. Locks
 * are read as the lockedBy attribute of a document element, and stored content is read through
 * ExportDocument.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Telmevio.ArchiveXplorer;
using Telmevio.ArchiveXplorer.WatchDog;
using Telmevio.Docuware.PlatformServices;
using Xunit;
using NotificationIcon = Telmevio.ArchiveXplorer.WatchDog.WatchDog.NotificationInfo.NotificationIcon;

namespace ArchivExplorer.Tests
{
    /// <summary>
    /// The WatchDog as ArchiveXplorerObserver.exe sets it going, on a local work area of its own,
    /// against a copy of the demo server; the local copies are written as the extension downloads them.
    /// </summary>
    public class WatchDogTests : TestServer
    {
        /// <summary>
        /// The work area is kept apart from Root and deleted in Dispose.
        /// </summary>
        private readonly string _base = Path.Combine(Path.GetTempPath(), "axfs-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Each WatcherNotification is appended here under a lock, and tests count the entries to
        /// see how many stores were reported.
        /// </summary>
        private readonly List<WatchDog.NotificationInfo> _notes = new List<WatchDog.NotificationInfo>();
        private readonly List<Process> _editors = new List<Process>();
        /// <summary>
        /// Create sets this field. A test that never calls Create leaves it null, which the null
        /// check in Dispose allows for.
        /// </summary>
        private WatchDog _observer;

        public override void Dispose()
        {
            _observer?.Stop();
            _editors.ForEach(e => e.Kill());
            // The marker watcher's scan thread may take one more pass after it is stopped.
            Thread.Sleep(1000);
            Directory.Delete(_base, true);
            base.Dispose();
        }

        /// <summary>
        /// A WatchDog made as its singleton is, one for each test, so that each has its own watcher
        /// and cleanup task; set up as the observer does.
        /// </summary>
        private WatchDog Create(bool alternativeWatcher)
        {
            // nonPublic: true lets Activator call the WatchDog's non-public constructor, so each
            // test gets a new object.
            _observer = (WatchDog)Activator.CreateInstance(typeof(WatchDog), true);
            // Tests expect the marker folder at _base/ArchiveXplorer/AXFSSYNC, below this base
            // path.
            _observer.FixedBasePath = _base;
            _observer.UseAlternativeWatcher = alternativeWatcher;
            _observer.DmsProxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin", Organization = "Telmevio" };
            _observer.DelayAfterCreation = TimeSpan.Zero;
            _observer.WatcherNotification += (sender, e) => { lock (_notes) _notes.Add(e.Value); };
            return _observer;
        }

        private string Download(string configuration, int docId, string name, string text)
        {
            // The copy is created in whatever folder GetStorePath returns for the configuration
            // and document, so its path follows the WatchDog's own layout.
            string file = Path.Combine(_observer.GetStorePath(configuration, docId, true), name);
            File.WriteAllText(file, text);
            return file;
        }

        /// <summary>Writes the sync file as the extension does, and waits until the marker watcher has taken the file.</summary>
        private void Watch(string file, Guid cabinet, int docId)
        {
            // Null values and a nonzero id register an existing document: a .sync file beside the
            // copy and a marker named "<docId>.axsync".
            _observer.CreateSyncFile(file, cabinet, null, docId);
            // A marker that has been taken is renamed to ".axsyncr", as
            // FileFolderWatcherReportsTheMarkedDocument shows, so the renamed marker means the
            // file is watched.
            Until(() => File.Exists(Path.Combine(_base, "ArchiveXplorer", "AXFSSYNC", docId + ".axsyncr")));
        }

        /// <summary>Another program that holds the file open.</summary>
        private void Edit(string file)
        {
            // exec replaces the shell with sleep, whose standard input is the file. The file
            // therefore stays open for up to 120 seconds in a single process that Dispose can
            // kill.
            _editors.Add(Process.Start("sh", "-c \"exec sleep 120 < '" + file + "'\""));
            // Gives the process time to open the file before the test goes on.
            Thread.Sleep(300);
        }

        /// <summary>
        /// Reloads server.xml on every call, so repeated calls inside Until see the current state.
        /// Single throws while the cabinet or document is missing.
        /// </summary>
        private XElement Document(Guid cabinet, int docId) =>
            XDocument.Load(Path.Combine(Root, "dwserver", "server.xml")).Descendants("cabinet").Single(c => (string)c.Attribute("id") == cabinet.ToString())
                .Elements("document").Single(d => (int)d.Attribute("id") == docId);

        private string StoredText(Guid cabinet, int docId)
        {
            // Each export gets a new folder under Root, so exports never meet and are deleted
            // along with the server copy.
            string folder = Path.Combine(Root, "export-" + Guid.NewGuid().ToString("N"));
            return File.ReadAllText(((PlatformServicesProxy)_observer.DmsProxy).ExportDocument(cabinet, docId, folder).Single().Path);
        }

        [Fact]
        public void StorePathStartsOneObserverProcess()
        {
            WriteAdminConfiguration();
            // The constructor wrote this process's id as the observer. With that file gone, the
            // test expects GetStorePath to start ArchiveXplorerObserver.exe.
            File.Delete(WatchDog.ObserverIdFile);
            // Counts processes with any argument ending in the program name, so a runtime host
            // running the program is counted too.
            Func<int> observers = () => Processes().Values.Count(command => command.Any(a => a.EndsWith("ArchiveXplorerObserver.exe")));
            int before = observers();
            Create(false).GetStorePath("Rechnungen", 3);
            Until(WatchDog.IsObserverRunning, 30);
            // The id read from ObserverIdFile names the started process, which the finally block
            // kills because it would outlive the test.
            var observer = Process.GetProcessById(int.Parse(File.ReadAllText(WatchDog.ObserverIdFile)));
            try
            {
                _observer.GetStorePath("Rechnungen", 4);
                // Waits long enough for a second start, if one happened, to show in the process
                // list.
                Thread.Sleep(3000);
                Assert.Equal(before + 1, observers());
            }
            finally
            {
                observer.Kill();
            }
        }

        [Fact]
        public void ChangedFileIsStoredBackAndItsDocumentLockedWhileOpen()
        {
            Create(false).Start();
            string file = Download("Rechnungen", 3, "RE-1003.pdf", "downloaded");
            // The file is held open before it is registered, and the test expects its document to
            // be locked for "admin".
            Edit(file);
            _observer.CreateSyncFile(file, Invoices, null, 3);
            Until(() => (string)Document(Invoices, 3).Attribute("lockedBy") == "admin");
            File.WriteAllText(file, "changed");
            Until(() => StoredText(Invoices, 3) == "changed" && (string)Document(Invoices, 3).Attribute("lockedBy") == "admin");
        }

        [Fact]
        public void VersioningStoresANewVersionOrDiscardsTheChange()
        {
            Create(false).Start();
            string file = Download("Verträge", 2, "VE-1002.txt", "Vertrag");
            Watch(file, Contracts, 2);
            string answer = "OK";
            int asked = 0;
            // Answers the version dialog by filling txtComment and clicking the button whose text
            // is the current answer; asked counts the dialogs answered.
            Action<Form> dialog = form =>
            {
                UiDriver.AllControls(form).Single(c => c.Name == "txtComment").Text = "zweite Fassung";
                UiDriver.AllControls(form).OfType<Button>().Single(b => b.Text == answer).PerformClick();
                asked++;
            };
            // Until runs inside Drive, so the dialog that the change opens is answered while the
            // test waits for the first notification.
            UiDriver.Drive(() => { File.WriteAllText(file, "Fassung zwei"); Until(() => _notes.Count == 1); }, dialog);
            var version = Document(Contracts, 2).Parent.Elements("document").Single(d => (string)d.Attribute("versionOf") == "2");
            // OK stores the change as a new document with versionOf "2", version "2.0" and the
            // comment typed in.
            Assert.Equal(("2.0", "zweite Fassung"), ((string)version.Attribute("version"), (string)version.Attribute("versionComment")));
            // The sync file is rewritten to name the new version's id.
            Assert.Equal((string)version.Attribute("id"), XElement.Load(file + ".sync").Element("Sync").Element("DocumentId").Value);

            answer = "Cancel";
            // The extra second gives any store after Cancel time to appear in server.xml before
            // the checks.
            UiDriver.Drive(() => { File.WriteAllText(file, "Fassung drei"); Until(() => asked == 2); Thread.Sleep(1000); }, dialog);
            Assert.Single(Document(Contracts, 2).Parent.Elements("document").Where(d => (string)d.Attribute("versionOf") == "2"));
            Assert.Single(_notes);
        }

        [Fact]
        public void AlternativeWatcherStoresBackThroughTheFileSystemWatcher()
        {
            // The folder is fetched before Start, and the copy is written only after Start.
            string file = Path.Combine(Create(true).GetStorePath("Rechnungen", 3, true), "RE-1003.pdf");
            _observer.Start();
            File.WriteAllText(file, "downloaded");
            _observer.CreateSyncFile(file, Invoices, null, 3);
            // The pause separates the download write from the change that is meant to be stored.
            Thread.Sleep(1000);
            File.WriteAllText(file, "changed");
            Until(() => StoredText(Invoices, 3) == "changed");
        }

        [Fact]
        public void CleanupUnlocksClosedFilesAndRemovesOldAndEmptyCopies()
        {
            // Copies older than 10 minutes are to be removed, and empty ones at once.
            Create(false).MaximumFileLifecycle = TimeSpan.FromMinutes(10);
            _observer.EmptyFileMaximumLifecycle = TimeSpan.Zero;
            // Started again after a stop, as it runs then.
            _observer.Start();
            _observer.Stop();
            _observer.Start();
            string edited = Download("Rechnungen", 3, "RE-1003.pdf", "edited");
            Edit(edited);
            _observer.CreateSyncFile(edited, Invoices, null, 3);
            // A document whose lock is released elsewhere cannot be unlocked; its copy waits for the next pass.
            string released = Download("Rechnungen", 8, "RE-1008.pdf", "edited");
            Edit(released);
            _observer.CreateSyncFile(released, Invoices, null, 8);
            // Both documents are locked, which shows the watcher has taken both open copies.
            Until(() => Document(Invoices, 3).Attribute("lockedBy") != null && Document(Invoices, 8).Attribute("lockedBy") != null);
            _editors.ForEach(e => e.Kill());
            // Cleared so that Dispose does not kill the same processes again.
            _editors.Clear();
            var server = XDocument.Load(Path.Combine(Root, "dwserver", "server.xml"));
            // Removes document 8's lock in the saved server copy, as if the lock had been released
            // elsewhere.
            server.Descendants("document").Single(d => (int)d.Attribute("id") == 8 && (string)d.Parent.Attribute("id") == Invoices.ToString()).Attribute("lockedBy").Remove();
            server.Save(Path.Combine(Root, "dwserver", "server.xml"));
            string old = Download("Rechnungen", 4, "RE-1004.pdf", "old");
            _observer.CreateSyncFile(old, Invoices, null, 4);
            string oldInUse = Download("Rechnungen", 5, "RE-1005.pdf", "old");
            string empty = Download("Rechnungen", 6, "RE-1006.pdf", "");
            string young = Download("Rechnungen", 7, "RE-1007.pdf", "young");
            foreach (var file in new[] { old, oldInUse })
                File.SetLastWriteTime(file, DateTime.Now.AddHours(-1));
            // Opened only after backdating, so this old copy is in use when cleanup reaches it.
            Edit(oldInUse);

            // The task wakes once a minute; the files go one after the other.
            Until(() => !new[] { edited, edited + ".sync", old, old + ".sync", empty }.Any(File.Exists), 80);
            // The edited copy, once closed, was unlocked before being removed.
            Assert.Null(Document(Invoices, 3).Attribute("lockedBy"));
            // These copies are kept: one old but open, one recent, and one whose unlock failed.
            Assert.True(File.Exists(oldInUse) && File.Exists(young) && File.Exists(released));
        }

        [Fact]
        public void FailedStoreIsReportedAsAnError()
        {
            Create(false).Start();
            string file = Download("Rechnungen", 999, "RE-9999.pdf", "downloaded");
            Watch(file, Invoices, 999);
            File.WriteAllText(file, "changed");
            Until(() => _notes.Count == 1);
            Assert.Equal(NotificationIcon.Error, _notes[0].Icon);
            Assert.StartsWith("It was impossible to store the new document version in DocuWare.", _notes[0].Message);
            // A sync file that cannot be read starts no store; the next change is taken again.
            string sync = File.ReadAllText(file + ".sync");
            // An unreadable sync file is put in place, and the change written in the next two
            // seconds must not add a notification.
            File.WriteAllText(file + ".sync", "<AXFS>");
            File.WriteAllText(file, "changed again");
            Thread.Sleep(2000);
            // With the original sync file back, the next change is reported again as the second
            // notification.
            File.WriteAllText(file + ".sync", sync);
            File.WriteAllText(file, "changed a third time");
            Until(() => _notes.Count == 2);
        }

        [Fact]
        public void SyncFileNamesTheDocumentAndMarksTheFileForTheWatcher()
        {
            // Start is not called; CreateSyncFile writes its files without a running watcher.
            Create(false);
            string file = Download("Rechnungen", 3, "RE-1003.pdf", "downloaded");
            string markers = Path.Combine(_base, "ArchiveXplorer", "AXFSSYNC");
            _observer.CreateSyncFile(file, Invoices, null, 3);
            var sync = XElement.Load(file + ".sync").Element("Sync");
            Assert.Equal(("3", Invoices.ToString()), (sync.Element("DocumentId").Value, sync.Element("FileCabinet").Value));
            // The marker is named by the document id and holds the copy's full path.
            Assert.Equal(file, File.ReadAllText(Path.Combine(markers, "3.axsync")));

            // A new document: its values go to a ".nsync" file, its marker gets a random name.
            _observer.CreateSyncFile(file, Invoices, Values("COMPANY", "Weber AG"), 0);
            var value = XElement.Load(file + ".nsync").Element("Sync").Element("MetadataCollection").Element("Metadata");
            Assert.Equal(("COMPANY", "Weber AG"), ((string)value.Attribute("field"), (string)value.Attribute("value")));
            // Counts the 10-character random marker together with the earlier 3.axsync.
            Assert.Equal(2, Directory.GetFiles(markers).Count(m => Path.GetFileNameWithoutExtension(m).Length == 10 || m.EndsWith("3.axsync")));
        }

        [Fact]
        public void FileFolderWatcherReportsTheMarkedDocument()
        {
            // The markers are written before the watcher starts, so it must pick them up when it
            // is enabled.
            string folder = Directory.CreateDirectory(Path.Combine(_base, "markers")).FullName;
            string document = Path.Combine(_base, "RE-1003.pdf");
            File.WriteAllText(document, "downloaded");
            File.WriteAllText(Path.Combine(folder, "3.axsync"), document);
            // This marker points to a file that does not exist; the check below shows it removed
            // without raising any event.
            File.WriteAllText(Path.Combine(folder, "4.axsync"), Path.Combine(_base, "missing.pdf"));
            var events = new List<string>();
            using (var watcher = new FileFolderWatcher(folder))
            {
                // Only changes to size and write time are watched for the marked files.
                watcher.NotifyFilter = NotifyFilters.Size | NotifyFilters.LastWrite;
                FileSystemEventHandler record = (sender, e) => { lock (events) events.Add(e.ChangeType + " " + e.FullPath); };
                watcher.Created += record;
                watcher.Changed += record;
                watcher.Deleted += record;
                watcher.EnableRaisingEvents = true;
                // Starting reports the existing file as Created, renames its marker to 3.axsyncr,
                // and removes the marker for the missing file.
                Until(() => events.Count == 1 && Directory.GetFiles(folder).Select(Path.GetFileName).SequenceEqual(new[] { "3.axsyncr" }));
                // Stopped and started again, it goes on reporting.
                watcher.EnableRaisingEvents = false;
                watcher.EnableRaisingEvents = true;
                File.AppendAllText(document, " and changed");
                Until(() => events.Count == 2);
                File.Delete(document);
                // Deleting the document raises a Deleted event and removes its marker.
                Until(() => events.Count == 3 && Directory.GetFiles(folder).Length == 0);
            }
            Assert.Equal(new[] { "Created", "Changed", "Deleted" }.Select(e => e + " " + document), events);
            // One never started has nothing to stop.
            new FileFolderWatcher(folder).Dispose();
        }
    }
}
