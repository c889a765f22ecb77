/*
 * Polls a folder for .axsync marker files, each holding a document path, and reports Created,
 * Changed and Deleted events for those documents from background threads. Enabling starts two
 * threads that share three concurrent dictionaries used as sets of full paths: the checker thread
 * fills them every 500 ms, and the notification thread drains them and raises the events. A
 * claimed marker is renamed to .axsyncr and kept while its document exists; when the document
 * disappears, that file is deleted and a Deleted event is queued. Changing IncludeSubdirectories
 * or NotifyFilter while enabled stops and restarts both threads, and each start replaces the
 * queues.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace Telmevio.ArchiveXplorer
{
    public class FileFolderWatcher : IObserverWatcher
    {
        /// <summary>
        /// Token of the current source, read by both thread loops; it is replaced together with the
        /// source on each start.
        /// </summary>
        private CancellationToken _cancellationToken;
        private Thread _checkFilesThread;
        private Thread _notificationThread;
        /// <summary>
        /// The three queues use the full path as both key and value, so a path waiting in a queue
        /// is held once however often it is detected.
        /// </summary>
        private ConcurrentDictionary<string, string> _createdFiles;
        private ConcurrentDictionary<string, string> _changedFiles;
        private ConcurrentDictionary<string, string> _deletedFiles;
        private string _path;
        private string _filter;
        private bool _enabled;
        private bool _includeSubdirectories;
        /// <summary>
        /// A new source for each start, so that a restart's threads run until the next stop.
        /// </summary>
        private CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();
        /// <summary>
        /// Starts with no flags set, and then the checker reports no changes, only creations and
        /// deletions.
        /// </summary>
        private NotifyFilters _notifyFilter;
        /// <summary>
        /// Tracked documents with their baseline length and write time. It stays null until the
        /// checker's first pass and is not reset by later starts, so the leftover rename step runs
        /// once per watcher.
        /// </summary>
        private List<WatcherInfo> _files;

        /// <summary>
        /// Handlers run on the notification thread, not on the thread that enabled the watcher; the
        /// sender is this watcher.
        /// </summary>
        public event FileSystemEventHandler Created;
        public event FileSystemEventHandler Changed;
        public event FileSystemEventHandler Deleted;

        public bool EnableRaisingEvents
        {
            get { return _enabled; }
            set
            {
                // Setting the current value again does nothing, so threads are never started twice
                // or stopped when none run.
                if (_enabled == value)
                    return;

                _enabled = value;

                if (_enabled)
                    StartRaisingEvents();
                else
                    StopRaisingEvents();
            }
        }

        public bool IncludeSubdirectories
        {
            get { return _includeSubdirectories; }
            set
            {
                if (_includeSubdirectories != value)
                {
                    _includeSubdirectories = value;
                    // Restart does nothing while disabled, so the new value simply applies at the
                    // next start.
                    Restart();
                }
            }
        }

        public NotifyFilters NotifyFilter
        {
            get { return _notifyFilter; }
            set
            {
                if (_notifyFilter != value)
                {
                    _notifyFilter = value;
                    Restart();
                }
            }
        }

        public FileFolderWatcher()
        {
            // Unlike the other constructors, no path is checked here.
            _path = string.Empty;
            _filter = "*.*";
        }

        public FileFolderWatcher(string path)
            : this(path, "*.*")
        {
        }

        public FileFolderWatcher(string path, string filter)
        {
            if (path == null)
                throw new ArgumentNullException("path");

            if (filter == null)
                throw new ArgumentNullException("filter");

            // Only an existing directory is accepted; the path is stored as given.
            if (path.Length == 0 || !Directory.Exists(path))
                throw new ArgumentException("Invalid path");

            _path = path;
            _filter = filter;
        }
        
        private void StartRaisingEvents()
        {
            _cancellationTokenSource = new CancellationTokenSource();
            _cancellationToken = _cancellationTokenSource.Token;

            // Fresh queues on each start, so paths still queued before a restart are never
            // reported.
            _createdFiles = new ConcurrentDictionary<string, string>();
            _changedFiles = new ConcurrentDictionary<string, string>();
            _deletedFiles = new ConcurrentDictionary<string, string>();

            _checkFilesThread = new Thread(CheckFilesThreadEx)
            {
                Name = "Folder Observer Thread",
                Priority = ThreadPriority.Lowest
            };

            // Neither thread sets IsBackground, so as foreground threads they keep the process
            // alive until cancelled and joined.
            _checkFilesThread.Start();

            _notificationThread = new Thread(NotificationThread)
            {
                Name = "Notification Thread",
                Priority = ThreadPriority.Lowest
            };

            _notificationThread.Start();
        }
        
        private void StopRaisingEvents()
        {
            // Cancel only sets the flag; each loop notices it after its current sleep or pass,
            // which is why the joins wait up to ten seconds.
            _cancellationTokenSource.Cancel();
            // Both threads are joined, so a restart's threads do not run beside the old ones. A
            // watcher never enabled has none.
            _checkFilesThread?.Join(10000);
            _notificationThread?.Join(10000);
        }

        private void Restart()
        {
            if (!_enabled)
                return;

            StopRaisingEvents();
            StartRaisingEvents();
        }

        private void RefreshRelevantFiles()
        {
            // Rename leftover axsyncr files back to axsync.
            if (_files == null)
            {
                // Creating the list marks the first pass, so every later pass skips this block.
                _files = new List<WatcherInfo>();
                var axSyncFilesToRenameForNewFormat = Directory
                    .GetFiles(_path, "*.axsyncr", SearchOption.TopDirectoryOnly);

                foreach (var file in axSyncFilesToRenameForNewFormat)
                {
                    // For example, reports\a.axsyncr becomes reports\a.axsync; when that name
                    // already exists, the leftover is left where it is.
                    var newFile = Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file)) + ".axsync";

                    if (!File.Exists(newFile))
                        File.Move(file, newFile);
                }
            }

            // Only the top folder is searched, with a fixed pattern.
            var axSyncFiles = Directory
                .GetFiles(_path, "*.axsync", SearchOption.TopDirectoryOnly);
            
            foreach (var axSyncFile in axSyncFiles)
            {
                // The file text, without surrounding whitespace, is the document path.
                var content = File.ReadAllText(axSyncFile).Trim();

                // File.Exists is false for a directory path, so such a marker is deleted below.
                if (File.Exists(content))
                {
                    // For example, x.axsync becomes x.axsyncr, which stays on disk as the record
                    // of the tracked document until the document goes.
                    var reSyncFileName = axSyncFile + "r";
                    var watcherInfo = new WatcherInfo(content, reSyncFileName);

                    if (!_files.Contains(watcherInfo))
                    {
                        _files.Add(watcherInfo);
                        // The document is queued as Created when it is added, however old it is on
                        // disk.
                        _createdFiles.TryAdd(content, content); //Assuming created...
                    }

                    //Rename file to axsyncr (if it exists, overwrite)
                    if (File.Exists(reSyncFileName))
                        File.Delete(reSyncFileName);

                    // Renaming takes the request out of the .axsync search, so the same marker is
                    // not read again on the next pass.
                    File.Move(axSyncFile, reSyncFileName);
                }
                else File.Delete(axSyncFile); //The content file isn't there, just delete the sync request file
            }
        }

        private void DeleteReSyncFile(WatcherInfo info)
        {
            // Removing the marker means a later watcher's first pass cannot rename it back into a
            // request.
            if (File.Exists(info.ReSyncFileName))
                File.Delete(info.ReSyncFileName);

            _deletedFiles.TryAdd(info.FullName, info.FullName);
            _files.Remove(info);
        }

        private void CheckFilesThreadEx()
        {
            while (!_cancellationToken.IsCancellationRequested)
            {
                // The sleep comes first, so the first scan runs half a second after start, and a
                // cancellation during the sleep still allows one more folder scan.
                Thread.Sleep(500);
                try
                {
                    RefreshRelevantFiles();

                    var filesForDeletion = new List<WatcherInfo>();

                    foreach (var file in _files)
                    {
                        // FileInfo reads the disk fresh on each pass, while the WatcherInfo fields
                        // hold the values from the last reported change or from when tracking
                        // began.
                        var fileInfo = new FileInfo(file.FullName);

                        if (!fileInfo.Exists)
                        {
                            filesForDeletion.Add(file);
                            continue;
                        }

                        bool hasChanged = false;

                        // With Size and LastWrite set, a 100 byte baseline against 120 bytes on
                        // disk is a change; at equal sizes a later write time decides, and an
                        // earlier one is ignored.
                        if (_notifyFilter.HasFlag(NotifyFilters.Size))
                            hasChanged = fileInfo.Length != file.Length;

                        if (!hasChanged && _notifyFilter.HasFlag(NotifyFilters.LastWrite))
                            hasChanged = fileInfo.LastWriteTime > file.LastWriteTime;

                        if (hasChanged)
                        {
                            // The baseline is refreshed only when the path is not already queued,
                            // so a change made while its event waits is detected again once that
                            // event is sent.
                            if (!_changedFiles.ContainsKey(file.FullName))
                            {
                                file.Refresh();
                                _changedFiles.TryAdd(file.FullName, file.FullName);
                            }
                        }

                        // Stopping partway through the list still lets the missing documents found
                        // so far be removed below.
                        if (_cancellationTokenSource.IsCancellationRequested)
                            break;
                    }

                    // Removal waits until the loop has ended, because a List throws if it changes
                    // while it is being enumerated.
                    filesForDeletion.ForEach(DeleteReSyncFile);
                }
                // A marker still being written, or any other file error, is tried again on the next pass.
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                }
            }
        }
        


        private void CheckFilesThread()
        {
            var searchOption = _includeSubdirectories ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly;

            _files = Directory.GetFiles(_path, _filter, searchOption).Select(file => new WatcherInfo(file)).ToList();

            while (!_cancellationToken.IsCancellationRequested)
            {
                var newFilesList = Directory.GetFiles(_path, _filter, searchOption).Select(file => new WatcherInfo(file)).ToList();

                IEnumerable<string> createdFiles;
                IEnumerable<string> deletedFiles;

                CompareArrays(_files, newFilesList, out createdFiles, out deletedFiles);

                foreach (var file in createdFiles)
                {
                    if (_createdFiles.ContainsKey(file))
                        continue;

                    _createdFiles.TryAdd(file, file);
                }

                foreach (var file in deletedFiles)
                {
                    if (_deletedFiles.ContainsKey(file))
                        continue;

                    _deletedFiles.TryAdd(file, file);
                }

                foreach (var file in _files)
                {
                    var fileInfo = new FileInfo(file.FullName);

                    if (!fileInfo.Exists)
                        continue;

                    bool hasChanged = false;

                    if ((_notifyFilter.HasFlag(NotifyFilters.Size)))
                        hasChanged = fileInfo.Length != file.Length;

                    if (!hasChanged && (_notifyFilter.HasFlag(NotifyFilters.LastWrite)))
                        hasChanged = fileInfo.LastWriteTime > file.LastWriteTime;

                    if (hasChanged)
                    {
                        if (!_changedFiles.ContainsKey(file.FullName))
                            _changedFiles.TryAdd(file.FullName, file.FullName);
                    }

                    if (_cancellationTokenSource.IsCancellationRequested)
                        break;
                }

                Thread.Sleep(500);
                _files = newFilesList;
            }
        }

        private void NotificationThread()
        {
            // Queues are drained in the order created, deleted, changed, with a 100 ms pause
            // before each, so one cycle takes at least 300 ms plus handler time.
            while (!_cancellationToken.IsCancellationRequested)
            {
                Thread.Sleep(100);

                // Keys is a snapshot, so paths added during the loop wait for the next cycle; a
                // path is removed before its event is raised, so a detection during the handler
                // queues it again.
                foreach (var created in _createdFiles.Keys)
                {
                    string fullPath;

                    _createdFiles.TryRemove(created, out fullPath);
                    // Handlers run one after another on this thread, so a slow handler delays
                    // every later event, and an exception from a handler is not caught here.
                    OnCreated(fullPath);
                }

                Thread.Sleep(100);

                foreach (var deleted in _deletedFiles.Keys)
                {
                    string fullPath;

                    _deletedFiles.TryRemove(deleted, out fullPath);
                    OnDeleted(fullPath);
                }

                Thread.Sleep(100);

                foreach (var changed in _changedFiles.Keys)
                {
                    string fullPath;

                    _changedFiles.TryRemove(changed, out fullPath);
                    OnChanged(fullPath);
                }
            }
        }

        private void CompareArrays(List<WatcherInfo> oldList, List<WatcherInfo> newList, out IEnumerable<string> newEntries, out IEnumerable<string> removedEntries)
        {
            newEntries = newList.Except(oldList, new WatcherInfoComparer()).Select(fi => fi.FullName);
            removedEntries = oldList.Except(newList, new WatcherInfoComparer()).Select(fi => fi.FullName);
        }

        private void OnCreated(string fullpath)
        {
            // The null check avoids building event arguments when no handler is attached.
            if (Created == null) return;

            // The full path is split, so reports\a.txt arrives as directory reports and name
            // a.txt.
            Created(this, new FileSystemEventArgs(WatcherChangeTypes.Created, Path.GetDirectoryName(fullpath), Path.GetFileName(fullpath)));
        }

        private void OnChanged(string fullpath)
        {
            if (Changed == null) return;

            Changed(this, new FileSystemEventArgs(WatcherChangeTypes.Changed, Path.GetDirectoryName(fullpath), Path.GetFileName(fullpath)));
        }

        private void OnDeleted(string fullpath)
        {
            if (Deleted == null) return;

            Deleted(this, new FileSystemEventArgs(WatcherChangeTypes.Deleted, Path.GetDirectoryName(fullpath), Path.GetFileName(fullpath)));
        }

        /// <summary>
        /// Cancels and joins both threads; on a watcher never enabled it only cancels the initial,
        /// unused source.
        /// </summary>
        public void Dispose()
        {
            StopRaisingEvents();
        }
    }
}
