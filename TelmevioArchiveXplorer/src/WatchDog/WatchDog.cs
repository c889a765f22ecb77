/*
 * Keeps a per-user folder of checked-out document copies in step with the DMS behind DmsProxy.
 * Start resolves the base path and runs a named thread that attaches a file watcher (the sibling
 * SYNC folder by default, the base folder in alternative mode) and starts a cleanup task. That
 * thread then polls its run flag until Stop clears it, and on exit cancels the shared token and
 * disposes the watcher. Each document is paired with an XML .sync file, written by CreateSyncFile,
 * that names its document id and file cabinet. The created handler registers such pairs and locks
 * documents found open; the changed handler, once past the creation delay and any store already
 * running, starts DocumentChangedTask to upload the edit. Handlers, tasks and callers share state
 * through concurrent collections keyed by full path.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Linq;
using Telmevio.ArchiveXplorer.WatchDog.Properties;
using Telmevio.Common;
using Telmevio.Docuware;
using log4net;

namespace Telmevio.ArchiveXplorer.WatchDog
{
  public class WatchDog
  {
    #region Debug

    private const bool DISABLE_CLEANUP = false;
    private const bool DISABLE_WATCHDOG_KEEPALIVE = false;

    #region Logging

    protected static readonly ILog _Log = LogManager.GetLogger( MethodBase.GetCurrentMethod().DeclaringType );

    #endregion

    #endregion

    #region Events

    public event EventHandler<Telmevio.Common.EventArgs<NotificationInfo>> WatcherNotification;

    /// <summary>
    /// Copies the delegate to a local first, so an unsubscribe on another thread between the null
    /// check and the call cannot cause a null invocation. It is raised from watcher and task
    /// threads, so subscribers run there and not on the UI thread.
    /// </summary>
    protected virtual void OnWatcherNotification(string message, NotificationInfo.NotificationIcon icon)
    {
      EventHandler<Telmevio.Common.EventArgs<NotificationInfo>> handler = WatcherNotification;
      if (handler != null)
        handler(this, new Telmevio.Common.EventArgs<NotificationInfo>(new NotificationInfo(message, icon)));
    }

    #endregion

    /// <summary>
    /// Start sets this flag and Stop clears it; the watcher loop rechecks it every _waitInterval
    /// milliseconds, so the thread leaves its loop about a second after Stop.
    /// </summary>
    private bool _watcherThreadStarted = false;
    private bool _watcherThreadPaused = false;
    private const int _waitInterval = 1000;

    #region Attribute

    private string _observedPath;

    /// <summary>
    /// Starts at DateTime.MinValue, so the first pass of UnlockUnusedFilesTask runs the file
    /// cleanup; each run moves it CleanUpInterval ahead.
    /// </summary>
    private DateTime _nextCleanupDateTime;
    private Random _random;

    private CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

    // Locked files are kept alive until they are not used by the browser
    private ConcurrentBag<LockedFileInfo> _lockedFiles = new ConcurrentBag<LockedFileInfo>();

    /// <summary>
    /// Document paths whose change is being stored. FswOnChanged adds a path before starting
    /// DocumentChangedTask and drops further changes while the path is present. The task's finally
    /// block, or FswOnChanged's own catch, removes it. The value holds only the file name.
    /// </summary>
    private ConcurrentDictionary<string, string> _ignoreFileChangedEvent =
      new ConcurrentDictionary<string, string>();

    /// <summary>
    /// Maps the path that raised a Created event to the time until which its Changed events are
    /// dropped. TryAdd keeps the first deadline if the path is created again before removal; the
    /// first Changed event after the deadline removes the entry.
    /// </summary>
    private ConcurrentDictionary<string, DateTime> _delayChangedEventAfterCreation =
      new ConcurrentDictionary<string, DateTime>();


    /// <summary>
    /// Document paths (not .sync paths) that have a .sync partner, stored as both key and value.
    /// FswOnChanged ignores any path missing here.
    /// </summary>
    private ConcurrentDictionary<string, string> _relevantFiles = new ConcurrentDictionary<string, string>();

    /// <summary>
    /// Defaults: cleanup every 2 minutes, files deleted 1 minute after their last write, empty
    /// files after 30 seconds, Changed events held back 4 seconds after creation.
    /// </summary>
    private TimeSpan _cleanUpInterval = new TimeSpan(0, 2, 0);
    private TimeSpan _maximumFileLifecycle = new TimeSpan(0, 1, 0);
    private TimeSpan _emptyFileMaximumLifecycle = new TimeSpan(0, 0, 30);
    private TimeSpan _delayAfterCreation = new TimeSpan( 0 , 0 , 4);
    /// <summary>
    /// Stays empty until GetBasePath first runs; a blank value is then replaced with
    /// LocalApplicationData and kept.
    /// </summary>
    private string _fixedBasePath = string.Empty;

    #endregion

    #region Ctor

    private WatchDog()
    {
      _cancellationToken = _cancellationTokenSource.Token;
      _random = new Random(DateTime.Now.Millisecond);
    }

    #endregion

    #region Singleton

    /// <summary>
    /// Thread-safe lazily created singleton instance.
    /// </summary>
    public static WatchDog Observer
    {
      get { return Nested.instance; }
    }

    private class Nested
    {
      // Explicit static constructor to tell C# compiler
      // not to mark type as beforefieldinit
      static Nested() { }

      internal static readonly WatchDog instance = new WatchDog();

      // ReSharper disable once EmptyConstructor
      public Nested()
      {
      }
    }

    #endregion

    #region Properties

    [Browsable(false)] public bool UseAlternativeWatcher { get; set; }

    /// <summary>
    /// DmsLogin does nothing while this is null, but the handlers and tasks call it directly
    /// afterwards, so their catch blocks log the resulting failure.
    /// </summary>
    [Browsable(false)]
    public DocuwareProxyBase DmsProxy { get; set; }

    #region Class Options

    [Browsable(true)]
    [Description("Timespan between two clean up operations")]
    public TimeSpan CleanUpInterval
    {
      get { return _cleanUpInterval; }
      set { _cleanUpInterval = value; }
    }

    /// <summary>
    /// Measured against each file's LastWriteTime. With the default of one minute, a file last
    /// written at 10:00 becomes deletable from 10:01, unless it is in use.
    /// </summary>
    [Browsable(true)]
    [Description("The maximum age a file can be in the AXFS")]
    public TimeSpan MaximumFileLifecycle
    {
      get { return _maximumFileLifecycle; }
      set { _maximumFileLifecycle = value; }
    }

    /// <summary>
    /// Applies only to zero-length files, and only matters when shorter than MaximumFileLifecycle,
    /// because the age check runs first.
    /// </summary>
    [Browsable(true)]
    [Description("The maximum age a file with 0 (zero) bytes size the AXFS")]
    public TimeSpan EmptyFileMaximumLifecycle
    {
      get { return _emptyFileMaximumLifecycle; }
      set { _emptyFileMaximumLifecycle = value; }
    }

    [Browsable(true)]
    [Description("Gets or sets the delay after a file has been created until file changes will be processed")]
    public TimeSpan DelayAfterCreation
    {
      get { return _delayAfterCreation; }
      set { _delayAfterCreation = value; }
    }

    /// <summary>
    /// A literal %username% is replaced with the current user name; the match is case-sensitive, so
    /// %USERNAME% stays. Start captures the resulting path, so a change after Start does not move
    /// the watched folder. GetStorePath and CreateAxSyncFile use the new value at once.
    /// </summary>
    [Browsable(false)]
    public string FixedBasePath
    {
      get { return _fixedBasePath; }
      set { _fixedBasePath = value; }
    }

    #endregion

    #endregion

    #region Methods

    #region public methods

    /// <summary>
    /// Returns at once if the flag is set or the thread is alive. Otherwise it captures the
    /// observed path, takes a fresh token and starts the thread. It then blocks for one
    /// _waitInterval, giving that thread time to create its folders and attach the watcher.
    /// </summary>
    public void Start()
    {
      if (_watcherThreadStarted || _watcherThread != null && _watcherThread.IsAlive)
        return;

      _observedPath = GetBasePath();
      // A Stop cancelled the last source; the new watcher and its cleanup task get a fresh one.
      _cancellationTokenSource = new CancellationTokenSource();
      _cancellationToken = _cancellationTokenSource.Token;
      _watcherThreadStarted = true;
      _watcherThread = new Thread(WatcherThread);
      _watcherThread.Name = "AXFS WatchDog";
      _watcherThread.Start();

      Thread.Sleep(_waitInterval);
    }

    /// <summary>
    /// Returns at once when no thread is alive, so a second Stop does nothing. Otherwise it clears
    /// the flag and waits up to ten seconds; the loop exits within about a second, cancels the
    /// token and disposes the watcher.
    /// </summary>
    public void Stop ()
    {
      if ( _watcherThread == null || !_watcherThread.IsAlive )
        return;

      _watcherThreadStarted = false;

      _Log.DebugFormat("Waiting up to 10seconds for thread end.");
      // wait until thread finishes iteration
      _watcherThread.Join( 10 * 1000 );
      
      // if thread didn't finish in time, kill it
      if (_watcherThread.IsAlive)
      {
        _Log.DebugFormat("WatcherThread is still alive. Aborting");
        _watcherThread.Abort();
      }
    }

    #region GetStorePath

    /// <summary>
    /// Returns the folder base/configuration/documentId for a document copy, creating it if needed,
    /// after making sure the observer process runs. An existing folder for a non-zero id is emptied
    /// only when cleanContents is true. Id 0 means a new document: the code walks -1, -2 and so on.
    /// It takes the first folder that is missing, holds no files, or has had no write in the last
    /// 20 seconds. Example: -1 has a file written 5 seconds ago and -2 does not exist, so
    /// .../config/-2 is created.
    /// </summary>
    public string GetStorePath ( string configurationName , int documentId , bool cleanContents = false )
    {
      KeepWatchDogObserverAlive();

      string storePath = Path.Combine(GetBasePath() , FileSystem.RemoveInvalidCharsFromPath(configurationName) ,
                                      documentId.ToString());

      // Get new DocumentId (0)
      if (documentId == 0)
      {
        // Forced off, so a reused idle folder keeps its files. Only top-level files are checked,
        // not subfolders.
        cleanContents = false;

        while (true)
        {
          documentId--;
          storePath = Path.Combine(GetBasePath() , FileSystem.RemoveInvalidCharsFromPath(configurationName) ,
                                   documentId.ToString());

          if (!Directory.Exists(storePath))
          {
            break;
          }
          else
          {
            var directoryInfo = new DirectoryInfo(storePath);

            // Directory empty
            if (directoryInfo.GetFiles().Length == 0)
            {
              break;
            }

            // Directory not empty and no Write operation during the last 20seconds
            var isOldDirectory = true;
            foreach (var fileInfo in directoryInfo.EnumerateFiles())
            {
              if (fileInfo.LastWriteTime >= DateTime.Now.AddSeconds(-20))
              {
                isOldDirectory = false;
              }
            }

            if (isOldDirectory)
            {
              break;
            }

            // Ok, same directory is occupied
          }
        }
      }


      if (!Directory.Exists(storePath))
        Directory.CreateDirectory(storePath);
      else if (cleanContents)
        FileSystem.CleanTemporaryDirectory(storePath);

      return storePath;
    }

    /// <summary>
    /// On Windows the named mutex is system-wide, so isNewProcessInstance is true only when no other
    /// process holds a mutex of that name; Mono shares no named mutex between processes, so the
    /// observer's id file is checked as well. Only then is the observer executable started next to
    /// this assembly.
    /// </summary>
    public void KeepWatchDogObserverAlive ()
    {
      var isNewProcessInstance = false;

      var executingAssemblyPath = Path.GetDirectoryName( Assembly.GetAssembly( typeof ( WatchDog ) ).Location );

      try
      {
        // initiallyOwned is false and the handle is released when the using block ends. The mutex
        // therefore only tests whether another holder exists; this process does not keep it. Any
        // failure, including a missing executable, is logged and swallowed.
        using (var mutex = new Mutex(false , "{64FAC2F0-9D63-4b05-95E1-2D378C24AB62}" , out isNewProcessInstance))
        {
          if (isNewProcessInstance && !IsObserverRunning())
            Process.Start( Path.Combine( executingAssemblyPath , "ArchiveXplorerObserver.exe" ) );
        }
      }
      catch (Exception ex)
      {
        _Log.ErrorFormat("Failed to start the Observer: {0}" , ex.Message);
      }
    }

    /// <summary>The file in which the running observer leaves its process id.</summary>
    public static string ObserverIdFile
    {
      get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ArchiveXplorerObserver.pid"); }
    }

    /// <summary>
    /// True when the process named in the id file runs and started before the file was written,
    /// so that a later process with a reused id does not count.
    /// </summary>
    public static bool IsObserverRunning()
    {
      try
      {
        // Any failure lands in the catch and counts as not running: no id file, text that cannot
        // be read as an id, no process with that id, or no access to its start time.
        var process = Process.GetProcessById(File.ReadAllText(ObserverIdFile).ToInt());
        return !process.HasExited && process.StartTime <= File.GetLastWriteTime(ObserverIdFile);
      }
      catch (Exception)
      {
        return false;
      }
    }

    #endregion

    #region CreateSyncFile

    /// <summary>
    /// Erstellt ein Sync File
    /// </summary>
    /// <param name="fullPath">Full Path to file</param>
    /// <param name="fileCabinetGuid">Full qualified containername</param>
    /// <param name="metadataCollection"></param>
    /// <param name="documentId"></param>
    [Localizable(false)]
    public void CreateSyncFile(string fullPath, Guid fileCabinetGuid,
                               MetadataCollection metadataCollection, int documentId)
    {
      // Writes fullPath + ".sync" (no metadata) or ".nsync" (with metadata) as XML. The file holds
      // AXFS/Sync with DocumentId, FileCabinet and, for .nsync, Metadata elements with field and
      // value attributes. The handlers look only for .sync partners, so an .nsync file never pairs
      // with its document. Every exception, including the rethrown AXSYNC one, ends in the outer
      // catch, so callers never see a failure. A .sync file already written stays when the AXSYNC
      // step fails.
      _Log.DebugFormat("Create SYNC-File for file '{0}' with DocId: {1}", fullPath, documentId);

      try
      {
        bool isNewMetaData = (metadataCollection != null);

        string syncFileName = fullPath + (isNewMetaData ? ".nsync" : ".sync");

        XElement xml = new XElement("AXFS");
        XElement sync = new XElement("Sync");
        sync.SetElementValue("DocumentId", documentId);
        sync.SetElementValue("FileCabinet", fileCabinetGuid.ToString());


        if (isNewMetaData)
        {
          XElement mdCollection = new XElement("MetadataCollection");

          foreach (Metadata md in metadataCollection)
          {
            XElement xeMd = new XElement("Metadata");
            xeMd.SetAttributeValue("field", md.FieldName);
            xeMd.SetAttributeValue("value", md.FieldValue);
            mdCollection.Add(xeMd);
          }

          sync.Add(mdCollection);
        }

        xml.Add(sync);

        // Save replaces an existing file of that name; this is how DocumentChangedTask points a
        // document at a new id.
        xml.Save(syncFileName);

        try
        {
          CreateAxSyncFile(fullPath, documentId);
        }
        catch (Exception ex)
        {
          _Log.Error("Cannot create AXSYNC file" , ex);
          throw;
        }
      }
      catch (Exception ex)
      {
        _Log.Error("Cannot create SyncFile. " , ex);
      }
    }

    #endregion
    #endregion
    #region private methods

    #region CreateAxSyncFile

    /// <summary>
    /// Writes the document's full path into &lt;id&gt;.axsync in the SYNC folder, replacing any
    /// earlier file of that name. Ids below 1, such as the 0 and negative ids of new documents, get
    /// a random 10-character name instead. Example: id 42 gives
    /// ...\ArchiveXplorer\AXFSSYNC\42.axsync.
    /// </summary>
    private void CreateAxSyncFile(string fullpath, int documentId)
    {
      string id = documentId.ToString();
      if (documentId < 1) // random id for new documents
        id = StringHelper.GetRandomString(10);

      // GetBasePath has no trailing separator, so this yields a sibling folder "...\AXFS" + "SYNC"
      // rather than a subfolder; the watcher thread builds the same path. The folder is created
      // here too, since an observer that has just been started may not have created it yet.
      var axsyncFileName = Path.Combine(GetBasePath() + "SYNC", string.Format("{0}.axsync", id));
      Directory.CreateDirectory(GetBasePath() + "SYNC");
      File.WriteAllText(axsyncFileName, fullpath);

    }

    #endregion

    #region WatcherThread

    private Thread _watcherThread;
    private CancellationToken _cancellationToken;

    [Localizable(false)]
    private void WatcherThread()
    {
      // Makes sure the observed folder exists, builds the watcher and subscribes all three
      // handlers before enabling events. It then starts the cleanup task and idles until the run
      // flag clears. On the way out it cancels the token before disabling and disposing the
      // watcher.
      _Log.Debug("WatcherThread() invoked");

      _Log.Debug("Create FileSystemWatcher");

      if (!(Directory.Exists(_observedPath)))
        Directory.CreateDirectory(_observedPath);

      // AlternativeFileWatcher bzw. ObservingFileSystemWatcher verwenden
      // Alternative
      IObserverWatcher fileWatcher;

      if (UseAlternativeWatcher)
      {
        _Log.Info("Alternative Watch Mode (FileSystemWatcher)");
        fileWatcher = new ObserverFileSystemWatcher(_observedPath, "*.*");
      }
      else
      {
        // Default
        _Log.Info("Default Watch Mode (AXSyncWatcher)");
        const string WATCHFOLDER = "SYNC";
        // Uses the same concatenation as CreateAxSyncFile, so the watched folder is where the
        // .axsync files are written.
        var path = _observedPath + WATCHFOLDER;
        if (!(Directory.Exists(path)))
          Directory.CreateDirectory(path);

        fileWatcher = new FileFolderWatcher(path, "*.*");
      }
    

      // Document copies sit in configuration and document-id subfolders, so subdirectories must be
      // watched.
      fileWatcher.IncludeSubdirectories = true;

      fileWatcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.Size | NotifyFilters.LastWrite |
                                 NotifyFilters.CreationTime;

      fileWatcher.Changed += FswOnChanged;
      fileWatcher.Created += FswOnCreated;
      fileWatcher.Deleted += FswOnDeleted;


      fileWatcher.EnableRaisingEvents = true;

      _Log.Debug("Start Task: UnlockUnusedFilesTask");
      // The token only keeps the task from starting if already cancelled; the task itself polls
      // the token to end.
      Task.Factory.StartNew(UnlockUnusedFilesTask, _cancellationToken);

      _Log.Debug("Entering Watcher loop");

      while (_watcherThreadStarted)
      {
        while (_watcherThreadPaused)
          Thread.Sleep(_waitInterval);

        Thread.Sleep(_waitInterval);
      }

      _Log.Debug("Exited Watcher loop. Now canceling other threads and tasks.");

      _cancellationTokenSource.Cancel();

      fileWatcher.EnableRaisingEvents = false;

      fileWatcher.Dispose();


      _Log.Debug("Exiting WatcherThread.");
    }

    #region DocumentChangedTask

    // ReSharper disable once FunctionComplexityOverflow
    private void DocumentChangedTask(Guid fileCabinetGuid, int documentId, string documentFullPath)
    {
      // Runs on a pool thread started by FswOnChanged. It requires the .sync file and logs in
      // again. With versioning on, it asks the user through a modal dialog shown from this thread;
      // with versioning off, it overwrites directly. Overwrite updates the stored file between an
      // unlock and a relock. NewVersion stores a version and rewrites the .sync with the returned
      // id. None, from a cancelled dialog, stores nothing. Every failure becomes an error
      // notification, and the finally block always frees the path for the next change.
      _Log.DebugFormat("DocId: {0} Path: {1}", documentId, documentFullPath);

      try
      {

        var syncFileInfo = new FileInfo(documentFullPath + ".sync");
        if ( !syncFileInfo.Exists )
          throw new FileNotFoundException("SYNC file not found!");

        // "Relogin"
        DmsLogin();


        var newDocumentVersion = new DocumentVersion();
        bool versioningEnabled = DmsProxy.IsVersioningActivated(fileCabinetGuid);

        DocumentChangedDialogResult result = versioningEnabled ? DocumentChangedDialogResult.None : DocumentChangedDialogResult.Overwrite;

        if (versioningEnabled)
        {
          // Fetch current version
          newDocumentVersion = DmsProxy.GetCurrentDocumentVersion(fileCabinetGuid, documentId);
          result = ShowFileChangedDialog(documentFullPath, ref newDocumentVersion);
        }

        _Log.DebugFormat("VersionDialog.Result = {0}", result);

        // Fetch current document!
        var document = DmsProxy.GetDocumentFromFileCabinet(fileCabinetGuid, documentId);
        document.Files = new List<string> {documentFullPath};

        // No Version (Data changed, Document NOT changed [.dat or .ixx file])
        if (result == DocumentChangedDialogResult.Overwrite)
        {
          // A DMS modification newer than the .sync file's last write is only logged; the
          // overwrite still goes ahead.
          if (document.ModificationDate > syncFileInfo.LastWriteTime)
          {
            _Log.DebugFormat("Conflict. DMS.LastModification: {0} SYNC.LastModification: {1}",
                             document.ModificationDate, syncFileInfo.LastWriteTime);
          }

          // Version: Overwrite
          if (result == DocumentChangedDialogResult.Overwrite)
          {
            _Log.DebugFormat("Update existing document");

            // Relocks only if the unlock succeeded. If UpdateDocument throws, the relock is
            // skipped, so the document stays unlocked and the outer catch reports the failure.
            bool recreateLock = false;

            try
            {
              DmsProxy.UnlockDocument(fileCabinetGuid, documentId);
              recreateLock = true;
            }
            catch (Exception ex)
            {
              _Log.Error("Unlock before UpdateDocument(): " + ex.Message);
            }

            DmsProxy.UpdateDocument(fileCabinetGuid, document, UpdateMode.VersionFileOnly);

            if (recreateLock)
            {
              try
              {
                DmsProxy.LockDocument(fileCabinetGuid, documentId);
              }
              catch (Exception ex)
              {
                _Log.Error("Lock after UpdateDocument(): " + ex.Message);
              }
            }
            OnWatcherNotification(Resources.AXWD_DocumentChanged_StoreSucessMsg, NotificationInfo.NotificationIcon.Info);
          }

        }

        // Version create new version
        if (result == DocumentChangedDialogResult.NewVersion)
        {
          _Log.DebugFormat("Create new Version for document");
          int newDocId = DmsProxy.StoreDocumentVersion(fileCabinetGuid, document, newDocumentVersion);

          // Rewrites the .sync and .axsync files with the returned id, so the next change targets
          // the new version. This happens even when newDocId is not positive, though no success
          // notice is then raised.
          CreateSyncFile(documentFullPath, fileCabinetGuid, null, newDocId);


          if (newDocId > 0)
            OnWatcherNotification(Resources.AXWD_DocumentChanged_StoreSucessMsg, NotificationInfo.NotificationIcon.Info);
        }

        // Version: Multifile / NewData / New Version - no supported, we only work with images...
        // Create new version with new metadata: No, just images!
        if (result == DocumentChangedDialogResult.NewDocument)
        {
          MessageBox.Show("Document Change, create a new document. Unsupported!!!");
        }
      }
      catch (Exception ex)
      {
        _Log.Error(ex.Message);
        OnWatcherNotification(string.Format(Resources.AXWD_DocumentChanged_StoreFailMsg, ex.Message), NotificationInfo.NotificationIcon.Error);
      }
      finally
      {
        string ignoredFile;
        if (!_ignoreFileChangedEvent.TryRemove(documentFullPath, out ignoredFile))
          _Log.DebugFormat("Cannot remove the item from the _ignoreFileChangedEvent-Collection: {0}", documentFullPath);
      }
    }

    #endregion

    #region UnlockUnusedFilesTask

    [Localizable(false)]
    private void UnlockUnusedFilesTask()
    {
      // Sleeps a minute in 100 ms steps, then unlocks and deletes queued files that are no longer
      // open. When the schedule is due, it also deletes aged or empty files under the observed
      // folder. Cancellation is checked at each step but does not cut the sleep short, so the task
      // returns only after the full minute.
      var canRun = true;

      while (canRun)
      {
        for(var i=0;i<600;i++)
        {
          Thread.Sleep(100);
          if (_cancellationToken.IsCancellationRequested) 
            canRun = false;
        }
        
        if ( !canRun ) return;

        // Collection of locked files to refill after termination
        var lockedFiles = new List<LockedFileInfo>();

        #region Free locked files

        while (!_lockedFiles.IsEmpty)
        {
          LockedFileInfo item;

          // TryTake can fail when another thread empties the bag first; the loop then rechecks
          // IsEmpty.
          if (!_lockedFiles.TryTake(out item))
            continue;

          if (FileSystem.IsFileInUse(item.FullPath))
          {
            _Log.DebugFormat("FileInUse: {0}", item.FullPath);
            lockedFiles.Add(item);
          }
          else
          {
            try
            {
              DmsLogin();

              _Log.DebugFormat("FileUnused: {0}" , item.FullPath);

              _Log.DebugFormat("UnlockDocument FC: {0}   ID: {1}" , item.Document.FileCabinetGuid ,
                               item.Document.DocumentId);
              // The unlock comes before the file is deleted; a failed unlock keeps the file for
              // the next pass.
              DmsProxy.UnlockDocument(item.Document.FileCabinetGuid, item.Document.DocumentId);
            }
            catch (Exception ex)
            {
              _Log.Error(ex.Message, ex);
              lockedFiles.Add(item);
              continue;
            }

            try
            {
              _Log.Debug("Delete document file");
              // A delete failure is only logged. The document is already unlocked and the item is
              // not queued again, so the file is left to the age-based cleanup.
              File.Delete(item.FullPath);
              _Log.Debug("Delete .sync file");
              File.Delete(item.FullPath + ".sync");
            }
            catch (Exception ex)
            {
              _Log.Error(ex.Message, ex);
            }
          }

          if (_cancellationToken.IsCancellationRequested)
          {
            canRun = false;
            break;
          }
        }

        // Re-Enqueue still used files...
        if (lockedFiles.Count > 0)
        {
          lockedFiles.ForEach(lfi => _lockedFiles.Add(lfi));
        }

        #endregion

        #region Cleanup obsolte temporary filesystem files

        // Checked once per one-minute wake-up. With the default 2 minutes, a run at 10:01
        // schedules 10:03 and happens on the first wake-up at or after that time.
        if (_nextCleanupDateTime < DateTime.Now)
        {
          _nextCleanupDateTime = DateTime.Now + CleanUpInterval;

          // Suche Recursive nach allen Dateien
          var files = Directory.GetFiles(_observedPath, "*.*", SearchOption.AllDirectories);
          // Example at 10:00 with defaults: anything last written before 9:59 is deleted, and a
          // zero-length file is deleted if last written before 9:59:30.
          var oldestFileDateTime = DateTime.Now - MaximumFileLifecycle;
          var oldestEmptyFileDateTime = DateTime.Now - EmptyFileMaximumLifecycle;

          _Log.DebugFormat("Cleanup files older {0}. OverallCount: {1}", oldestFileDateTime.ToShortTimeString(),
                           files.Length);

          foreach (var file in files)
          {
            if (_cancellationToken.IsCancellationRequested)
            {
              canRun = false;
              break;
            }

            var deleteIt = false;

            var fileInfo = new FileInfo(file);

            // Skip .sync-files
            if (fileInfo.Extension == ".sync") {
              continue;
            }

            // Skip files in use
            if (FileSystem.IsFileInUse(fileInfo.FullName))
            {
              continue;
            }

            if (fileInfo.LastWriteTime < oldestFileDateTime)
            {
              _Log.DebugFormat("MaxAge reached, deleting {0}", fileInfo.Name);
              deleteIt = true;
            }
            else if (fileInfo.Length == 0 && fileInfo.LastWriteTime < oldestEmptyFileDateTime)
            {
              _Log.DebugFormat("FileSize is 0 (zero) bytes, deleting {0}", fileInfo.Name);
              deleteIt = true;
            }
              
            if ( deleteIt )
            {
              // Delete() versagt bei ReadOnly Dateien

              bool deleteFailed = false;

              try // Löschen
              {
                var attribute = File.GetAttributes(fileInfo.FullName);

                if ( (attribute & FileAttributes.ReadOnly) != 0 )
                {
                  _Log.Debug(fileInfo.Name + " is ReadOnly. Removing the ReadOnly-Attribute");
                  attribute = attribute & ~FileAttributes.ReadOnly;
                  File.SetAttributes(fileInfo.FullName, attribute);
                }

                fileInfo.Delete();

                // GetFiles counts only top-level files, and Delete(true) also removes any
                // subfolders. This runs before the .sync partner is deleted, so a folder holding a
                // document and its .sync is kept.
                if (fileInfo.Directory.GetFiles().Length == 0)
                  fileInfo.Directory.Delete(true);
              }
              catch (Exception ex)
              {
                deleteFailed = true;
                _Log.Error(fileInfo.FullName + " cannot be deleted. " + ex.Message + " " + ex.StackTrace);
              }

              if (!deleteFailed)
              {
                string syncFileName;
                string documentFileName;

                // Called only for its out values. For a document path the partner is path +
                // ".sync"; for an .nsync file the result names path + ".nsync.sync".
                IsFilePair(fileInfo.FullName , ".sync" , out syncFileName , out documentFileName);

                try
                {
                  // Delete sync file
                  if (File.Exists(syncFileName))
                  {
                    _Log.Debug("Delete associated sync-file");
                    File.Delete(syncFileName);
                  }
                }
                catch (Exception ex)
                {
                  _Log.Error(syncFileName + " cannot be deleted. " + ex.Message);
                }
              }
            }
            
          }
        }

        #endregion
      }
    }

    #endregion

    #region FSW Events

    [Localizable(false)]
    private void FswOnCreated(object sender, FileSystemEventArgs e)
    {
      // Ignores .nsync files and goes on only once both a document and its .sync exist, whichever
      // appeared second. It registers the document as relevant and holds back Changed events for
      // the created path. It reads the id and cabinet from the .sync; if the document is already
      // open, it fetches the document, queues it and locks it.
      string extension = System.IO.Path.GetExtension(e.FullPath);
      
      // no relevant files, leave
      if (extension.Equals(".nsync")) return;

      // Check for file pair: document && sync file
      
      string syncFileName;
      string documentFileName;

      // Example: a.pdf.sync created while a.pdf exists yields document a.pdf. If a.pdf is created
      // before its .sync exists, the check returns false here.
      if ( !IsFilePair(e.FullPath , ".sync" , out syncFileName , out documentFileName) ) return;

      // File is a relevant file (has .sync file)
      // if not on list, add it
      if (!_relevantFiles.ContainsKey(documentFileName))
      {
        var add = _relevantFiles.TryAdd( documentFileName , documentFileName );
        _Log.DebugFormat("Adding [Sucess = {0}] file to relevant file list: {1} ", add , documentFileName);
      }

      // Delay changed event after creation
      _delayChangedEventAfterCreation.TryAdd(e.FullPath , DateTime.Now + _delayAfterCreation); // Wann kann „Changed“ aufgerufen werden, dann aufgrund der Prüfung „Changed“-Event unterdrücken

      #region Log

      _Log.DebugFormat("ChangeType: {0}  Path: {1}", e.ChangeType, e.FullPath);

      #endregion

      _Log.Debug("Loading sync-file");

      try
      {
        using ( Stream syncFile = OpenSyncFile( syncFileName ) )
        {
          // Thrown on a file-watcher thread, it is caught below and logged.
          if ( syncFile == null ) throw new Exception("Cannot open sync file");

          XElement xe = XElement.Load(syncFile);

          #region Document locking

          // Dokument is locked, find it's document id
          _Log.Debug("Check if document is in use");
          if (FileSystem.IsFileInUse(documentFileName))
          {
            try
            {
              DmsLogin();

              _Log.Debug("Used Document: Get information about document to lock it");
              int documentId = xe.Element("Sync").Element("DocumentId").Value.ToInt();
              var fileCabinetGuid = new Guid(xe.Element("Sync").Element("FileCabinet").Value);

              _Log.Debug("Used Document: Get Document from Docuware");
              var document = DmsProxy.GetDocumentFromFileCabinet(fileCabinetGuid, documentId);

              // Queued before LockDocument, so a failed lock still leaves the item for the cleanup
              // task, which will try to unlock and delete it once the file is closed.
              _lockedFiles.Add(new LockedFileInfo
                               {
                                 FullPath = documentFileName,
                                 Document = document
                               });

              _Log.DebugFormat("LockDocument FC: {0}   ID: {1}", fileCabinetGuid, documentId);
              DmsProxy.LockDocument(fileCabinetGuid, documentId);
            }
            catch (Exception ex)
            {
              _Log.Error("Error locking document.", ex);
            }
          }

          #endregion
        
          syncFile.Close();
        }
      }
      catch (Exception ex)
      {
        _Log.Error("Cannot read sync file.", ex);
      }
    }

    /// <summary>
    /// Passes only a document (not .sync or .nsync) that has a .sync partner, is registered as
    /// relevant, is past its creation delay and has no store in progress. It then marks the path,
    /// reads id and cabinet from the .sync and hands them to DocumentChangedTask. Example: a.pdf
    /// created at 10:00:00 has changes dropped until 10:00:04 with the default delay. The first
    /// later change removes the delay entry and goes on.
    /// </summary>
    [Localizable(false)]
    private void FswOnChanged(object sender, FileSystemEventArgs e)
    {
      // no relevant files, leave
      if (Path.GetExtension(e.FullPath).Equals(".sync") || Path.GetExtension(e.FullPath).Equals(".nsync")) return;

      // Check for file pair: document && sync file
      string syncFileName;
      string documentFileName;

      if (!IsFilePair(e.FullPath , ".sync" , out syncFileName , out documentFileName))
      {
        _Log.Debug("No file pair: " + e.FullPath);
        return;
      }

      // Check if file is allready on list of relevant files
      if (!_relevantFiles.ContainsKey(e.FullPath))
      {
        _Log.DebugFormat("File is not on the list of relevant files: {0}", e.FullPath);
        return;
      }

      // is the changed event to be ignored
      if ( _delayChangedEventAfterCreation.ContainsKey( e.FullPath ) )
      {
        DateTime delayedUntil;
        // If another event removed the entry meanwhile, TryGetValue fails and the delay is treated
        // as over.
        if ( _delayChangedEventAfterCreation.TryGetValue( e.FullPath , out delayedUntil ) )
        {
          if ( DateTime.Now < delayedUntil )
            return;
        }

        _delayChangedEventAfterCreation.TryRemove( e.FullPath , out delayedUntil);
      }

      if (_ignoreFileChangedEvent.ContainsKey(e.FullPath))
      {
        _Log.DebugFormat("File is in progress and will be ignored: {0}", e.Name);
        return;
      }

      _ignoreFileChangedEvent.TryAdd( e.FullPath , e.Name ); // Gib Editor Zeit

      #region Log

      _Log.DebugFormat("ChangeType: {0}  Path: {1}" , e.ChangeType , e.FullPath);

      #endregion

      try
      {
        using ( Stream syncFile = OpenSyncFile( syncFileName ) )
        {
          if ( syncFile == null ) throw new Exception("Cannot open sync file");

          XElement xe = XElement.Load(syncFile);

          int documentId = xe.Element("Sync").Element("DocumentId").Value.ToInt();
          var fileCabinetGuid = new Guid(xe.Element("Sync").Element("FileCabinet").Value);

          {
            Task.Factory.StartNew( () => DocumentChangedTask( fileCabinetGuid , documentId , e.FullPath ) );
          }

          syncFile.Close();
        }
      }
      catch (Exception ex)
      {
        // No store was started, so the next change of the file is taken again.
        _Log.Error(ex.Message, ex);
        string notUsed;
        _ignoreFileChangedEvent.TryRemove(e.FullPath, out notUsed);
      }
    }

    /// <summary>
    /// Removes only the relevant-file entry. Deleting a .sync removes nothing here, since the list
    /// holds document paths, and delay and in-progress entries are left untouched.
    /// </summary>
    private void FswOnDeleted(object sender, FileSystemEventArgs e)
    {
      _Log.DebugFormat("{0} the file {1}", e.ChangeType, e.Name);

      if (_relevantFiles.ContainsKey(e.FullPath))
      {
        String notUsed;
        var remove = _relevantFiles.TryRemove( e.FullPath , out notUsed );
        _Log.DebugFormat("Removing [Sucess = {0}] from relevant files list: {1}", remove, e.FullPath);
      }
    }

    #endregion

    #endregion

    #region Methods

    /// <summary>
    /// Works from either side of a pair, with a case-sensitive extension match. "C:\x\a.pdf.sync"
    /// yields document "C:\x\a.pdf" and returns true if that file exists. "C:\x\a.pdf" yields sync
    /// "C:\x\a.pdf.sync" and returns true if that file exists. Both out values are set even when
    /// false is returned.
    /// </summary>
    private bool IsFilePair(string fullPath, string extensionToCheck , out string syncFileName , out string documentFileName)
    {
      var sourceExtension = Path.GetExtension(fullPath);

      if ( sourceExtension.Equals( extensionToCheck ) )
      {
        syncFileName = fullPath;
        documentFileName = fullPath.Substring(0, fullPath.Length - sourceExtension.Length);
        return File.Exists( documentFileName );
      }

      syncFileName = fullPath + extensionToCheck;
      documentFileName = fullPath;
      return File.Exists( syncFileName );
    }

    [Localizable(false)]
    private string GetBasePath()
    {
      // Example: "D:\Profiles\%username%" gives D:\Profiles\<user name>\ArchiveXplorer\AXFS, with
      // no trailing separator.
      if (string.IsNullOrWhiteSpace(_fixedBasePath))
        _fixedBasePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);

      _fixedBasePath = _fixedBasePath.Replace("%username%", Environment.UserName);

      return Path.Combine(_fixedBasePath, "ArchiveXplorer", "AXFS" );
    }

    private Stream OpenSyncFile(string syncFile)
    {
      // While the file is in use it waits in 500 ms steps and breaks after the seventh sleep, so
      // it waits about 3.5 seconds at most. It then opens the file anyway for reading, sharing
      // ReadWrite. Any exception is logged and null returned, which both callers turn into an
      // exception of their own.
      Stream stream = null;

      try
      {
        int retryCount = 0;

        while (FileSystem.IsFileInUse(syncFile))
        {
          retryCount++;

          _Log.DebugFormat("Waiting for sync-file to be closed. RetryCount: {0}", retryCount);

          Thread.Sleep(500);

          if (retryCount > 6)
          {
            break;
          }
        }

        // Open sync file
        stream = File.Open(syncFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
      }
      catch (Exception ex)
      {
        _Log.Error("Cannot open sync-file.", ex);
      }

      return stream;
    }

    /// <summary>
    /// Convenience function to show the DocumentChangedDialog
    /// </summary>
    /// <param name="filename">The path to the changed file</param>
    /// <param name="currentVersion">The current version of the file</param>
    /// <param name="dialogMode">the mode in which to show the dialog (changed or new file)</param>
    /// <returns>The dialog result</returns>
    public DocumentChangedDialogResult ShowFileChangedDialog(string filename, ref DocumentVersion currentVersion, DocumentChangedDialogMode dialogMode = DocumentChangedDialogMode.Version)
    {
      // Without a current version the dialog is built with no versions. With one, it proposes a
      // copy raised by a major increment, leaving the caller's object as it was. currentVersion is
      // set to dialog.NewVersion however the dialog closes, and anything but OK returns None.
      DocumentVersion newVersion = null;

      if (currentVersion != null)
      {
        newVersion = new DocumentVersion(currentVersion.Major, currentVersion.Minor);
        newVersion.Increment(DocumentVersion.Incrementation.Major);
      }

      using (var dialog = currentVersion == null ? new DocumentChangedDialog() : 
                                              new DocumentChangedDialog(currentVersion, newVersion, dialogMode))
      {
        dialog.StartPosition = FormStartPosition.CenterScreen;
        dialog.FileName = Path.GetFileName(filename);

        var result = dialog.ShowDialog();
        currentVersion = dialog.NewVersion;

        return result == DialogResult.OK ? dialog.Result : DocumentChangedDialogResult.None;
      }
    }

    public void DmsLogin()
    {
      // Logs in again with the proxy's own Organization on each call; callers do this before each
      // batch of DMS calls.
      if ( DmsProxy == null ) return;
      DmsProxy.Login( DmsProxy.Organization );
    }

    #region Inner Classes

    /// <summary>
    /// Payload of WatcherNotification: a message text and the icon to show with it.
    /// </summary>
    public class NotificationInfo
    {
      public NotificationInfo(string message, NotificationIcon icon)
      {
        Message = message;
        Icon = icon;
      }

      public string Message { get; set; }
      public NotificationIcon Icon { get; set; }

      public enum NotificationIcon
      {
        Info = 0,
        Question,
        Warning,
        Error
      }

    }

    #endregion

    #endregion

    #endregion

    #endregion
  }
}
