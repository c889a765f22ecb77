/*
 * Stores a file that was saved or copied into an archive folder. The constructor resolves a store
 * directory and starts a background worker at once, so creating the object is all a caller needs
 * to do. The worker briefly polls that directory for the named file, falling back to same-named
 * files with other extensions or to every file in the directory. Each file found goes through the
 * store dialog with criteria derived from the folder's path, is copied to its document's store
 * path, is registered for syncing and is removed. The last document id is kept in a field that the
 * completion handler reads to pick its message.
 */
using Telmevio.ArchiveXplorer.WatchDog;
using Telmevio.Docuware.Dialogs;
using log4net;
using LogicNP.EZShellExtensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using File = System.IO.File;

namespace Telmevio.ArchiveXplorer
{
/// <summary>
/// Used for copying or moving a file to ArchiveXplorer
/// </summary>
internal class FileSaveHelper
{
    private BackgroundWorker _worker;
    private ArchiveXplorerFolder _folder;
    private string _filename;
    private int _documentId;
    private string _storeBasePath;
    private int _randomId;

    public FileSaveHelper(ArchiveXplorerFolder folder, string filename)
    {
        _randomId = 0;
        _folder = folder;
        _filename = filename;
        _documentId = 0;
        // The first store path is resolved with id 0. After a successful store, the worker
        // resolves it again with the real document id.
        _storeBasePath = WatchDog.WatchDog.Observer.GetStorePath(folder.configName, _randomId, false);
        _worker = new BackgroundWorker();
        _worker.DoWork += WorkerOnWork;
        _worker.RunWorkerCompleted += WorkerOnCompleted;
        _worker.RunWorkerAsync();
    }

    private void WorkerOnWork(object sender, DoWorkEventArgs e)
    {
        // The result defaults to 0, so a run that stores nothing reports the same as a failed
        // store.
        e.Result = 0;
        var emptyResultCount = 0;
        const int maxCountOfEmptyResult = 2;
        var path = Path.Combine(_storeBasePath, _filename);
        ArchiveXplorerFolder.Log.DebugFormat("File will be stored to: {0}", path);
        List<string> pathList = new List<string>();

        // A missing file and an empty one both count as not ready. With two attempts and a
        // one-second sleep each, the wait lasts about two seconds before the collected paths are
        // used.
        while ((!File.Exists(path) || new FileInfo(path).Length == 0) && emptyResultCount < maxCountOfEmptyResult)
        {
            ArchiveXplorerFolder.Log.DebugFormat("Waiting for file {0}. Attempt: {1}", path, emptyResultCount);
            Thread.Sleep(1000);

            // With no extension, the newest "name.*" file is taken. Replacing path with it means a
            // later pass goes through the extension branches instead.
            if (string.IsNullOrWhiteSpace(Path.GetExtension(path)))
            {
                ArchiveXplorerFolder.Log.DebugFormat("File {0} has no extension. Trying to determine one", path);
                var lastFile = LastModifiedFileWithDefinedName(_filename);

                if (lastFile != null)
                {
                    path = lastFile.FullName;

                    if (File.Exists(path))
                        pathList.Add(path);
                }
                else
                {
                    // If no match is found, every file in the path's parent directory is
                    // collected; for example, "C:\Store\Report" lists "C:\Store".
                    var tempPath = path.TrimEnd('\\');
                    tempPath = tempPath.Substring(0, tempPath.LastIndexOf('\\'));
                    var directory = new DirectoryInfo(tempPath);

                    if (directory.Exists && directory.GetFiles().Length != 0)
                    {
                        pathList.AddRange(directory.EnumerateFiles().Select(file => file.FullName));
                    }
                }
            }
            else if (!string.IsNullOrWhiteSpace(Path.GetExtension(path)) && !File.Exists(path))
            {
                ArchiveXplorerFolder.Log.DebugFormat("File {0} has wrong extension. Trying to determine correct one", path);
                // Covers a file saved with a different extension: if "Report.doc" is missing but
                // "Report.docx" exists, path becomes the .docx file in the store directory.
                var correctFile = LastModifiedFileWithDefinedName(Path.GetFileNameWithoutExtension(_filename));

                if (correctFile != null)
                {
                    path = Path.Combine(_storeBasePath, correctFile.Name);

                    if (File.Exists(path))
                        pathList.Add(path);
                }
                else
                {
                    var tempPath = path.TrimEnd('\\');
                    tempPath = tempPath.Substring(0, tempPath.LastIndexOf('\\'));
                    var directory = new DirectoryInfo(tempPath);

                    if (directory.Exists && directory.GetFiles().Length != 0)
                    {
                        pathList.AddRange(directory.EnumerateFiles().Select(file => file.FullName));
                    }
                }
            }
            else
            {
                if (File.Exists(path))
                    pathList.Add(path);
            }

            // Paths found in both passes are stored once.
            emptyResultCount++;
        }

        // A file written before the first poll, or in the moment after the last, is stored as it is.
        if (pathList.Count == 0 && File.Exists(path))
            pathList.Add(path);

        foreach (var tempPath in pathList.Distinct())
        {
            if (File.Exists(tempPath))
            {
                var profile = LegacySettingsProvider.Configs.GetProfile(_folder.configName);
                // Criteria come from the folder's internal path. When the profile names a
                // file-name field, that field is set to the file name without its extension.
                var coll = _folder.GetPathRelatedCriteria(false, _folder.internalPath, false, false, false);

                if (!string.IsNullOrWhiteSpace(profile.FileNameField))
                    coll.SetValue(profile.FileNameField, Path.GetFileNameWithoutExtension(tempPath), true);

                _folder.AddFilePropertyRelatedItems(coll, new FileInfo(tempPath), true);
                ArchiveXplorerFolder.Log.DebugFormat("Internal Path for file: {0} is {1}", tempPath, _folder.internalPath);
                // The returned id is positive only when the document was stored; zero or less
                // means nothing was archived.
                _documentId = DialogsHelper.ShowStoreDialog(
                    tempPath,
                    profile.FileCabinetGuid,
                    profile.StoreDialogGuid,
                    coll,
                    ArchiveXplorerFolder.Dms,
                    profile.ShowStoreDialog);
                ArchiveXplorerFolder.Log.DebugFormat("File will be stored {0} stored with DocId {1}", tempPath, _documentId);

                if (_documentId > 0)
                {
                    //after store dialog it is possible to store to a different node
                    _storeBasePath = WatchDog.WatchDog.Observer.GetStorePath(_folder.configName, _documentId, false);
                    // The copy overwrites any file of the same name at the document's store path
                    // before that copy is registered for syncing.
                    File.Copy(tempPath, Path.Combine(_storeBasePath, Path.GetFileName(tempPath)), true);
                    WatchDog.WatchDog.Observer.CreateSyncFile(Path.Combine(_storeBasePath, Path.GetFileName(tempPath)), profile.FileCabinetGuid, null, _documentId);
                    ArchiveXplorerFolder.AddRecentLocation(_folder.FullPath, profile.MaximumRecentLocations);
                }

                // The temporary file is always deleted, stored or not. If deletion throws, the
                // temporary path is registered for syncing instead, so the failure does not stop
                // the loop.
                try
                {
                    File.Delete(tempPath);
                }
                catch (Exception)
                {
                    WatchDog.WatchDog.Observer.CreateSyncFile(tempPath, profile.FileCabinetGuid, null, _documentId);
                }

                // Both e.Result and _documentId are overwritten for each file, so with several
                // files only the last store decides the reported outcome.
                e.Result = _documentId;
            }
            else
                ArchiveXplorerFolder.Log.DebugFormat("File not found. {0}", tempPath);
        }
    }

    private void WorkerOnCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
        // An exception thrown in WorkerOnWork arrives here as e.Error. Otherwise _documentId, not
        // e.Result, selects between the DMS error and the success message.
        if (e.Error != null)
            MessageBox.Show(
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_GeneralErrorMsg +
                e.Error.Message,
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_ErrorTitle,
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        else if(_documentId  <= 0)
            MessageBox.Show(
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_DmsErrorMsg,
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_ErrorTitle,
                MessageBoxButtons.OK,
                MessageBoxIcon.Stop);
        else
            MessageBox.Show(
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_SucessfulMsg,
                Telmevio.ArchiveXplorer.Properties.Resources.AXP_SaveFile_SucessfulTitle,
                MessageBoxButtons.OK,
                MessageBoxIcon.Information);
    }

    [Localizable(false)]
    private FileInfo LastModifiedFileWithDefinedName(string fileNameWithoutExt)
    {
        var directory = new DirectoryInfo(_storeBasePath);
        // The pattern matches the base name with any extension, top directory only, so "Report"
        // finds "Report.pdf" and "Report.docx".
        var searchString = string.Format("{0}.*", fileNameWithoutExt);
        Thread.Sleep(10);
        var result = directory.GetFiles(searchString, SearchOption.TopDirectoryOnly);

        if (result.Length == 0)
        {
            return null;
        }

        // The most recently written match wins. An empty result returns null, which sends the
        // caller to its directory-wide fallback.
        return result.OrderByDescending(f => f.LastWriteTime).First();
    }
}
}
