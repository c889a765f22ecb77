/*
 * Shows archive file cabinets as a folder tree in Windows Explorer by deriving from the LogicNP
 * NSEFolder base class. Each configured profile becomes a root folder, and its tree fields become
 * nested folder levels named after the distinct index values that the shared static Dms proxy
 * returns. Explorer drives the class through GetChildren, GetChildFromDisplayName, the menu,
 * rename, delete and drag-and-drop overrides. These turn a folder path into metadata criteria with
 * GetPathRelatedCriteria and AddFilePathRelatedItems. Documents appear as ArchiveXplorerItem
 * entries; they are downloaded to a local store path when opened and stored with metadata taken
 * from the drop location and the file properties. Static fields hand search results, version
 * history, the column set and the result limit from one folder instance to the next.
 */
using Telmevio.Docuware;
using Telmevio.Docuware.Dialogs;
using LogicNP.EZNamespaceExtensions;
using log4net;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Telmevio.Licensing;
using System.Data;
using Telmevio.ArchiveXplorer.WatchDog;
using Telmevio.Common;
using Telmevio.Imaging;
using Telmevio.Docuware.PlatformServices;
using WebInfusionUtils = Telmevio.WebInfusion.WebInfusion;
using WebInfusionResultType = Telmevio.WebInfusion.ResultType;

#pragma warning disable 67

namespace Telmevio.ArchiveXplorer
{
    /// <summary>
    /// The class identifier must match the second GUID that BrowseTo and ShowAxWindow put into
    /// their shell paths, because those paths reach this extension by that identifier.
    /// </summary>
    [Guid("0C83238F-AE09-4467-89C1-5280BDD0A319")]
    public class ArchiveXplorerFolder : NSEFolder
    {
        /// <summary>
        /// Config names that start with $AXP mark the three system folders. CurrentProfile,
        /// GetVirtualPathFromFullpath and GetChildren test for that prefix or for these exact
        /// values instead of looking a profile up by name.
        /// </summary>
        private const string SYSFOLDER_SEARCH = "$AXPSEARCH";
        private const string SYSFOLDER_HISTORY = "$AXPVHISTORY";
        private const string SYSFOLDER_RECENT = "$AXPRECENT";
        /// <summary>
        /// Search value meaning "field is empty". A path segment of "*" maps to it, ListFolder and
        /// GetPathRelatedCriteria use it to restrict tree fields, and CreateFolder and
        /// ShowStoreDialog remove entries containing it before storing.
        /// </summary>
        private const string EMPTY_STRING = "EMPTY()";
        private const string NOTEMPTY_STRING = "NOT EMPTY()";

        /// <summary>
        /// The static constructor points this logger at the ArchiveXplorer.dll.config file next to
        /// the assembly.
        /// </summary>
        internal static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// A single archive proxy shared by every folder instance. The static constructor creates
        /// it, and Connect logs it in with the credentials of whichever profile first needs a
        /// connection.
        /// </summary>
        internal static DocuwareProxyBase Dms;
        /// <summary>
        /// OnCommonDialogOKButtonClicked ignores calls before this time and sets it to now plus two
        /// seconds on each call it accepts.
        /// </summary>
        internal static DateTime CommonDialogLockTime;
        /// <summary>
        /// Cache read by GetMaxCount. LastMaxCount applies to the folder path in LastMaxPath;
        /// ShowMoreDocumentsDialog raises it, and visiting another path resets it to the profile's
        /// MaximumResults.
        /// </summary>
        internal static string LastMaxPath = null;
        internal static int LastMaxCount = 0;
        /// <summary>
        /// Filled on the first CurrentProfile read that finds a profile and not reassigned
        /// afterwards, so each folder instance keeps the profile it first resolved.
        /// </summary>
        private ArchiveProfile _currentProfile = null;
        /// <summary>
        /// The last non-empty Explorer selection, stored by OnSelectionChanged and read when a
        /// common dialog's OK button is clicked.
        /// </summary>
        private NSEItem[] selectedItems;
        /// <summary>
        /// The last config name that is not a system name. It is static so the $AXP system folders,
        /// which have no profile of their own, can resolve the profile most recently used.
        /// </summary>
        static string _lastConfigName = String.Empty;
        /// <summary>
        /// These three are static because Explorer creates a new folder instance for the search or
        /// history view. That instance reads what OpenSearchDialog or ShowVersionHistory stored
        /// here from another instance.
        /// </summary>
        private static MetadataCollection _lastSearchCriteria;
        private static IEnumerable<object> _lastSearchResults;
        private static IEnumerable<object> _lastVersionHistoryResults;

        /// <summary>
        /// A backslash path from the namespace root, such as "\Invoices\2020\Smith", whose first
        /// segment is the config or group name. Setting it does not update internalPath, so
        /// RenameFolder recomputes that field itself after changing this one.
        /// </summary>
        internal string FullPath
        {
            get { return _fullPath; }
            set { _fullPath = value; }
        }

        /// <summary>
        /// The same path passed through FileSystem.RemoveInvalidCharsFromPath, for use where a
        /// file-system-safe name is needed.
        /// </summary>
        internal string FullPathCleaned
        {
            get { return FileSystem.RemoveInvalidCharsFromPath(_fullPath); }
        }

        /// <summary>
        /// Returns the current result limit for a path. Example: with MaximumResults 100, the first
        /// call for "\Inv\2020" stores 100. If the dialog then raises it to 150, later calls for
        /// the same path return 150 until another path is asked for.
        /// </summary>
        internal static int GetMaxCount(string currentPath, ArchiveProfile p)
        {
            if (!currentPath.Equals(LastMaxPath))
            {
                LastMaxPath = currentPath;
                LastMaxCount = p.MaximumResults;
            }
            return LastMaxCount;
        }

        [Localizable(false)]
        static ArchiveXplorerFolder()
        {
            GlobalContext.Properties["Product"] = "ArchiveXplorer";
            // ConfigureAndWatch rereads the logging configuration whenever the config file
            // changes, so the log level can be changed without restarting Explorer.
            log4net.Config.XmlConfigurator.ConfigureAndWatch(new FileInfo(Path.GetDirectoryName(Assembly.GetAssembly(typeof(ArchiveXplorerFolder)).Location) + "\\ArchiveXplorer.dll.config"));
            Log.DebugFormat("{0} initiated", "ArchiveXplorer");

            // GetChildFromDisplayName and ListDocuments match window titles against these word
            // lists to tell save and open dialogs apart from Explorer windows. Adding the
            // localized words lets dialogs in those languages be recognized as well.
            LogicNP.EZNamespaceExtensions.Utils.OpenDialogWordList.Add("åbn");
            LogicNP.EZNamespaceExtensions.Utils.OpenDialogWordList.Add("einfügen");
            LogicNP.EZNamespaceExtensions.Utils.OpenDialogWordList.Add("auswählen");
            LogicNP.EZNamespaceExtensions.Utils.SaveDialogWordList.Add("gem");
            FileSystem.ApplicationName = "ArchiveXplorer";
            // Every instance shares this proxy through the static Dms field. Nothing here logs it
            // in; Connect does that on first use.
            Dms = new Telmevio.Docuware.PlatformServices.PlatformServicesProxy();
            // Builds only the system columns, because no profile is known yet. GetChildren
            // rebuilds the set with the profile's own columns before each listing.
            AddColumns(null);
        }

        string _fullPath = "";
        /// <summary>
        /// The part of FullPath below the config name, for example "2020\Smith". It is empty for
        /// config roots and system folders. Segment i holds the value of tree field Tree[i], and
        /// "*" stands for an empty field.
        /// </summary>
        internal string internalPath = "";
        string name = "";
        /// <summary>
        /// 0 for the namespace root and for group folders, 1 for a config root or system folder,
        /// and one more for each tree level below.
        /// </summary>
        int level = 0;
        internal string configName = "";
        /// <summary>
        /// Set to SYSFOLDER_RECENT for folders listed under the recent locations folder.
        /// GetColumnValueEx uses it to fill the InFolder column, and it is written by Serialize.
        /// </summary>
        internal string parentConfigName = "";

        /// <summary>
        /// The namespace root: empty path, no config, level 0.
        /// </summary>
        public ArchiveXplorerFolder() { level = 0; }
        /// <summary>
        /// Derives the display name from the last path segment and internalPath from the path and
        /// config name. Both stay fixed unless a rename changes them.
        /// </summary>
        public ArchiveXplorerFolder(string path, string config)
        {
            FullPath = path;
            name = GetNameFromPath(path);
            configName = config;
            internalPath = GetVirtualPathFromFullpath(FullPath, configName);
        }

        /// <summary>
        /// Runs the two-argument constructor first, then stores the tree level.
        /// </summary>
        public ArchiveXplorerFolder([Localizable(false)] string path, string config, int level, int maxDocumentCount)
            : this(path, config)
        {
            this.level = level;
        }

        /// <summary>
        /// level minus one, the index base used with the profile's Tree list. For a folder at level
        /// 2 it is 1, so AddFilePathRelatedItems starts filling at Tree[1] and RenameFolder edits
        /// Tree[0].
        /// </summary>
        public int TreeLevel
        {
            get { return level - 1; }
        }

        [Localizable(false)]
        private ArchiveProfile CurrentProfile
        {
            get
            {
                // Initialize runs on every read, before the cache check, so the settings provider
                // is ready even when the profile is already cached.
                LegacySettingsProvider.Configs.Initialize();
                if (String.IsNullOrWhiteSpace(configName))
                {
                    Log.Debug("ConfigName is null or empty.");
                    return null;
                }

                // System folders keep the previous _lastConfigName. The search, history and recent
                // folders therefore resolve the profile of the last real config visited.
                if (!configName.StartsWith("$AXP"))
                    _lastConfigName = configName;

                if (_currentProfile == null)
                    _currentProfile = LegacySettingsProvider.Configs.GetProfile(_lastConfigName);
                // WatchDog's store paths depend on FixedBasePath, so the value is refreshed from
                // the profile on every read that has one.
                if (_currentProfile != null)
                    WatchDog.WatchDog.Observer.FixedBasePath = _currentProfile.FixedBasePath;

                return _currentProfile;
            }
        }

        [Localizable(false)]
        private string GetNameFromPath(string path)
        {
            path = path.TrimEnd("\\".ToCharArray());
            if (String.IsNullOrWhiteSpace(path))
            {
                return path;
            }
            return path.Substring(path.LastIndexOf("\\") + 1);
        }

        [Localizable(false)]
        private static string GetVirtualPathFromFullpath(string fullPathToConvert, string configName)
        {
            if (configName.StartsWith("$AXP") || configName.Length > fullPathToConvert.Length)
                return "";

            return fullPathToConvert.TrimStart("\\".ToCharArray()).Substring(configName.Length).TrimStart("\\".ToCharArray());
        }

        #region Registration

        [ComRegisterFunction]
        static void Register(Type type)
        {
            NSEFolder.RegisterExtension(typeof(ArchiveXplorerFolder));
        }

        [ComUnregisterFunction]
        static void Unregister(Type type)
        {
            NSEFolder.UnregisterExtension(typeof(ArchiveXplorerFolder));
        }

        #endregion

        [Localizable(false)]
        public override NSETargetInfo GetNSETargetInfo()
        {
            NSEItemAttributes flags = NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEM |
                NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEMANCESTOR |
                NSEItemAttributes.NSE_ITEMATTRIBUTE_FOLDER |
                NSEItemAttributes.NSE_ITEMATTRIBUTE_LINKABLE |
                NSEItemAttributes.NSE_ITEMATTRIBUTE_BROWSABLE |
                NSEItemAttributes.NSE_ITEMATTRIBUTE_HASSUBFOLDER;

            NSETargetInfo ti = new NSETargetInfo("DocuWare", NSETarget.NSE_TARGETINFO_DEFAULT, flags);
            ti.IconFile = Path.Combine(FileSystem.GetApplicationDirectory(), "archivexplorer.ico");
            ti.IconIndex = 0;
            ti.InfoTip = "DocuWare archiveXplorer";
            ti.AddRootNodeProperty("System.Comment", "DocuWare");
            ti.AddRootNodeProperty("System.ItemTypeText", "DocuWare file cabinets");

            return (ti);
        }

        public override void GetMenuItems(GetMenuitemsEventArgs e)
        {
            if (e.Children.Length == 0)
            {
                AddBackgroundMenuItems(e);
                return;
            }
            var archiveXplorerFolder = e.Children[0] as ArchiveXplorerFolder;
            if (archiveXplorerFolder != null)
            {
                AddFolderMenuItems(e);
                return;
            }
            var archiveXplorerItem = e.Children[0] as ArchiveXplorerItem;
            if (archiveXplorerItem != null)
            {
                if (archiveXplorerItem.IsMoreDocumentsItem)
                    return;
                AddChildrenMenuItems(e);
            }
        }

        private void AddBackgroundMenuItems(GetMenuitemsEventArgs e)
        {
            if (CurrentProfile == null) return;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_NewFolder, "actionNewFolder", Properties.Resources.AXP_MenuItems_NewFolderDesc).Enabled = (level > 0);
            if (CurrentProfile.MaximumResults > 0)
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ShowAllSearchResults, "actionShowAllResults", Properties.Resources.AXP_MenuItems_ShowAllSearchResultsDesc);
        }

        [Localizable(false)]
        private void AddFolderMenuItems(GetMenuitemsEventArgs e)
        {
            // Folders listed at level 0 belong to no profile here, as the background menu does.
            if (CurrentProfile == null) return;
            // Rights are read at cabinet level (document id 0). Rename and modify index both need
            // the write-index right; the checked-out toggle shows the profile's current
            // ShowCheckedOut flag.
            List<Rights> cabinetRights = Dms.GetRights(CurrentProfile.FileCabinetGuid, 0);
            bool isWriteIndexDataEnabled = cabinetRights.Contains(Rights.DWRIGHT_WRITEINDEXDATA);
            bool showCheckedOut = CurrentProfile.ShowCheckedOut;

            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Explore, "Explore", Properties.Resources.AXP_MenuItems_ExplorerFolderDesc).DefaultItem = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_OpenSearch, "actionSearch", Properties.Resources.AXP_MenuItems_OpenSearchDesc);
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_OpenResultListWebClient, "actionOpenWebResultList", Properties.Resources.AXP_MenuItems_OpenResultListWebClientDesc).Enabled = CurrentProfile.WebClientAvailable;
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ModifyIndexdata, "actionEditIndex", Properties.Resources.AXP_MenuItems_ModifyIndexdataDesc).Enabled = isWriteIndexDataEnabled;
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_CopyFolder, "copy", Properties.Resources.AXP_MenuItems_CopyFolderDesc);
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Paste, "paste", Properties.Resources.AXP_MenuItems_PasteDesc);
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Rename, "rename", Properties.Resources.AXP_MenuItems_RenameDesc).Enabled = isWriteIndexDataEnabled;
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ShowCheckedOut, "actionShowCheckedOut", Properties.Resources.AXP_MenuItems_ShowCheckedOutDesc).Checked = showCheckedOut;
            e.Menu.AddItem("break").Separator = true;
            if (CurrentProfile.MaximumResults > 0)
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ShowAllSearchResults, "actionShowAllResults", Properties.Resources.AXP_MenuItems_ShowAllSearchResultsDesc);
        }

        private int GetDefaultAction(bool isWebClientAvailable, bool canEdit)
        {
            int action = CurrentProfile.DefaultContextEntry;
            if (action > 5)
                return action;

            if (action == 0 && !canEdit)
                return 6; //-->Open

            if (!isWebClientAvailable && (action == 1 || action == 5))
                return 6; //-->Open

            return action;
        }

        [Localizable(false)]
        private void AddChildrenMenuItems(GetMenuitemsEventArgs e)
        {
            bool isSingleDocument = e.Children.Length == 1;

            List<Rights> cabinetRights = Dms.GetRights(CurrentProfile.FileCabinetGuid, 0);
            bool isChangeIndexEnabled = cabinetRights.Contains(Rights.DWRIGHT_WRITEINDEXDATA);
            bool isDeleteDocumentEnabled = cabinetRights.Contains(Rights.DWRIGHT_DELETEDOCUMENT);
            bool isStoreDocumentEnabled = cabinetRights.Contains(Rights.DWRIGHT_STOREDOCUMENT);

            bool isCheckedOut = false;
            bool showOnlyDefaultAction = CurrentProfile.OnlyShowDefaultAction;
            bool isWebClientAvailable = CurrentProfile.WebClientAvailable;

            ShellMenuItem menuItem;

            if (isSingleDocument)
            {
                ArchiveXplorerItem firstChildItem = e.Children[0] as ArchiveXplorerItem;
                isCheckedOut = firstChildItem.IsCheckedOut;
                // Document-level rights replace the cabinet-level ones for the single selection,
                // and the three flags below are recomputed from them.
                cabinetRights = Dms.GetRights(CurrentProfile.FileCabinetGuid, firstChildItem.DocId);

                bool canEdit = cabinetRights.Contains(Rights.DWRIGHT_UPDATEDOCUMENT) && !isCheckedOut;
                // Page editing keeps its value from before the zip rule, so a zip document can
                // still get pages added even though opening it for editing is disabled.
                bool canChangePages = canEdit;
                if (Path.GetExtension(firstChildItem.FullPath).Equals(".zip", StringComparison.InvariantCultureIgnoreCase))
                    canEdit = false;

                isChangeIndexEnabled = cabinetRights.Contains(Rights.DWRIGHT_WRITEINDEXDATA);
                isDeleteDocumentEnabled = cabinetRights.Contains(Rights.DWRIGHT_DELETEDOCUMENT);
                isStoreDocumentEnabled = cabinetRights.Contains(Rights.DWRIGHT_STOREDOCUMENT);

                int defaultAction = GetDefaultAction(isWebClientAvailable, canEdit);

                // With OnlyShowDefaultAction set, each open/edit/web entry appears only when it is
                // the default. Without it, all appear and the default one is marked bold through
                // DefaultItem.
                if (!showOnlyDefaultAction || defaultAction == 6) //>Open
                {
                    menuItem = e.Menu.AddItem(Properties.Resources.AXP_MenuItems_OpenDocument, "actionOpen", Properties.Resources.AXP_MenuItems_OpenDocumentDesc);
                    menuItem.Enabled = true;
                    menuItem.DefaultItem = (defaultAction == 6);
                }

                if (!showOnlyDefaultAction || defaultAction == 0) //>Edit
                {
                    menuItem = e.Menu.AddItem(Properties.Resources.AXP_MenuItems_EditDocument, "actionEdit", Properties.Resources.AXP_MenuItems_EditDocumentDesc);
                    menuItem.Enabled = canEdit;
                    menuItem.DefaultItem = (defaultAction == 0);
                }

                if (isWebClientAvailable)
                {
                    if (!showOnlyDefaultAction)
                        e.Menu.AddItem("break").Separator = true;

                    if (!showOnlyDefaultAction || defaultAction == 1) //>WebClient
                    {
                        menuItem = e.Menu.AddItem(Properties.Resources.AXP_MenuItems_OpenWebClient, "actionOpenWebClient", Properties.Resources.AXP_MenuItems_OpenWebClientDesc);
                        menuItem.Enabled = true;
                        menuItem.DefaultItem = (defaultAction == 1);
                    }

                    if (!showOnlyDefaultAction || defaultAction == 5) //>Docuware Resultlist
                    {
                        menuItem = e.Menu.AddItem(Properties.Resources.AXP_MenuItems_OpenResultListWebClient, "actionOpenWebResultList", Properties.Resources.AXP_MenuItems_OpenResultListWebClientDesc);
                        menuItem.Enabled = true;
                        menuItem.DefaultItem = (defaultAction == 5);
                    }
                }

                e.Menu.AddItem("break").Separator = true;
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ModifyIndexdata, "actionEditIndex", Properties.Resources.AXP_MenuItems_ModifyIndexdataDesc).Enabled = isChangeIndexEnabled;
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ModifyPages, "actionEditPages", Properties.Resources.AXP_MenuItems_ModifyPagesDesc).Enabled = canChangePages;
                e.Menu.AddItem("break").Separator = true;
            }

            bool webClientDialog = CurrentProfile.WebclientDialogs;

            // For several documents, modify index is added disabled when web client dialogs are
            // on, because OpenDWCIndexDialog handles a single document id. Otherwise it follows
            // the write-index right.
            if (webClientDialog && !isSingleDocument)
            {
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ModifyIndexdata, "actionEditIndex", Properties.Resources.AXP_MenuItems_ModifyIndexdataDesc).Enabled = false;
                e.Menu.AddItem("break").Separator = true;
            }
            else if (!webClientDialog && !isSingleDocument)
            {
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ModifyIndexdata, "actionEditIndex", Properties.Resources.AXP_MenuItems_ModifyIndexdataDesc).Enabled = isChangeIndexEnabled;
                e.Menu.AddItem("break").Separator = true;
            }

            menuItem = e.Menu.AddItem(Properties.Resources.AXP_MenuItems_SendTo);
            menuItem.HasSubMenu = true;
            menuItem.SubMenu.AddItem(Properties.Resources.AXP_MenuItems_SendToMailRecipient, "actionSendEmail", Properties.Resources.AXP_MenuItems_SendToMailRecipientDesc);
            e.Menu.AddItem("break").Separator = true;

            // Cloning is offered only for a single document in profiles that enable it, and it
            // needs the store right.
            if (isSingleDocument && CurrentProfile.CloningEnabled)
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Clone, "actionClone", Properties.Resources.AXP_MenuItems_CloneDesc).Enabled = isStoreDocumentEnabled;

            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_CopyDocument, "copy", Properties.Resources.AXP_MenuItems_CopyDocumentDesc);
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Paste, "paste", Properties.Resources.AXP_MenuItems_PasteDesc);
            e.Menu.AddItem("break").Separator = true;
            e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Delete, "delete", Properties.Resources.AXP_MenuItems_DeleteDesc).Enabled = isDeleteDocumentEnabled;

            if (isSingleDocument)
            {
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_Rename, "rename", Properties.Resources.AXP_MenuItems_RenameDesc).Enabled = isChangeIndexEnabled;
                // Inside the version history folder the entry is left out, since that folder
                // already lists versions.
                if (!configName.Equals(SYSFOLDER_HISTORY))
                {
                    if (Dms.IsVersioningActivated(CurrentProfile.FileCabinetGuid))
                    {
                        e.Menu.AddItem("break").Separator = true;
                        e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ShowVersionHistory, "actionShowVersionHistory", Properties.Resources.AXP_MenuItems_ShowVersionHistoryDesc);
                    }
                }
            }

            if (CurrentProfile.MaximumResults > 0)
                e.Menu.AddItem(Properties.Resources.AXP_MenuItems_ShowAllSearchResults, "actionShowAllResults", Properties.Resources.AXP_MenuItems_ShowAllSearchResultsDesc);
        }

        [Localizable(false)]
        public override void OnExecuteMenuItem(ExecuteMenuitemsEventArgs e)
        {
            // Splits the selection into documents and folders. Each group runs through its own
            // ExecuteMenuItem overload, and then the background verbs are checked.
            List<ArchiveXplorerItem> childItems = new List<ArchiveXplorerItem>(e.Children.Length);
            List<ArchiveXplorerFolder> childFolders = new List<ArchiveXplorerFolder>(e.Children.Count());
            foreach (NSEItem nseItem in e.Children)
            {
                if (nseItem is ArchiveXplorerItem)
                    childItems.Add((ArchiveXplorerItem)nseItem);
                if (nseItem is ArchiveXplorerFolder)
                    childFolders.Add((ArchiveXplorerFolder)nseItem);
            }

            #region childItems
            if (childItems.Count > 0)
            {
                ExecuteMenuItem(childItems, e.MenuItem.Verb, e.HWnd);
            }
            #endregion (childItems)

            #region childFolders
            if (childFolders.Count > 0)
            {
                ExecuteMenuItem(childFolders, e.MenuItem.Verb, e.HWnd);
            }
            #endregion (childFolders)

            // Background verbs are handled here for this folder, whatever is selected.
            if (e.MenuItem.Verb == "actionNewFolder")
                CreateFolder(e.HWnd);
            if (e.MenuItem.Verb == "actionShowAllResults")
                ShowAllSearchResults();

            // The base class handles verbs such as copy, paste, rename and delete, which this
            // class also answers through OnDelete and OnChangeName.
            base.OnExecuteMenuItem(e);
        }

        private void ExecuteMenuItem(List<ArchiveXplorerFolder> childFolders, string actionVerb, IntPtr hWnd)
        {
            foreach (ArchiveXplorerFolder childFolder in childFolders)
            {
                switch (actionVerb)
                {
                    case "actionNewFolder":
                        CreateFolder(hWnd);
                        break;
                    case "actionSearch":
                        OpenSearchDialog(childFolder.internalPath, hWnd);
                        break;
                    case "actionOpenWebResultList":
                        // The criteria are escaped but not quoted and have no empty operators, so
                        // the web result list shows every document at or below the folder.
                        OpenInWebClient(GetPathRelatedCriteria(false, childFolder.internalPath, false, false));
                        break;
                    case "actionEditIndex":
                        EditFolderIndex(childFolder.internalPath, hWnd);
                        break;
                    case "actionShowCheckedOut":
                        // Flips the profile setting in memory. The refresh makes the next search
                        // read the new value through CurrentProfile.ShowCheckedOut.
                        CurrentProfile.ShowCheckedOut = !CurrentProfile.ShowCheckedOut;
                        Win32.RefreshWindow();
                        break;
                }
            }
        }

        [Localizable(false)]
        private void ExecuteMenuItem(List<ArchiveXplorerItem> childItems, string actionVerb, IntPtr hWnd)
        {
            if (childItems.Count == 1 && childItems[0].IsMoreDocumentsItem)
            {
                ShowMoreDocumentsDialog(childItems[0], hWnd);
                return;
            }

            if (actionVerb == "actionSendEmail")
            {
                SendFilesViaEmail(childItems);
                return;
            }

            // All selected ids are collected, but the web client dialog is given only the first
            // one; the classic dialog edits all of them together.
            if (actionVerb == "actionEditIndex") // Modify Indexdata
            {
                Log.Debug("actionEditIndex: Collect DocIDs");
                List<int> docIds = new List<int>();
                foreach (var item in childItems)
                    docIds.Add(item.DocId);

                if (CurrentProfile.WebclientDialogs)
                {
                    Log.Debug("actionEditIndex: OpenDWCIndexDialog");
                    if (OpenDWCIndexDialog(docIds[0]))
                        Win32.RefreshWindow();
                }
                else
                {
                    Log.Debug("actionEditIndex: OpenIndexDialog");
                    if (OpenEditIndexDialog(docIds))
                        Win32.RefreshWindow();
                }
                return;
            }

            foreach (ArchiveXplorerItem childItem in childItems)
            {
                switch (actionVerb)
                {
                    case "actionOpen":
                        OpenFileInWindows(true, childItem);
                        break;
                    case "actionEdit":
                        OpenFileInWindows(false, childItem);
                        break;
                    case "actionOpenWebClient":
                        OpenInWebClient(childItem.DocId, false);
                        break;
                    case "actionOpenWebResultList":
                        OpenInWebClient(childItem.DocId, true);
                        break;
                    case "actionCheckout":
                        if (!Dms.IsDocumentCheckedOut(CurrentProfile.FileCabinetGuid, childItem.DocId))
                            Dms.CheckoutDocument(CurrentProfile.FileCabinetGuid, childItem.DocId);
                        Win32.RefreshWindow();
                        break;
                    case "actionCheckin":
                        if (Dms.IsDocumentCheckedOut(CurrentProfile.FileCabinetGuid, childItem.DocId))
                            Dms.CheckinDocument(CurrentProfile.FileCabinetGuid, childItem.DocId);
                        Win32.RefreshWindow();
                        break;
                    case "actionEditPages":
                        ModifyDocumentPages(childItem, hWnd);
                        break;
                    case "actionClone":
                        break;
                    case "actionOpenFileLocation":
                        BrowseTo(childItem.VirtualPath + @"\" + childItem.DisplayName, hWnd, BrowseFlags.NSE_BROWSE_FLAG_FILE_OPERATION);
                        break;
                    case "actionShowVersionHistory":
                        ShowVersionHistory(childItem.DocId, hWnd);
                        break;
                }
            }
        }

        private void ShowMoreDocumentsDialog(ArchiveXplorerItem item, IntPtr hWnd)
        {
            using (MoreDocumentsDialog dialog = new MoreDocumentsDialog())
            {
                dialog.DocumentCount = GetMaxCount(FullPath, CurrentProfile) + CurrentProfile.MaximumResultsBlockSize;
                if (DialogResult.OK == dialog.ShowDialog())
                {
                    LastMaxCount = dialog.DocumentCount;
                    Win32.RefreshWindow();
                }
            }
        }

        private void ShowAllSearchResults()
        {
            ShowMoreDocumentsDialog(null, IntPtr.Zero);
            SendKeys.Send("{F5}");
        }

        [Localizable(false)]
        private void SendFilesViaEmail(List<ArchiveXplorerItem> childItems)
        {
            MAPI mapi = new MAPI();
            List<string> downloadedFiles = new List<string>(childItems.Count);
            StringBuilder fileListString = new StringBuilder();
            try
            {
                foreach (ArchiveXplorerItem childItem in childItems)
                {
                    string cleanedFile = DownloadFileFromDocuWare(childItem, true, configName, CurrentProfile.FileCabinetGuid);
                    // An empty path means the download refused or failed (for example, the file is
                    // already open). The method then returns without sending; the finally block
                    // still removes the files downloaded so far.
                    if (!String.IsNullOrEmpty(cleanedFile))
                    {
                        if (Path.GetExtension(cleanedFile).Equals(".msg", StringComparison.InvariantCultureIgnoreCase))
                        {
                            //change msg to zip
                            string newFileName = Path.Combine(Path.GetDirectoryName(cleanedFile), Path.GetFileNameWithoutExtension(cleanedFile) + ".zip");
                            FileSystem.ZipFiles(new List<TelmevioFile>() { new TelmevioFile() { Path = cleanedFile } }, newFileName);
                            cleanedFile = newFileName;
                        }
                        downloadedFiles.Add(cleanedFile);
                        fileListString.Append(childItem.DisplayName + "; ");
                        mapi.AddAttachment(cleanedFile);
                    }
                    else
                    {
                        return;
                    }
                }
                // The subject text is the display names joined as "a.pdf; b.docx", with the
                // trailing semicolon removed.
                mapi.SendMailPopup(fileListString.ToString().Trim().TrimEnd(";".ToCharArray()), "");
            }
            finally
            {
                foreach (string file in downloadedFiles)
                {
                    // Downloads are marked read-only, so the attribute is reset first; otherwise
                    // File.Delete would refuse.
                    File.SetAttributes(file, FileAttributes.Normal);
                    File.Delete(file);
                }
            }
        }

        private Dictionary<int, string> GetDocuWareClientSearchStringFromDocId(int docId)
        {
            Dictionary<int, string> linkParams = new Dictionary<int, string>();

            // Dokument-ID
            linkParams.Add(248, docId.ToString());
            return linkParams;
        }

        [Localizable(false)]
        internal static string GetFullPathForPhysicalFile(string configName, string itemFullpath, string itemFileName, int docId, bool readOnly)
        {
            string folderName = WatchDog.WatchDog.Observer.GetStorePath(configName, docId, false);
            return Path.Combine(folderName, itemFileName);
        }

        private void OpenFileInWindows(bool readOnly, ArchiveXplorerItem childItem)
        {
            string fileToOpen;
            if (!childItem.IsCheckedOut)
            {
                // The item's own IsCheckedOut flag is checked first. The server is asked only for
                // items not flagged, and only when versioning is on.
                if (Dms.IsVersioningActivated(CurrentProfile.FileCabinetGuid) &&
                    Dms.IsDocumentCheckedOut(CurrentProfile.FileCabinetGuid, childItem.DocId))
                {
                    DialogResult reopenReadonly = MessageBox.Show(
                        Properties.Resources.AXP_OpenFileInWindows_FileIsOutOfDateMsg,
                        Properties.Resources.AXP_OpenFileInWindows_FileIsOutOfDateTitle, MessageBoxButtons.YesNo,
                        MessageBoxIcon.Exclamation);
                    if (reopenReadonly == DialogResult.No)
                    {
                        Win32.RefreshWindow();
                        return;
                    }
                    // Answering Yes continues with a read-only copy, so changes cannot be written
                    // back to the checked-out document.
                    readOnly = true;
                }
            }
            fileToOpen = DownloadFileFromDocuWare(childItem, readOnly, configName, CurrentProfile.FileCabinetGuid);
            if (String.IsNullOrEmpty(fileToOpen))
                return;

            try
            {
                // The folder is recorded in the recent locations before launch, so it is kept even
                // if ShellExecute then fails.
                AddRecentLocation(FullPath, CurrentProfile.MaximumRecentLocations);
                Win32.ShellExecute(fileToOpen);
            }
            catch (Exception ex)
            {
                // A missing file association is detected from the exception text in German or
                // English, and the Open With dialog is shown instead. Other errors are shown.
                if (ex.Message.ToLower().Contains("keine anwendung zugeordnet") || ex.Message.ToLower().Contains("default application assigned"))
                {
                    // Keine Standardanwendung, nachfragen, womit die Datei geöffnet werden soll
                    Process.Start("rundll32.exe", @"shell32.dll, OpenAs_RunDLL " + fileToOpen);
                }
                else
                    MessageBox.Show(ex.Message);
            }
        }

        private void ModifyDocumentPages(ArchiveXplorerItem childItem, IntPtr hWnd)
        {
            List<TelmevioFile> files = Dms.ExportDocument(CurrentProfile.FileCabinetGuid, childItem.DocId, null);
            try
            {
                // The exported files are protected from the temporary file cleanup while the
                // dialog still shows them.
                FileSystem.ProtectedTemporaryFiles.AddRange(files.ConvertAll(f => f.Path));

                using (DocumentEditingDialog dialog = new DocumentEditingDialog())
                {
                    dialog.DeletePagesEnabled = dialog.ReorderPagesEnabled = false;
                    dialog.SetDocumentFiles(files.Select(f => f.Path), false);
                    if (dialog.ShowDialog() == DialogResult.Cancel)
                        return;

                    List<string> modifiedDocumentFiles = new List<string>(dialog.GetDocumentFiles());
                    List<string> addedFiles = new List<string>();
                    // Example: 3 files exported and 5 returned by the dialog; indexes 3 and 4 are
                    // the added pages passed to UpdateDocument.
                    for (int i = files.Count; i < modifiedDocumentFiles.Count; i++)
                    {
                        addedFiles.Add(modifiedDocumentFiles[i]);
                    }

                    if (addedFiles.Count == 0) return;
                    UpdateDocument(childItem.DocId, addedFiles, CurrentProfile);
                    Win32.RefreshWindow();
                }
            }
            catch (Exception ex)
            {
                ProgressDialogHelper.Dialog.Close();
                MessageBox.Show(ex.Message);
            }
            finally
            {
                ProgressDialogHelper.Dialog.Close();
                // The finally block runs on every path, including the early returns, so the
                // progress dialog closes and temporary files are cleared.
                FileSystem.CleanTemporaryDirectory(false);
            }
        }

        static bool FileAlreadyOpen(string fullFileName)
        {
            if (!File.Exists(fullFileName))
                return false;
            try
            {
                var readOnly = File.GetAttributes(fullFileName).HasFlag(FileAttributes.ReadOnly);
                // The read-only flag is cleared first so the in-use test can open the file; the
                // flag is restored only when the file turns out to be open.
                if (readOnly) File.SetAttributes(fullFileName, File.GetAttributes(fullFileName) & ~FileAttributes.ReadOnly);

                if (!FileSystem.IsFileInUse(fullFileName))
                {
                    CleanupFiles(fullFileName);
                    return false;
                }

                if (readOnly) File.SetAttributes(fullFileName, File.GetAttributes(fullFileName) | FileAttributes.ReadOnly);
                return true;
            }
            catch
            {
                return true;
            }
        }

        internal static string DownloadFileFromDocuWare(ArchiveXplorerItem childItem, bool readOnly, string configName, Guid fileCabinetGuid)
        {
            string fullPath = GetFullPathForPhysicalFile(configName, childItem.FullPath, childItem.DisplayName, childItem.DocId, readOnly);
            if (FileAlreadyOpen(fullPath))
            {
                MessageBox.Show(Properties.Resources.AXP_DownloadFileFromDocuware_FileAlreadyOpenedMsg, Properties.Resources.AXP_DownloadFileFromDocuware_FileAlreadyOpenedTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return "";
            }
            List<TelmevioFile> files = Dms.ExportDocument(fileCabinetGuid, childItem.DocId, null);
            if (files.Count == 1)
            {
                string sourceFile = files[0].Path;
                if (Path.GetExtension(fullPath).Equals(Path.GetExtension(sourceFile), StringComparison.InvariantCultureIgnoreCase))
                {
                    try
                    {
                        // The copy sits in finally so it is attempted even if removing the old
                        // file and its .sync companion fails. File.Copy with overwrite then
                        // replaces whatever remains.
                        CleanupFiles(fullPath);
                    }
                    finally
                    {
                        Log.DebugFormat("Copy {0} to {1}", sourceFile, fullPath);
                        File.Copy(sourceFile, fullPath, true);
                    }
                }
                else
                {
                    Converter.ConvertToPdf(files, fullPath, false);
                }
            }
            else
            {
                if (fullPath.EndsWith(".pdf", true, null))
                {
                    Converter.ConvertToPdf(files, fullPath, false);
                }
                else
                {
                    foreach (var telmevioFile in files)
                    {
                        // Exported files may be read-only, so that flag is cleared on each before
                        // zipping.
                        File.SetAttributes(telmevioFile.Path, File.GetAttributes(telmevioFile.Path) & ~FileAttributes.ReadOnly);
                    }
                    FileSystem.ZipFiles(files, fullPath);
                }
            }
            // Read-only downloads get the read-only attribute. Editable ones get a sync entry from
            // WatchDog tied to the cabinet and document id.
            if (readOnly)
                File.SetAttributes(fullPath, File.GetAttributes(fullPath) | FileAttributes.ReadOnly);
            else
                WatchDog.WatchDog.Observer.CreateSyncFile(fullPath, fileCabinetGuid, null, childItem.DocId);
            // Temporary export files are removed once the result has been written to the store
            // path.
            FileSystem.CleanTemporaryDirectory(true);
            return fullPath;
        }

        [Localizable(false)]
        private void OpenInWebClient(int docId, bool forceResultList)
        {
            string webClientUrl = CurrentProfile.WebClientUrl;
            if (forceResultList)
                webClientUrl = webClientUrl.Replace("&p=V", "&p=RLV");
            string url = webClientUrl + "&did=" + docId.ToString();
            Win32.ShellExecute(url);
        }

        [Localizable(false)]
        private void OpenInWebClient(MetadataCollection searchFields)
        {
            string webClientUrl = CurrentProfile.WebClientUrl.Replace("&p=V", "&p=RLV") + "&q=";
            StringBuilder sbSearch = new StringBuilder();
            foreach (var item in searchFields)
            {
                if (sbSearch.Length > 0)
                    sbSearch.Append(" AND ");
                if (item.FieldValue.Contains("*"))
                {
                    sbSearch.Append(String.Format("[{0}] LIKE \"{1}\"", item.FieldName, item.FieldValue));
                }
                else
                {
                    sbSearch.Append(String.Format("[{0}]=\"{1}\"", item.FieldName, item.FieldValue));
                }
            }
            // The query text is UTF-8 encoded and Base64 encoded before being appended after
            // "&q=".
            string url = webClientUrl + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sbSearch.ToString()));
            Win32.ShellExecute(url);
        }

        public void CreateFolder(IntPtr hWnd)
        {
            int currentLevel = level;
            int maxLevel = CurrentProfile.Tree.Count;
            // Example: a profile with 3 tree fields allows new folders from folders at levels 1 to
            // 3. A folder at level 4 shows the end-of-tree message.
            if (currentLevel > maxLevel)
            {
                MessageBox.Show(Properties.Resources.AXP_CreateFolder_EndOfTreeMsg, Properties.Resources.AXP_CreateFolder_EndOfTreeMsgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            string newFolderName = Properties.Resources.AXP_NewFolderName;
            List<DocuwareField> fields = Dms.GetFields(CurrentProfile.FileCabinetGuid);
            // Tree[level - 1] is the field the new child (at level + 1) will represent. First
            // throws if the cabinet has no field with that database name, and the exception is not
            // caught here.
            DocuwareField field = fields.First(f => f.DatabaseName == CurrentProfile.Tree[currentLevel - 1]);
            if (field.FieldType == typeof(DateTime))
                newFolderName = new DateTime(1900, 1, 1).ToShortDateString();
            if (field.FieldType == typeof(Decimal) || field.FieldType == typeof(int))
                newFolderName = "0";

            // Unquoted, unescaped criteria without empty operators: only this folder's path fields
            // are set.
            MetadataCollection metadataCollection = GetPathRelatedCriteria(false, internalPath, false, false, false);
            // Starting at TreeLevel, this sets the new child's field to the placeholder name and
            // clears the deeper tree fields.
            AddFilePathRelatedItems(metadataCollection, internalPath, @"\" + newFolderName);
            // Entries containing EMPTY() are search operators, not values, so they are removed
            // before the record is stored.
            metadataCollection.ClearEntriesContains(EMPTY_STRING);
            Dms.StoreDbRecord(CurrentProfile.FileCabinetGuid, metadataCollection);

            try
            {
                ArchiveXplorerFolder folder = new ArchiveXplorerFolder(FullPath + "\\" + newFolderName, configName, level + 1, CurrentProfile.MaximumResults);
                AddChild(folder);
                RefreshView();
                NotifyUpdated();
                // Selecting and then entering rename mode leads through OnChangeName and
                // RenameFolder, which rewrite the placeholder value on the stored record.
                folder.Select(ItemSelectionCommand.NSE_SELECTIONCOMMAND_SELECT);
                folder.Select(ItemSelectionCommand.NSE_SELECTIONCOMMAND_ENTER_RENAME);
            }
            catch (Exception ex)
            {
                ExceptionHandler.HandleException(ex, false);
            }
        }

        private bool OpenDWCIndexDialog(int docid)
        {
            try
            {
                WebInfusionUtils util = new WebInfusionUtils();
                util.DocuwareOrganizationId = "1";
                util.PlatformUrl = ((Telmevio.Docuware.PlatformServices.PlatformServicesProxy)Dms).GetPlatformUrl();
                util.IsWindowsAuthentication = String.IsNullOrEmpty(Dms.UserName);
                if (!util.IsWindowsAuthentication)
                    util.DocuwareLoginToken = ((Telmevio.Docuware.PlatformServices.PlatformServicesProxy)Dms).GetLoginToken(true);
                util.HostApplicationName = "ArchiveXplorer";
                WebInfusionResultType result = util.ShowIndexDialog(docid, CurrentProfile.FileCabinetGuid, CurrentProfile.InfoDialogGuid);
                if (result == WebInfusionResultType.Error) throw new Exception();
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("EditIndex with WebClient-Dialog failed", ex);
            }
            return false;
        }

        private bool OpenEditIndexDialog(List<int> docIds)
        {
            try
            {
                using (FieldDialog dialog = new FieldDialog())
                {
                    dialog.DialogId = "i_" + CurrentProfile.InfoDialogGuid.ToString();
                    dialog.FileCabinetId = CurrentProfile.FileCabinetGuid.ToString();
                    dialog.IsSearchDialog = false;

                    bool showIgnoreEmptyEntriesCheckbox = CurrentProfile.ShowDeleteEmptyFieldsCheckbox;

                    // For one document, the ignore-empty checkbox is hidden but treated as
                    // checked, and system fields are shown.
                    if (docIds.Count == 1)
                    {
                        showIgnoreEmptyEntriesCheckbox = false;
                        dialog.IgnoreEmptyEntriesChecked = true;
                    }

                    dialog.IgnoreEmptyEntriesVisible = showIgnoreEmptyEntriesCheckbox;
                    dialog.HideSelectiveIndicator = false;
                    dialog.SystemFieldsVisible = (docIds.Count == 1);
                    dialog.DmsProxy = Dms;

                    // This check comes after the dialog is set up; returning here still disposes
                    // the dialog through the using block.
                    if (docIds.Count == 0) return false;

                    MetadataCollection presetFields;

                    if (docIds.Count == 1)
                    {
                        Log.Debug("EditIndex for 1 document");
                        Document document = Dms.GetDocumentFromFileCabinet(CurrentProfile.FileCabinetGuid, docIds[0]);
                        presetFields = document.MetadataList;
                        dialog.Document = document;
                        dialog.DialogHeaderText = String.Format(Properties.Resources.AXP_IndexDialog_EditForID, docIds[0]);
                        if (!String.IsNullOrEmpty(CurrentProfile.FileNameField) && document.MetadataList.Contains(CurrentProfile.FileNameField))
                            dialog.DialogHeaderText = String.Format(Properties.Resources.AXP_IndexDialog_EditForFile, document.MetadataList[CurrentProfile.FileNameField].FieldValue);
                    }
                    else
                    {
                        dialog.DialogHeaderText = Properties.Resources.AXP_IndexDialog_EditForMany;
                        List<MetadataCollection> collections = new List<MetadataCollection>();
                        foreach (int docId in docIds)
                        {
                            Document document = Dms.GetDocumentFromFileCabinet(CurrentProfile.FileCabinetGuid, docId);
                            collections.Add(document.MetadataList);
                        }
                        // Several documents start from the values they all share. The file name
                        // field is left out so one name is not written onto every document.
                        presetFields = MetadataCollection.GetIntersectingCollection(collections);
                        string fileNameFieldName = CurrentProfile.FileNameField;
                        if (!String.IsNullOrEmpty(fileNameFieldName))
                            dialog.IgnoredFields = new List<string>() { fileNameFieldName };
                    }

                    dialog.PresetFieldContent = presetFields;

                    if (dialog.ShowDialog() == DialogResult.OK)
                    {
                        MetadataCollection commitedFieldContent = dialog.CommitedFieldContent;
                        // Retry decrements i so the loop repeats the same document. Ignore moves
                        // to the next one, and Abort leaves the loop.
                        for (int i = 0; i < docIds.Count; i++)
                        {
                            int docId = docIds[i];
                            try
                            {
                                Dms.ModifyDocumentMetadata(CurrentProfile.FileCabinetGuid, docId, commitedFieldContent, dialog.DialogId);
                            }
                            catch (Exception ex)
                            {
                                Log.Error(String.Format("Error change index of document {0}", docId), ex);
                                string message = String.Format(Properties.Resources.AXP_RenameFolder_ModifyIndexErrorMsg, docId, ex.Message);
                                DialogResult answer = MessageBox.Show(message, Properties.Resources.AXP_OpenIndexDialog_ChangeIndexErrorTitle, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation);
                                if (answer == DialogResult.Abort)
                                {
                                    break;
                                }
                                if (answer == DialogResult.Retry)
                                    i--;
                            }
                        }
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("EditIndex Failed", ex);
            }
            return false;
        }

        [Localizable(false)]
        private void OpenSearchDialog(string fullItemPath, IntPtr hWnd)
        {
            using (FieldDialog dialog = new FieldDialog())
            {
                if (_lastSearchCriteria != null)
                    dialog.PresetFieldContent = _lastSearchCriteria;

                dialog.DialogId = CurrentProfile.SearchDialogGuid.ToString();
                dialog.FileCabinetId = CurrentProfile.FileCabinetGuid.ToString();
                dialog.IsSearchDialog = true;
                dialog.HideSelectiveIndicator = false;
                dialog.DmsProxy = Dms;

                MetadataCollection collection = GetPathRelatedCriteria(false, fullItemPath, false, false);
                dialog.PresetFieldContent = collection;

                if (dialog.ShowDialog() == DialogResult.Cancel)
                    return;


                // Kept in static fields so the search results folder, a separate instance, can
                // return them from GetChildren.
                _lastSearchCriteria = dialog.CommitedFieldContent;

                ProgressDialogHelper.Dialog.Show();
                // The search alias makes the listed items belong to the search folder rather than
                // to this config.
                _lastSearchResults = ListDocuments(_lastSearchCriteria, SYSFOLDER_SEARCH, hWnd);
                ProgressDialogHelper.Dialog.Close();

                string folderName = Properties.Resources.AXP_SearchResultsFolderName;
                BrowseTo(folderName, hWnd, BrowseFlags.NSE_BROWSE_FLAG_OPEN_NEW_VIEW);
                Win32.RefreshWindow();
            }
        }

        [Localizable(false)]
        private void ShowAxWindow(string path)
        {
            try
            {
                string folderPath = "\"::{20D04FE0-3AEA-1069-A2D8-08002B30309D}\\::{0C83238F-AE09-4467-89C1-5280BDD0A319}\\" + path.TrimStart('\\') + "\"";
                Process.Start("explorer.exe", "/e,/select," + folderPath);
            }
            catch { }
        }

        [Localizable(false)]
        public void ShowVersionHistory(int documentId, IntPtr hWnd)
        {
            List<Document> resultList = Dms.GetDocumentVersionHistory(CurrentProfile.FileCabinetGuid, documentId);
            _lastVersionHistoryResults = ListDocuments(resultList, SYSFOLDER_HISTORY, hWnd);
            BrowseTo(Properties.Resources.AXP_VersionHistoryFolderName, hWnd, BrowseFlags.NSE_BROWSE_FLAG_OPEN_NEW_VIEW);
        }

        public override void GetDataObject(GetDataObjectEventArgs e)
        {
            e.DataObject.PreferredDropEffect = DragDropEffects.Copy;
            if (e.Children.Length == 0) return;
            e.DataObject.SetHasFileData();
        }

        public override void GetIconFileAndIndex(GetIconFileAndIndexEventArgs e)
        {
            e.IconExtractMode = IconExtractMode.NSE_ICON_USE_INDEX;
            e.IconFile = Path.Combine(Environment.SystemDirectory, "Shell32.dll");
            if (configName.Equals(SYSFOLDER_SEARCH))
                e.IconIndex = -23;
            else if (configName.Equals(SYSFOLDER_HISTORY))
            {
                e.IconIndex = -16741;
            }
            else if (configName.Equals(SYSFOLDER_RECENT))
            {
                e.IconIndex = -210;
            }
            else
                e.IconIndex = -4;
        }

        public override string ToString()
        {
            return FullPath;
        }

        public override bool OnChangeName(ChangeNameEventArgs e)
        {
            try
            {
                Log.DebugFormat(@"OnChangeName. FullPath: {0}", FullPath);
                string[] folders = FullPath.Split(new char[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
                string parentFolder = folders[folders.Length - 1];
                Log.DebugFormat(@"OnChangeName. ParentFolder: {0}", parentFolder);
                string newFolderName = Path.Combine(parentFolder, e.NewName);
                Log.DebugFormat(@"OnChangeName. NewName: {0}", newFolderName);

                if (!RenameFolder(internalPath, e.NewName, e.HWnd))
                {
                    Log.Warn("Renaming was aborted in RenameFolder method");
                    return false;
                }
                name = e.NewName;
                RefreshView();
                NotifyUpdated();
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
                return false;
            }
        }

        public override bool OnDelete(ExecuteMenuitemsEventArgs e)
        {
            foreach (NSEItem child in e.Children)
            {
                if (child is ArchiveXplorerItem)
                {
                    ArchiveXplorerItem childItem = child as ArchiveXplorerItem;
                    if (MessageBox.Show(String.Format(Properties.Resources.AXP_OnDelete_DeletePromptMsg, childItem.FullPath), Properties.Resources.AXP_OnDelete_DeletePromptTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        try
                        {
                            Dms.DeleteDocument(CurrentProfile.FileCabinetGuid, childItem.DocId);
                            childItem.Delete();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(String.Format(Properties.Resources.AXP_OnDelete_DeleteFailureMsg, ex.Message),
                              Properties.Resources.AXP_OnDelete_DeleteFailureTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
            }
            return true;
        }

        public override string GetInfoTip()
        {
            return String.Format("{0}", FullPath);
        }

        public override NSEItemAttributes GetAttributes(NSEItemAttributes attributes)
        {
            if (level == 1)
                return NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEM | NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEMANCESTOR |
                    NSEItemAttributes.NSE_ITEMATTRIBUTE_FOLDER | NSEItemAttributes.NSE_ITEMATTRIBUTE_BROWSABLE |
                    NSEItemAttributes.NSE_ITEMATTRIBUTE_HASSUBFOLDER | NSEItemAttributes.NSE_ITEMATTRIBUTE_DROPTARGET |
                    NSEItemAttributes.NSE_ITEMATTRIBUTE_LINKABLE;
            // special for RecentLocations
            if (level > 1 && configName == SYSFOLDER_RECENT)
                return NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEM | NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEMANCESTOR |
                    NSEItemAttributes.NSE_ITEMATTRIBUTE_FOLDER | NSEItemAttributes.NSE_ITEMATTRIBUTE_BROWSABLE |
                    NSEItemAttributes.NSE_ITEMATTRIBUTE_HASSUBFOLDER;

            return NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEM | NSEItemAttributes.NSE_ITEMATTRIBUTE_FILESYSTEMANCESTOR |
             NSEItemAttributes.NSE_ITEMATTRIBUTE_FOLDER | NSEItemAttributes.NSE_ITEMATTRIBUTE_BROWSABLE |
             NSEItemAttributes.NSE_ITEMATTRIBUTE_COPYABLE | NSEItemAttributes.NSE_ITEMATTRIBUTE_MOVEABLE |
             NSEItemAttributes.NSE_ITEMATTRIBUTE_LINKABLE | NSEItemAttributes.NSE_ITEMATTRIBUTE_DROPTARGET |
             NSEItemAttributes.NSE_ITEMATTRIBUTE_HASSUBFOLDER | NSEItemAttributes.NSE_ITEMATTRIBUTE_CANRENAME |
             NSEItemAttributes.NSE_ITEMATTRIBUTE_DELETABLE;
        }

        public override bool IsValid()
        {
            return true;
        }

        static void AddColumns(ArchiveProfile profile, bool isRecentLocation = false)
        {
            List<ShellColumn> columnList = new List<ShellColumn>();

            // GetColumnValueEx finds the name and type columns by index 0 and 2, so these first
            // three columns must keep this order.
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_Name,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                10,
                ShellColumnDataType.VT_LPWSTR));
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_Size,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                12,
                ShellColumnDataType.VT_UI8));
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_Type,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                4,
                ShellColumnDataType.VT_LPWSTR));

            // User columns sit between the fixed system columns and the date and user columns.
            if (profile != null)
                columnList.AddRange(AddUserColumns(profile));

            // Always visible. (Otherwise DWClient might complains about identity error on WritePropertiesEx)
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_ModificationDate,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                14,
                ShellColumnDataType.VT_DATE));
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_ModificationUser,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                24,
                ShellColumnDataType.VT_LPWSTR));
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_CreationDate,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                15,
                ShellColumnDataType.VT_DATE));
            columnList.Add(CreateShellColumn(
                Properties.Resources.AXP_SysColumn_CreationUser,
                new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                25,
                ShellColumnDataType.VT_LPWSTR));

            if (profile != null)
            {
                if (Dms.IsVersioningActivated(profile.FileCabinetGuid))
                {
                    columnList.Add(CreateShellColumn(
                        Properties.Resources.AXP_SysColumn_VersionNo,
                        new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                        40,
                        ShellColumnDataType.VT_UI8));
                    columnList.Add(CreateShellColumn(
                        Properties.Resources.AXP_SysColumn_VersionComment,
                        new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                        41,
                        ShellColumnDataType.VT_LPWSTR));
                }
            }

            if (isRecentLocation)
                columnList.Add(CreateShellColumn(
                    Properties.Resources.AXP_SysColumn_InFolder,
                    new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                    30,
                    ShellColumnDataType.VT_LPWSTR));

            // The static array is replaced as a whole, so every folder instance shows the columns
            // of the profile listed last.
            columns = columnList.ToArray();
        }

        private static ShellColumn CreateShellColumn(string caption, Guid formatIdentifier, int propertyIdentifier, ShellColumnDataType type)
        {
            return new ShellColumn(caption)
            {
                FormatIdentifier = formatIdentifier,
                PropertyIdentifier = propertyIdentifier,
                DataType = type
            };
        }

        private static List<ShellColumn> AddUserColumns(ArchiveProfile profile)
        {
            int userIndex = 50;
            List<ShellColumn> columns = new List<ShellColumn>();

            foreach (DocuwareField field in profile.Columns)
            {
                ShellColumnDataType fieldType = ShellColumnDataType.VT_LPWSTR;
                if (field.FieldType == typeof(DateTime))
                    fieldType = ShellColumnDataType.VT_DATE;
                else if (field.FieldType == typeof(int))
                    fieldType = ShellColumnDataType.VT_UI8;

                columns.Add(CreateShellColumn(field.DisplayName,
                                      new Guid("b725f130-47ef-101a-a5f1-02608c9eebac"),
                                      userIndex++,
                                      fieldType));

            }
            return columns;
        }

        /// <summary>
        /// Shared by every instance; AddColumns replaces it and GetColumns returns it.
        /// </summary>
        internal static ShellColumn[] columns;
        public override ShellColumn[] GetColumns()
        {
            return columns;
        }

        public override bool GetColumnValueEx(ref VARIANT value, ShellColumn column)
        {
            if (column.Index == 0)
            {
                value.SetValue(name);
                return true;
            }
            if (column.Index == 2)
            {
                value.SetValue(Properties.Resources.AXP_Folder);
                return true;
            }
            // Shows the path without its first segment, joined with arrows. "\Invoices\2020\Smith"
            // gives index 9, "\2020\Smith", "->2020->Smith" and finally "2020->Smith".
            if (column.Name == Properties.Resources.AXP_SysColumn_InFolder && parentConfigName.Equals(SYSFOLDER_RECENT))
            {
                int indexToStart = FullPath.TrimStart('\\').IndexOf("\\") + 1;
                string inFolder = FullPath;
                if (indexToStart > 0 && inFolder.Length > 1)
                    inFolder = inFolder.Substring(indexToStart);
                value.SetValue(inFolder.Replace(@"\", @"->").TrimStart('-', '>'));
                return true;
            }


            return false;
        }

        public override IEnumerable GetChildren(GetChildrenEventArgs e)
        {
            Log.Debug("Called");

            try
            {
                LegacySettingsProvider.Configs.Initialize(false, true);
                Log.Debug("Settings Provider initialized.");
                List<object> items = new List<object>();

                if (level == 0)
                {
                    Log.Debug("Loading GetChildFoldersRoot");
                    if (e.ChildrenType.HasFlag(ChildrenType.NSE_CHILDRENTYPE_FOLDERS))
                    {
                        items.AddRange(GetChildFoldersRoot());
                    }
                }
                else
                {
                    Log.Debug("Loading the level > 0 folders");
                    // Search and history folders return the static lists stored by
                    // OpenSearchDialog and ShowVersionHistory, after rebuilding the columns for
                    // the current profile.
                    if (configName.Equals(SYSFOLDER_SEARCH))
                    {
                        AddColumns(CurrentProfile);
                        return _lastSearchResults;
                    }
                    if (configName.Equals(SYSFOLDER_HISTORY))
                    {
                        AddColumns(CurrentProfile);
                        return _lastVersionHistoryResults;
                    }
                    // Recent locations: level 1 lists configs, and level 2 lists stored locations
                    // for the config named by this folder. Any other level opens FullPath in a new
                    // view and returns nothing.
                    if (configName.Equals(SYSFOLDER_RECENT))
                    {
                        AddColumns(CurrentProfile, true);
                        if (level == 1)
                            return ListRecentConfigurations();
                        if (level == 2)
                            return ListRecentLocations();

                        // level = 3, --> jump to destination
                        BrowseTo(FullPath, e.HWnd, BrowseFlags.NSE_BROWSE_FLAG_OPEN_NEW_VIEW);

                        return null;
                    }
                    // Connecting first ensures the proxy is logged in and licensed before any
                    // listing call.
                    Connect(e.HWnd);
                    ShowWaitDialogDelayed(e.HWnd);
                    AddColumns(CurrentProfile);

                    if (e.ChildrenType.HasFlag(ChildrenType.NSE_CHILDRENTYPE_FOLDERS))
                    {
                        FileSystem.CleanupAllTemporaryLocations(false);
                        IEnumerable<object> folders = ListFolder();
                        if (folders != null)
                            items.AddRange(folders);
                    }
                    // Documents are listed only below the config root; a config root shows just
                    // its first tree level.
                    if (e.ChildrenType.HasFlag(ChildrenType.NSE_CHILDRENTYPE_NONFOLDERS) && level > 1)
                    {
                        IEnumerable<object> documents = ListDocuments(e.HWnd);
                        if (documents != null)
                            items.AddRange(documents);
                    }
                }
                return items;
            }
            catch (Exception ex)
            {
                ExceptionHandler.HandleException(ex, false);
            }
            finally
            {
                ProgressDialogHelper.Dialog.Close();
            }
            return null;
        }

        [Localizable(false)]
        private IEnumerable<object> GetChildFoldersRoot()
        {
            Dictionary<string, string> folderConfigs = new Dictionary<string, string>();

            if (FullPath.Length == 0)
            {
                Log.Debug("Add system folders");
                folderConfigs.Add("\\" + Properties.Resources.AXP_SearchResultsFolderName, SYSFOLDER_SEARCH);
                folderConfigs.Add("\\" + Properties.Resources.AXP_VersionHistoryFolderName, SYSFOLDER_HISTORY);
                folderConfigs.Add("\\" + Properties.Resources.AXP_RecentLocationsFolderName, SYSFOLDER_RECENT);
            }

            List<DocuwareFileCabinet> fileCabinets = null;
            Log.Debug("Add configurations");
            foreach (var profileName in LegacySettingsProvider.Configs.GetConfigNames())
            {
                ArchiveProfile profile = LegacySettingsProvider.Configs.GetProfile(profileName);

                // The connection uses the first profile in the list, and the cabinet list is
                // fetched once and reused for every later profile.
                if (fileCabinets == null)
                {
                    Connect(IntPtr.Zero, profile);
                    fileCabinets = Dms.GetFileCabinets(false);
                }

                // skip if not available
                if (!fileCabinets.Any(fc => fc.Guid.Equals(profile.FileCabinetGuid)))
                    continue;

                // Example with profile "Sales\North\Inv": at the root it makes group "\Sales".
                // Inside "\Sales" it makes group "\Sales\North". Inside "\Sales\North" it makes
                // "\Sales\North\Inv" with that profile name as config.
                if (profileName.Contains("\\")) // Grouped configs
                {
                    Log.Debug("Added grouped configurations");
                    //show configs of current folder
                    string folderName = "";
                    if (FullPath.Length > 0)
                    {
                        if (profileName.StartsWith(FullPath.TrimStart("\\".ToCharArray()) + "\\"))
                        {
                            folderName = profileName.Substring(FullPath.TrimStart("\\".ToCharArray()).Length);
                            folderName = folderName.TrimStart("\\".ToCharArray());
                        }
                        else
                        {
                            continue;
                        }
                    }
                    else
                    {
                        folderName = profileName;
                    }

                    if (!String.IsNullOrWhiteSpace(folderName))
                    {
                        string key = FullPath + @"\" + folderName.Split("\\".ToCharArray())[0];
                        if (!folderConfigs.ContainsKey(key))
                        {
                            // Remaining backslashes mean the name lies deeper, so the key becomes
                            // a group folder with an empty config instead of a config folder.
                            int depth = folderName.Count(f => f == '\\');
                            if (depth > 0)
                                folderConfigs.Add(key, "");
                            else
                                folderConfigs.Add(key, profileName);
                        }
                        else Log.DebugFormat("Configuration already added: {0}", key);
                    }
                }
                else
                {
                    // Profiles without a group appear only at the namespace root.
                    if (FullPath.Length > 0)
                        continue;

                    if (!folderConfigs.ContainsKey("\\" + profileName))
                        folderConfigs.Add("\\" + profileName, profileName);
                    else Log.DebugFormat("Already added {0}", "\\" + profileName);
                }
            }

            List<object> folders = new List<object>(folderConfigs.Count);
            foreach (KeyValuePair<string, string> item in folderConfigs)
            {
                // An empty config marks a group folder and gets level 0, so GetChildren lists
                // groups again; a config folder gets level 1.
                folders.Add(new ArchiveXplorerFolder(item.Key, item.Value, item.Value == "" ? 0 : 1, 0));
            }
            return folders;
        }

        public override void Serialize(BinaryWriter writer)
        {
            writer.Write((byte)1);
            writer.Write((byte)1);
            writer.Write(level);
            writer.Write(FullPath);
            writer.Write(configName);
            writer.Write(parentConfigName);
        }

        public override NSEItem DeserializeChild(BinaryReader reader)
        {
            byte ver = reader.ReadByte();
            if (ver != 1) return null;

            byte type = reader.ReadByte();

            if (type == 0) //ArchiveXplorerItem
            {
                string fileName = reader.ReadString();
                int docId = reader.ReadInt32();
                string fileCabinetName = reader.ReadString();
                string profileName = reader.ReadString();
                bool isMoreDocumentsItem = reader.ReadBoolean();
                bool isLockedByCurrentUser = reader.ReadBoolean();
                // Restored items take the class's static _lastConfigName as their profile
                // reference.
                return new ArchiveXplorerItem(fileName, docId, fileCabinetName, _lastConfigName, profileName) { IsMoreDocumentsItem = isMoreDocumentsItem, IsLockedByCurrentUser = isLockedByCurrentUser };
            }
            if (type == 1) //ArchiveXplorerFolder
            {
                int folderLevel = reader.ReadInt32();
                string path = reader.ReadString();
                string cfgName = reader.ReadString();
                string parentCfgName = reader.ReadString();
                return new ArchiveXplorerFolder(path, cfgName, folderLevel, 0) { parentConfigName = parentCfgName };
            }
            return null;
        }

        public override string GetDisplayName()
        {
            return name;
        }

        public override string GetDisplayNameEx(DisplayNameFlags flags)
        {
            if (flags.HasFlag(DisplayNameFlags.NSE_DISPLAYNAME_NAMESPACE_FORPARSING))
            {
                if (!flags.HasFlag(DisplayNameFlags.NSE_DISPLAYNAME_INFOLDER))
                    return internalPath;
                return GetDisplayName();
            }
            if (flags.HasFlag(DisplayNameFlags.NSE_DISPLAYNAME_FILESYSPATH))
                return WatchDog.WatchDog.Observer.GetStorePath(configName, 0, false);

            return this.GetDisplayName();
        }

        public override NSEItem GetChildFromDisplayName(GetChildFromDisplayNameEventArgs e)
        {
            try
            {
                Log.DebugFormat(@"FullPath: {0} DisplayName: {1} Level: {2}", FullPath, e.DisplayName, level);

                bool isQuickSearch = false;
                //only simple quicksearch is supported, don't check for a dot in filename. 
                string windowText = Win32.GetWindowText(e.HWnd);
                // A window title containing a save word marks a save dialog, and the typed name is
                // treated as a possible new file.
                foreach (string saveWord in LogicNP.EZNamespaceExtensions.Utils.SaveDialogWordList)
                    if (windowText.IndexOf(saveWord, StringComparison.InvariantCultureIgnoreCase) >= 0)
                    {
                        isQuickSearch = true;
                        break;
                    }

                Connect();

                IEnumerable<object> items = null;
                if (isQuickSearch)
                {
                    items = ListDocuments(e.HWnd);
                    if (items != null)
                    {
                        // If a document with that name already exists, the normal lookup below
                        // returns it instead of a new placeholder.
                        if (items.Cast<ArchiveXplorerItem>().Any(item => String.Equals(item.DisplayName, e.DisplayName, StringComparison.InvariantCultureIgnoreCase)))
                            isQuickSearch = false;
                    }
                }

                if (e.AssumeChildExists || isQuickSearch)
                {
                    string path = PathCombine(FullPath, e.DisplayName);
                    // Document id 0 marks an item that is not yet stored.
                    return new ArchiveXplorerItem(path, 0, configName, _lastConfigName, "");
                }

                if (level == 0)
                {
                    var folders = GetChildFoldersRoot();
                    foreach (ArchiveXplorerFolder folder in folders)
                    {
                        if (String.Compare(folder.name, e.DisplayName, true) != 0) continue;
                        return folder;
                    }
                }

                IEnumerable<object> folderItems = ListFolder();
                if (folderItems != null)
                {
                    foreach (ArchiveXplorerFolder folder in folderItems)
                    {
                        if (String.Compare(folder.name, e.DisplayName, true) != 0) continue;
                        return folder;
                    }
                }

                // The document list from the save-dialog check is reused to avoid a second search.
                if (items == null)
                    items = ListDocuments(e.HWnd);
                if (items != null)
                {
                    foreach (ArchiveXplorerItem child in items)
                    {
                        if (String.Compare(child.DisplayName, e.DisplayName, true) != 0) continue;
                        return child;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
            return null;
        }

        public override void OnCommonDialogOKButtonClicked(CommonDialogOKButtonClickedEventArgs e)
        {
            Log.DebugFormat(@"Called. HostType: {1} Textbox: {0}", e.TextBoxFileName, this.HostType);

            try
            {
                // The two-second lock makes repeated OK notifications within that time do nothing.
                if (DateTime.Now < CommonDialogLockTime) return; // Only once!!!
                CommonDialogLockTime = DateTime.Now.AddSeconds(2);

                CommonDialogType hostType = HostType;
                if (hostType == CommonDialogType.NSE_COMMONDIALOGTYPE_OTHER && selectedItems != null) // Regular Dialog
                {
                    foreach (NSEItem childItem in selectedItems)
                    {
                        if (childItem is ArchiveXplorerItem)
                        {
                            if (((ArchiveXplorerItem)childItem).IsMoreDocumentsItem)
                            {
                                continue;
                            }
                            DownloadFileFromDocuWare((ArchiveXplorerItem)childItem, false, configName, CurrentProfile.FileCabinetGuid);
                        }
                    }
                }
                // && binds tighter than ||, so this is SAVE, or OTHER with no selection.
                if (hostType == CommonDialogType.NSE_COMMONDIALOGTYPE_SAVE || hostType == CommonDialogType.NSE_COMMONDIALOGTYPE_OTHER && selectedItems == null)
                {
                    Log.DebugFormat("Save file as {0}", e.TextBoxFileName);
                    new FileSaveHelper(this, e.TextBoxFileName);
                }
                if (hostType == CommonDialogType.NSE_COMMONDIALOGTYPE_OPEN && selectedItems != null) // File->Open
                {
                    foreach (NSEItem childItem in selectedItems)
                    {
                        if (childItem is ArchiveXplorerItem)
                        {
                            if (((ArchiveXplorerItem)childItem).IsMoreDocumentsItem)
                            {
                                continue;
                            }
                            DownloadFileFromDocuWare((ArchiveXplorerItem)childItem, false, configName, CurrentProfile.FileCabinetGuid);
                            // A short pause separates successive downloads of a multi-selection.
                            Thread.Sleep(250);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Debug(ex.Message);
                MessageBox.Show(ex.Message);
            }
        }

        public override void OnSelectionChanged()
        {
            NSEItem[] items = base.GetSelectedItems();
            if (items != null && items.Length > 0)
                selectedItems = items;
        }

        public override int CompareTo(NSEItem item2, ShellColumn column)
        {
            if (item2 is ArchiveXplorerItem) return -1;
            ArchiveXplorerFolder otherFolder = item2 as ArchiveXplorerFolder;
            if (column.Index == 0)
            {
                return name.CompareTo(otherFolder.name);
            }
            return 0;
        }

        public override FileDescriptor GetFileDescriptor()
        {
            FileDescriptor fd = new FileDescriptor();
            fd.FileName = name;
            fd.Attributes = FileAttributes.Directory;
            fd.CreationTime = DateTime.Now;
            fd.LastAccessTime = DateTime.Now;
            fd.LastWriteTime = DateTime.Now;
            return fd;
        }

        public override void DragOver(NSEDragEventArgs e)
        {
            if ((e.KeyState & 8) != 0 && (e.KeyState & 4) != 0)
                e.Effect = DragDropEffects.Link;
            else if ((e.KeyState & 4) != 0)
                e.Effect = DragDropEffects.Move;
            else
                e.Effect = DragDropEffects.Copy;
        }

        public override void DragEnter(NSEDragEventArgs e)
        {
            if ((e.KeyState & 8) != 0 && (e.KeyState & 4) != 0)
                e.Effect = DragDropEffects.Link;
            else if ((e.KeyState & 4) != 0)
                e.Effect = DragDropEffects.Move;
            else
                e.Effect = DragDropEffects.Copy;
        }

        public override void DragDrop(NSEDragEventArgs e)
        {
            try
            {
                try
                {
                    // Without the cabinet-level store right nothing is stored, and the user sees a
                    // warning.
                    if (!Dms.HasRight(Rights.DWRIGHT_STOREDOCUMENT, CurrentProfile.FileCabinetGuid, 0))
                    {
                        MessageBox.Show(Properties.Resources.AXP_NoStoreRightMsg, Properties.Resources.AXP_NoStoreRightTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }

                    if (e.Data.GetDataPresent(DataFormats.FileDrop))
                    {
                        DragDropFileDropFormat(e);
                    }
                    //Files are received with virtual file content.
                    if (e.Data.GetDataPresent("FileContents") && !e.Data.GetDataPresent("Shell IDList Array")) // do not accept file content dragged into search folder
                    {
                        DragDropFileContentFormat(e);
                    }
                }
                catch (Exception ex)
                {
                    Log.Error(ex.Message, ex);
                    MessageBox.Show(ex.Message, Properties.Resources.AXP_CannotStoreDragDropGeneralTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    throw;
                }
            }
            finally
            {
                Win32.RefreshWindow(Win32.GetCurrentExplorerWindowHwnd(name));
            }
        }

        [Localizable(false)]
        private void DragDropFileDropFormat(NSEDragEventArgs e)
        {
            string[] data = e.Data.GetData(DataFormats.FileDrop) as string[];
            if (data == null) return;

            AddRecentLocation(FullPath, CurrentProfile.MaximumRecentLocations);

            var allDirectories = data.Where(file => File.GetAttributes(file).HasFlag(FileAttributes.Directory)).Select(file => new DirectoryInfo(file));
            var allFiles = data.Where(file => !File.GetAttributes(file).HasFlag(FileAttributes.Directory))
                                .Select(file => new FileInfo(file)).ToList();

            var directoryInfos = allDirectories as DirectoryInfo[] ?? allDirectories.ToArray();
            // The source directory is the folder holding the first loose file, or the parent of
            // the first dropped folder. Paths below it become tree values.
            string sourceDirectory = allFiles.Count > 0
                                         ? allFiles[0].DirectoryName
                                         : directoryInfos.First().Parent.FullName;

            // Files inside dropped folders are added from every depth, so they are stored with
            // their subfolder names as tree values.
            foreach (var directoryInfoFolder in directoryInfos)
                allFiles.AddRange(directoryInfoFolder.EnumerateFiles("*", SearchOption.AllDirectories));

            MetadataCollection presetFields = Dms.NewMetadataList(CurrentProfile.FileCabinetGuid);
            // The path fields of this folder are merged in unquoted, so stored documents carry the
            // folder's own tree values.
            presetFields.Merge(GetPathRelatedCriteria(false, internalPath, false, false, false), false);

            if (allFiles.Count > 0)
                StoreFiles(allFiles, sourceDirectory, presetFields, e.HWnd);

            //Handle empty folders
            {
                // Distinct folders that directly contain a stored file; they need no separate
                // record because their documents already produce the folder.
                var fileFolders = allFiles.Distinct(new FuncComparer<FileInfo>((a, b) => a.DirectoryName.CompareTo(b.DirectoryName)))
                    .Select(folder => folder.DirectoryName);
                // Subfolders of dropped folders without direct files, deepest paths first, plus
                // the dropped folders themselves, which are added without the file check.
                var allFolders = directoryInfos
                    .SelectMany(directoryInfoFolder => directoryInfoFolder.EnumerateDirectories("*", SearchOption.AllDirectories),
                        (directoryInfoFolder, folder) => new { directoryInfoFolder, folder })
                    .Where(a => !fileFolders.Contains(a.folder.FullName))
                    .OrderByDescending(a => a.folder.FullName)
                    .Select(a => a.folder.FullName).ToList();
                directoryInfos.ToList().ForEach(di => { if (!allFolders.Contains(di.FullName)) allFolders.Add(di.FullName); });

                if (allFiles.Count > 0)
                {
                    foreach (var folder in fileFolders)
                    {
                        allFolders.RemoveAll(f => f.StartsWith(folder + '\\') && f.Split(Path.DirectorySeparatorChar).Length == folder.Split(Path.DirectorySeparatorChar).Length);
                    }
                }

                // Each remaining folder gets a file-less record with the preset values and its
                // relative path in the tree fields.
                foreach (var folder in allFolders)
                {
                    var metadataCollection = presetFields.Clone();
                    AddFilePathRelatedItems(metadataCollection, sourceDirectory, folder);
                    Dms.StoreDbRecord(CurrentProfile.FileCabinetGuid, metadataCollection);
                }
            }
            // Reporting the performed effect, and PasteSucceded for a move, lets the drop source
            // finish the operation as it chooses.
            e.Data.PerformedDropEffect = e.Effect;
            if (e.Data.PreferredDropEffect == DragDropEffects.Move)
                e.Data.PasteSucceded = e.Effect;
            Win32.RefreshWindow();
        }

        [Localizable(false)]
        private void DragDropFileContentFormat(NSEDragEventArgs e)
        {
            //we ignore children dragged inside ArchiveXplorer
            if (e.Data.Children != null)
                return;

            //retrieve dropped file
            FileDescriptor[] descriptors = e.Data.GetFileDescriptors();
            if (descriptors == null || descriptors.Length == 0) return;

            DragDropProcessFileDescriptors(e);
        }

        [Localizable(false)]
        private void DragDropProcessFileDescriptors(NSEDragEventArgs e)
        {
            try
            {
                AddRecentLocation(FullPath, CurrentProfile.MaximumRecentLocations);
                FileDescriptor[] descriptors = e.Data.GetFileDescriptors();
                MetadataCollection batchCollection = Dms.NewMetadataList(CurrentProfile.FileCabinetGuid);
                batchCollection.Merge(GetPathRelatedCriteria(false, internalPath, false, false, false), false);

                // presetFields keeps the dialog's answer between files. With CommitAll the dialog is
                // not shown again and the same values are reused.
                MetadataCollection presetFields = batchCollection.Clone();
                bool showStoreDialog = CurrentProfile.ShowStoreDialog;
                for (int i = 0; i < descriptors.Length; i++)
                {
                    Stream data = null;
                    // ... use file from S.A.M (e.g. Outlook) ...
                    var fileContent = e.Data.GetFileContent(i); //retrieve dropped file content
                    // Entries with no content are skipped, and the loop moves to the next
                    // descriptor.
                    if (fileContent == null) continue;

                    // give value over...
                    if (fileContent is IntPtr)
                        data = LogicNP.EZNamespaceExtensions.Utils.GetStreamFromStorage((IntPtr)fileContent);
                    // ... or prefer stream
                    if (fileContent is Stream)
                        data = fileContent as Stream;
                    // ... or use file from NSE (Endusers mostly!)
                    if (fileContent is HandleRef)
                        data = LogicNP.EZNamespaceExtensions.Utils.GetStreamFromHGLOBAL((HandleRef)fileContent);

                    // create local temp file
                    var filePath = Path.Combine(FileSystem.GetUniqueTemporaryDirectory(true), descriptors[i].FileName);
                    FileSystem.SaveStreamToFile(data, filePath);
                    // The temporary file's own directory is the source directory, so no extra tree
                    // values come from the temporary path.
                    AddFileRelatedMetadata(batchCollection, new FileInfo(filePath), Path.GetDirectoryName(filePath));

                    if (showStoreDialog)
                    {
                        MetadataCollection newPresetFields;
                        FieldDialogResult result = ShowStoreDialog(batchCollection, descriptors.Length > 1, out newPresetFields);
                        if (result == FieldDialogResult.CommitAll || result == FieldDialogResult.Commit)
                        {
                            // CommitAll stops further prompts, and Commit asks again for the
                            // next file.
                            showStoreDialog = result != FieldDialogResult.CommitAll;
                            presetFields = batchCollection = newPresetFields;
                        }
                        if (result == FieldDialogResult.AbortCurrent) continue;
                        // Abort returns at once; the finally block still removes the temporary
                        // files already written.
                        if (result == FieldDialogResult.Abort) return;
                    }
                    else
                        presetFields = batchCollection.Clone();

                    StoreFile(filePath, presetFields, CurrentProfile.FileCabinetGuid);
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
                // DragDrop shows the error and hands it to the drop source.
                throw;
            }
            finally
            {
                // All temporary locations are removed after every drop, whether it succeeded or
                // not.
                FileSystem.CleanupAllTemporaryLocations(false);
            }
        }

        [Localizable(false)]
        internal void AddFileRelatedMetadata(MetadataCollection metadataCollection, FileInfo fileInfo, string baseSourceDirectory)
        {
            AddFilePathRelatedItems(metadataCollection, baseSourceDirectory, fileInfo.DirectoryName);
            AddFilePropertyRelatedItems(metadataCollection, fileInfo);
        }

        [Localizable(false)]
        private FieldDialogResult ShowStoreDialog(MetadataCollection presetFieldContent, bool multipleFiles, out MetadataCollection commitedFieldContent)
        {
            presetFieldContent.ClearEntriesContains(EMPTY_STRING);

            using (FieldDialog dialog = new FieldDialog())
            {
                dialog.DmsProxy = Dms;
                dialog.IsSearchDialog = false;
                dialog.IgnoreEmptyEntriesVisible = CurrentProfile.ShowDeleteEmptyFieldsCheckbox;
                dialog.PresetFieldContent = presetFieldContent;
                dialog.SystemFieldsVisible = false;
                dialog.DialogId = CurrentProfile.StoreDialogGuid.ToString();
                dialog.FileCabinetId = CurrentProfile.FileCabinetGuid.ToString();
                dialog.CommitAllButtonVisible = multipleFiles;
                dialog.AbortAllPromptEnabled = multipleFiles;

                dialog.ShowDialog();
                commitedFieldContent = dialog.CommitedFieldContent;
                return dialog.Result;
            }
        }

        private bool StoreFiles(List<FileInfo> files, string sourceDirectory, MetadataCollection presetFields, IntPtr hWnd)
        {
            bool showStoreDialog = CurrentProfile.ShowStoreDialog;
            bool showPopup = false;
            int filesCount = files.Count;

            List<int> documentIds = new List<int>();
            DocuwareWebBasket basket = null;
            if (CurrentProfile.WebclientDialogs)
            {
                var sessionInfo = ((PlatformServicesProxy)Dms).GetSessionInfo();

                String basketname = CurrentProfile.WebbasketName;

                Log.Debug("%USER%: " + CurrentProfile.DocuwareUserName);
                Log.Debug("%USERDISPLAYNAME%: " + sessionInfo.UserDisplayName);
                Log.Debug("%USERLOGONNAME%: " + sessionInfo.UserLogonName);
                // Replaces the placeholders in the configured basket name with the profile user
                // name and the session's display and logon names.
                basketname = basketname.ReplaceInvariant("%USER%", CurrentProfile.DocuwareUserName);
                basketname = basketname.ReplaceInvariant("%USERDISPLAYNAME%", sessionInfo.UserDisplayName);
                basketname = basketname.ReplaceInvariant("%USERLOGONNAME%", sessionInfo.UserLogonName);

                basket = ((PlatformServicesProxy)Dms).GetWebBaskets(false).FirstOrDefault(b => b.Name.Equals(basketname, StringComparison.InvariantCultureIgnoreCase));
                // A missing basket throws before any file is stored.
                if (basket == null)
                    throw new Exception("Webbasket with name " + basketname + " not found!");
            }

            // One copy carries values from file to file, so fields a user entered in the dialog
            // stay preset for the next file.
            MetadataCollection presetCollection = presetFields.Clone();
            foreach (FileInfo file in files)
            {
                AddFileRelatedMetadata(presetCollection, file, sourceDirectory);
                if (CurrentProfile.WebclientDialogs)
                {
                    int docId = StoreFile(file.FullName, presetCollection, basket.Guid, true);
                    if (docId > 0)
                        documentIds.Add(docId);
                }
                else
                {
                    if (showStoreDialog)
                    {
                        MetadataCollection newPresetFields;
                        FieldDialogResult result = ShowStoreDialog(presetCollection, files.Count > 1, out newPresetFields);
                        if (result == FieldDialogResult.CommitAll || result == FieldDialogResult.Commit)
                        {
                            showStoreDialog = result != FieldDialogResult.CommitAll;
                            presetCollection = newPresetFields;
                        }
                        if (result == FieldDialogResult.AbortCurrent)
                        {
                            continue;
                        }
                        if (result == FieldDialogResult.Abort)
                        {
                            break;
                        }
                    }
                    // The progress dialog opens once no more store dialogs will be shown, with the
                    // remaining file count as its range.
                    if (!showStoreDialog && !showPopup)
                    {
                        showPopup = true;
                        ProgressDialogHelper.Dialog.Show(filesCount, hWnd);
                    }
                    // Position is files done plus one: with 5 files, the third has filesCount 3,
                    // giving 5 - 3 + 1 = 3.
                    if (showPopup)
                        ProgressDialogHelper.Dialog.SetProgress(files.Count - filesCount + 1, String.Format(Properties.Resources.AXP_Progress_Storing, file.Name));
                    StoreFile(file.FullName, presetCollection, CurrentProfile.FileCabinetGuid);
                }
                filesCount--;
            }

            ProgressDialogHelper.Dialog.Close();

            // The web store dialog gets every stored id and the basket as "b_" plus its GUID. An
            // error result becomes an exception for the caller.
            if (CurrentProfile.WebclientDialogs && documentIds.Count > 0)
            {
                var dms = (PlatformServicesProxy)Dms;
                WebInfusionUtils util = new WebInfusionUtils();
                util.DocuwareOrganizationId = "1";
                util.PlatformUrl = dms.GetPlatformUrl();
                util.IsWindowsAuthentication = String.IsNullOrEmpty(dms.UserName);
                if (!util.IsWindowsAuthentication)
                    util.DocuwareLoginToken = dms.GetLoginToken(true);
                util.HostApplicationName = "ArchiveXplorer";
                WebInfusionResultType result = util.ShowStoreViewDialog(documentIds, String.Format("b_{0}", basket.Guid), CurrentProfile.FileCabinetGuid, CurrentProfile.StoreDialogGuid);
                if (result == WebInfusionResultType.Error) throw new Exception();
            }
            return true;
        }

        private int StoreFile(string file, MetadataCollection metadataCollection, Guid fileCabinetGuid, bool toBasket = false)
        {
            Document document = new Document()
            {
                Files = new List<string>() { file },
                MetadataList = metadataCollection,
                FileCabinetGuid = fileCabinetGuid
            };
            if (!toBasket)
                return Dms.StoreDocument(fileCabinetGuid, document);
            return Dms.WebBasketStoreDocument(fileCabinetGuid, document);
        }

        private void EditFolderIndex(string fullItemPath, IntPtr hWnd)
        {
            if (DialogResult.No == MessageBox.Show(Properties.Resources.AXP_EditFolderIndex_AskContinueMessage, Properties.Resources.AXP_EditFolderIndex_MessageBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                return;

            MetadataCollection metadataCollection = GetPathRelatedCriteria(false, fullItemPath, false, true);

            List<Document> docList = Dms.SearchFileCabinetFast(CurrentProfile.FileCabinetGuid, metadataCollection, SearchMode.ssmExact, CurrentProfile.FileExtensionField, CurrentProfile.ShowCheckedOut, 0, false);
            if (docList == null || docList.Count == 0)
                MessageBox.Show(Properties.Resources.AXP_EditFolderIndex_NoDocumentsWarningMessage, Properties.Resources.AXP_EditFolderIndex_MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
            else
            {
                if (OpenEditIndexDialog(docList.Select(d => d.DocumentId).ToList()))
                {
                    Win32.RefreshWindow();
                }
            }
        }

        private bool RenameFolder(string path, string newName, IntPtr hwnd)
        {
            MetadataCollection searchCriteria = GetPathRelatedCriteria(false, path, false, true);

            List<Document> docList = Dms.SearchFileCabinetFast(CurrentProfile.FileCabinetGuid, searchCriteria, SearchMode.ssmExact, null, false, 0, false);
            if (docList.Count > 5)
            {
                if (DialogResult.No == MessageBox.Show(String.Format(Properties.Resources.AXP_RenameFolder_ManyFilesMsg, docList.Count), Properties.Resources.AXP_RenameFolder_ManyFilesTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    return false;
            }

            ProgressDialogHelper.Dialog.Show(docList.Count, hwnd);
            try
            {
                for (int i = 0; i < docList.Count; i++)
                {
                    Document document = docList[i];
                    try
                    {
                        Log.DebugFormat("Change Indexdata for DocId {0} [{1}]", document.DocumentId, i + 1);
                        string fieldValue = string.Empty;
                        if (!string.IsNullOrWhiteSpace(CurrentProfile.FileNameField) && document.MetadataList.Contains(CurrentProfile.FileNameField))
                        {
                            fieldValue = document.MetadataList[CurrentProfile.FileNameField].FieldValue;
                        }
                        if (string.IsNullOrWhiteSpace(fieldValue))
                            fieldValue = document.DocumentId.ToString();
                        ProgressDialogHelper.Dialog.SetProgress(i, String.Format(Properties.Resources.AXP_Progress_RenameFolder, fieldValue));
                        // The folder's own field is Tree[TreeLevel - 1]: a folder at level 2 with
                        // internalPath "2020" edits Tree[0].
                        document.MetadataList.SetValue(CurrentProfile.Tree[TreeLevel - 1], newName, true);
                        Dms.ModifyDocumentMetadata(CurrentProfile.FileCabinetGuid, document);
                        // The last path segment is replaced with the new name and internalPath
                        // recomputed, so later criteria use the new value.
                        FullPath = FullPath.Substring(0, FullPath.LastIndexOf(@"\")) + @"\" + newName;
                        internalPath = GetVirtualPathFromFullpath(FullPath, configName);
                    }
                    catch (Exception ex)
                    {
                        Log.Error(String.Format("Error renaming folder. Document {0}", document.DocumentId), ex);
                        string message = String.Format(Properties.Resources.AXP_RenameFolder_ModifyIndexErrorMsg, document.DocumentId, ex.Message);
                        DialogResult answer = MessageBox.Show(message, Properties.Resources.AXP_RenameFolder_ModifyIndexTitle, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation);
                        if (answer == DialogResult.Abort)
                        {
                            break;
                        }
                        if (answer == DialogResult.Retry)
                            i--;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error renaming folder.", ex);
                return false;
            }
            finally
            {
                ProgressDialogHelper.Dialog.Close();
            }

            return true;
        }

        public static void DirectoryCopy(string src, string dest)
        {
            Directory.CreateDirectory(dest);

            DirectoryInfo diSource = new DirectoryInfo(src);
            foreach (FileSystemInfo item in diSource.GetFileSystemInfos())
            {
                string destPath = Path.Combine(dest, item.Name);
                if (item is System.IO.FileInfo)
                    File.Copy(item.FullName, destPath);
                else
                {
                    Directory.CreateDirectory(destPath);
                    DirectoryCopy(item.FullName, destPath);
                }
            }
        }

        [Localizable(false)]
        public override bool OnOpen(ExecuteMenuitemsEventArgs e)
        {
            try
            {
                if (e.Children.Length == 1)
                {
                    ArchiveXplorerItem item = e.Children[0] as ArchiveXplorerItem;
                    if (item != null)
                    {
                        List<Rights> cabinetRights = Dms.GetRights(CurrentProfile.FileCabinetGuid, item.DocId);
                        bool canEdit = cabinetRights.Contains(Rights.DWRIGHT_UPDATEDOCUMENT) && !item.IsCheckedOut;
                        if (Path.GetExtension(item.FullPath).Equals(".zip", StringComparison.InvariantCultureIgnoreCase))
                            canEdit = false;
                        int defaultAction = GetDefaultAction(CurrentProfile.WebClientAvailable, canEdit);
                        string verb = "";
                        // Other default values leave verb empty, so nothing is executed.
                        switch (defaultAction)
                        {
                            case 0:
                                verb = "actionEdit";
                                break;
                            case 1:
                                verb = "actionOpenWebClient";
                                break;
                            case 5:
                                verb = "actionOpenWebResultList";
                                break;
                            case 6:
                                verb = "actionOpen";
                                break;
                        }
                        ExecuteMenuItem(new List<ArchiveXplorerItem> { item }, verb, e.HWnd);
                    }
                }
            }
            catch (Exception ex)
            {
                ExceptionHandler.HandleException(ex, false);
            }
            return true;
        }

        [Localizable(false)]
        private IEnumerable<object> ListFolder()
        {
            Log.Debug("Called");
            Log.DebugFormat("FullPath " + FullPath);
            Log.DebugFormat("internalPath " + internalPath);
            var virtualPath = (internalPath == null ? new string[0] : internalPath.Split('\\'));

            MetadataCollection searchCriteria = new MetadataCollection();
            if (virtualPath.Length != 0)
            {
                for (int i = 0; i < virtualPath.Length; i++)
                {
                    string value = virtualPath[i];
                    Log.DebugFormat("Path {0} v={1}", i, value);
                    if (value == "*")
                        value = ArchiveXplorerFolder.EMPTY_STRING;
                    searchCriteria.SetValue(CurrentProfile.Tree[i], value, true);
                }
            }

            List<Object> folders = new List<object>();
            Log.DebugFormat("GetTreeItem for level {0}", level);
            // GetTreeItem is 1-based, so at level 2 this is Tree[1], the field below the folder's
            // own one.
            string treeItem = CurrentProfile.GetTreeItem(level);
            if (treeItem == null) // wenn es keine Unterebene gibt, nichts tun.
            {
                return null;
            }

            try
            {
                // Blank values are skipped: documents with that field empty are shown through the
                // "*" folder instead.
                foreach (string dir in Dms.GetSelectList(CurrentProfile.FileCabinetGuid, CurrentProfile.TreeStructureDialogGuid, treeItem, searchCriteria, CurrentProfile.IsSelective))
                {
                    string value = dir;
                    if (String.IsNullOrWhiteSpace(value))
                    {
                        continue;
                    }
                    folders.Add(new ArchiveXplorerFolder(FullPath + @"\" + value, configName, level + 1, CurrentProfile.MaximumResults));
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error GetSelectList()", ex);
                return null;
            }


            // Example: with tree Year, Customer, Project at level 2 "2020", records with an empty
            // Customer but some Project value produce a "*" folder for them.
            if (CurrentProfile.ShowEmptyFolders && level > 1)
            {
                Log.Debug("Search if empty, next not empty");
                string nextTreeItem = CurrentProfile.GetTreeItem(level + 1);
                if (nextTreeItem != null)
                {
                    //searching for empty pictional folder if next folderlevel is not empty
                    searchCriteria.SetValue(treeItem, ArchiveXplorerFolder.EMPTY_STRING, true);
                    if (Dms.GetSelectList(CurrentProfile.FileCabinetGuid, CurrentProfile.TreeStructureDialogGuid, nextTreeItem, searchCriteria, CurrentProfile.IsSelective).Count > 0)
                        folders.Add(new ArchiveXplorerFolder(FullPath + @"\*", configName, level + 1, CurrentProfile.MaximumResults));
                }
            }

            return folders;
        }

        private IEnumerable<object> ListDocuments(IntPtr hWnd)
        {
            bool isUnfiltered = CurrentProfile.UnfilteredLevel <= 0 || level < CurrentProfile.UnfilteredLevel;

            MetadataCollection searchCriteria = GetPathRelatedCriteria(isUnfiltered);
            try
            {
                // Failing to read the predefined values only logs; the search runs with the path
                // criteria alone.
                List<DocuwareField> fieldList = Dms.GetDialogFields(CurrentProfile.FileCabinetGuid, CurrentProfile.SearchDialogGuid);
                if (fieldList != null)
                    foreach (DocuwareField field in fieldList)
                    {
                        if (String.IsNullOrWhiteSpace(field.PredefinedValue))
                            continue;
                        if (searchCriteria.Contains(field.DatabaseName))
                            continue;
                        searchCriteria.SetValue(field.DatabaseName, field.PredefinedValue, true);
                    }
            }
            catch (Exception ex)
            {
                Log.Error("Cannot set additional search dialog fields based on predefined dialog values.", ex);
            }

            return ListDocuments(searchCriteria, null, hWnd);
        }

        private IEnumerable<object> ListDocuments(MetadataCollection searchCriteria, string aliasConfigName, IntPtr hWnd)
        {
            int maxCount = GetMaxCount(FullPath, CurrentProfile);

            return ListDocuments(Dms.SearchFileCabinetFast(CurrentProfile.FileCabinetGuid, CurrentProfile.SearchDialogGuid, searchCriteria, SearchMode.ssmExact, CurrentProfile.FileExtensionField, CurrentProfile.ShowCheckedOut, maxCount, false), aliasConfigName, hWnd);
        }

        private IEnumerable<object> ListDocuments(List<Document> fetchedDocuments, string aliasConfigName, IntPtr hWnd)
        {
            Log.Debug("ListDocuments Count: " + fetchedDocuments.Count.ToString());
            var nameFieldName = CurrentProfile.FileNameField;

            List<Object> items = new List<object>();

            foreach (Document document in fetchedDocuments)
            {
                // Entries flagged as NoDocument are not listed.
                if (document.NoDocument)
                {
                    Log.Debug("Skip over Database Entry");
                    continue;
                }
                string extension = GetVirtualExtensionToDocument(document);
                string realFileName = GetDisplayFileName(nameFieldName, document);
                // The extension is added only when missing, ignoring case: "Report.PDF" stays as
                // it is, and "Report" becomes "Report.pdf".
                if (!realFileName.EndsWith(extension, true, null))
                    realFileName += extension;
                // The item data is the document's data string followed by a DW_FEX marker carrying
                // the extension.
                ArchiveXplorerItem item = new ArchiveXplorerItem(FullPath + @"\" + realFileName, document.DocumentId, aliasConfigName ?? configName, _lastConfigName, document.GetDataString() + "DW_FEX|" + extension + "|");
                item.IsLockedByCurrentUser = false;
                items.Add(item);
            }

            bool showAllDocuments = items.Count == 0;
            string title = Win32.GetWindowText(hWnd);
            if (!showAllDocuments)
            {
                foreach (var openWord in LogicNP.EZNamespaceExtensions.Utils.OpenDialogWordList)
                    if (title.IndexOf(openWord, StringComparison.InvariantCultureIgnoreCase) >= 0)
                    {
                        showAllDocuments = true;
                        break;
                    }
            }
            // The placeholder appears only when the profile limits results.
            if (!showAllDocuments && CurrentProfile.MaximumResults > 0)
            {
                var item = new ArchiveXplorerItem(FullPath + @"\Show more documents", 0, aliasConfigName ?? configName, _lastConfigName, string.Empty);
                item.IsMoreDocumentsItem = true;
                items.Add(item);
            }
            return items;
        }

        private IEnumerable<object> ListRecentConfigurations()
        {
            return GetRecentItems(null);
        }

        private IEnumerable<object> ListRecentLocations()
        {
            return GetRecentItems(name);
        }

        private IEnumerable<object> GetRecentItems(string configName)
        {
            List<string> recentLocations = GetRecentLocationsSetting();
            List<object> items = new List<object>();

            bool getAllConfigurations = String.IsNullOrWhiteSpace(configName);
            List<string> folders = new List<string>();
            int folderLevel = getAllConfigurations ? 2 : 3;

            if (getAllConfigurations)
            {
                // get recent sorted list of recent configNames
                foreach (var item in recentLocations)
                {
                    // get first value = configName;
                    string folderName = item.TrimStart('\\').Split('\\')[0];
                    if (!folders.Contains(folderName))
                        folders.Add(folderName);
                }
                folders.Sort();
            }
            else
            {
                foreach (var item in recentLocations)
                {
                    string folderName = item.TrimStart('\\').Split('\\')[0];
                    // filter the wished configName
                    if (!folderName.Equals(configName, StringComparison.InvariantCultureIgnoreCase))
                        continue;
                    folders.Add(item);   // first, take it as it is
                }
            }
            // create items in the order step by step as they come in list
            foreach (var folder in folders)
            {
                if (configName != null)
                {
                    // Cutting the config name length off a path that starts with a backslash
                    // leaves one leftover character of the name. The split count therefore equals
                    // the segment count: "\Inv\2020\Smith" with "Inv" gives "v\2020\Smith", which
                    // is 3.
                    folderLevel = folder.Substring(configName.Length).Split('\\').Length;
                    items.Add(new ArchiveXplorerFolder(folder, configName, folderLevel, 0) { parentConfigName = SYSFOLDER_RECENT });
                }
                else
                    items.Add(new ArchiveXplorerFolder(folder, SYSFOLDER_RECENT, folderLevel, 0));
            }

            return items;
        }

        public static void AddRecentLocation(string path, int maxRecentLocation)
        {
            try
            {
                List<string> recentLocations = GetRecentLocationsSetting();

                if (recentLocations.Contains(path))
                    return;

                recentLocations.Insert(0, path);
                //copy list
                var copiedLocations = new List<string>(recentLocations);

                string profileName = path.TrimStart('\\').Split('\\')[0]; // recent location of one profile
                var profileLocations = copiedLocations.Where(li => li.TrimStart('\\').Split('\\')[0].Equals(profileName));
                if (profileLocations.Count() > maxRecentLocation)
                    recentLocations.Remove(profileLocations.Last());

                SetRecentLocationsSettings(recentLocations);
            }
            catch (Exception ex)
            {
                Log.Error("Error adding recent location.", ex);
            }
        }

        [Localizable(false)]
        internal static void CleanupFiles(string documentFileFullPath)
        {
            var filesToDelete = new[]
            {
                documentFileFullPath, 
                documentFileFullPath + ".sync"
            };

            foreach (string file in filesToDelete)
            {
                try
                {
                    if (!File.Exists(file))
                        continue;
                    Log.DebugFormat("Deleting {0}", file);
                    File.Delete(file);
                }
                catch {}
            }
        }

        [Localizable(false)]
        private string GetVirtualExtensionToDocument(Document document)
        {
            string virtualExtension = string.Empty;
            if (CurrentProfile.ShowTiffAsPdf)
                virtualExtension = document.VirtualExtensionPdf;
            else
                virtualExtension = document.VirtualExtension;

            if (String.IsNullOrWhiteSpace(virtualExtension))
                virtualExtension = document.VirtualExtension;

            return "." + virtualExtension.ToLower();
        }

        [Localizable(false)]
        private MetadataCollection GetPathRelatedCriteria(bool setCurrentEmpty)
        {
            return GetPathRelatedCriteria(setCurrentEmpty, internalPath, true, true);
        }

        [Localizable(false)]
        internal MetadataCollection GetPathRelatedCriteria(bool setCurrentEmpty, string itemPath, bool addEmptySearchOperators, bool quoteValue, bool escapeValue = true)
        {
            MetadataCollection searchCriteria = new MetadataCollection();

            var virtualPath = itemPath.Split(new char[] { '\\' });
            if (virtualPath.Length != 0)
            {
                if (addEmptySearchOperators)
                {
                    //initialize all treefields with empty searchstring
                    foreach (var item in CurrentProfile.Tree)
                        searchCriteria.SetValue(item, ArchiveXplorerFolder.EMPTY_STRING, true);
                }

                for (int i = 0; i < virtualPath.Length; i++)
                {
                    string value = virtualPath[i];
                    bool isEmptyItem = (value == "*");
                    if (isEmptyItem)
                    {
                        value = ArchiveXplorerFolder.EMPTY_STRING;
                    }
                    // Escaping comes before quoting, so quote characters added here are not
                    // escaped themselves.
                    if (escapeValue)
                        value = StringHelper.EscapeString(value);
                    if (quoteValue)
                        value = value.Quote('\"');
                    searchCriteria.SetValue(CurrentProfile.Tree[i], value, true);
                    if (isEmptyItem)
                    {
                        // Segment i is level i + 1, so the next field is the 1-based item i + 2.
                        string nextTreeItem = CurrentProfile.GetTreeItem(i + 2);
                        if (nextTreeItem != null)
                            searchCriteria.SetValue(nextTreeItem, ArchiveXplorerFolder.EMPTY_STRING, true);
                    }
                }
            }
            if (setCurrentEmpty)
            {
                string treeItem = CurrentProfile.GetTreeItem(level);
                if (treeItem != null)
                    searchCriteria.SetValue(treeItem, ArchiveXplorerFolder.EMPTY_STRING, true);
            }

            return searchCriteria;
        }

        [Localizable(false)]
        private void AddFilePathRelatedItems(MetadataCollection metadataCollection, string sourcePath, [Localizable(false)] string path)
        {
            if (sourcePath.Length > 0 && path.StartsWith(sourcePath))
                path = path.Substring(sourcePath.Length);

            // Disk paths use the system's separator and archive paths a backslash.
            string[] folders = path.Split(new char[] { Path.DirectorySeparatorChar, '\\' }, StringSplitOptions.RemoveEmptyEntries);

            int i = 0;
            for (int iTree = TreeLevel; iTree < CurrentProfile.Tree.Count; iTree++)
            {
                if (i < folders.Length)
                    metadataCollection.SetValue(CurrentProfile.Tree[iTree], folders[i++], true);
                else
                    metadataCollection.SetValue(CurrentProfile.Tree[iTree], String.Empty, true);
            }
        }

        [Localizable(false)]
        internal void AddFilePropertyRelatedItems(MetadataCollection metadataCollection, FileInfo fileInfo, bool createNewEntry = false)
        {
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldCreationDate, fileInfo.CreationTime.ToShortDateString(), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldExtension, fileInfo.Extension.TrimStart('.'), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldFolder, fileInfo.DirectoryName.Split(Path.DirectorySeparatorChar).Last(), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldLastAccessDate, fileInfo.LastAccessTime.ToShortDateString(), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldModifiedDate, fileInfo.LastWriteTime.ToShortDateString(), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldPath, fileInfo.DirectoryName, createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldRandom, StringHelper.GetRandomString(8), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.PropertyFieldSize, fileInfo.Length.ToString("D"), createNewEntry);
            SetFilePropertyMetadata(metadataCollection, CurrentProfile.FileNameField, Path.GetFileNameWithoutExtension(fileInfo.FullName), createNewEntry);
        }

        [Localizable(false)]
        private void SetFilePropertyMetadata(MetadataCollection metadataCollection, string fieldName, string value, bool createNewEntry = false)
        {
            if (string.IsNullOrWhiteSpace(fieldName))
                return;
            if (!createNewEntry && !metadataCollection.Contains(fieldName))
                return;
            metadataCollection.SetValue(fieldName, value, true);
        }

        [Localizable(false)]
        private void Connect(IntPtr hWnd = default(IntPtr), ArchiveProfile customProfile = null)
        {
            ArchiveProfile profile = CurrentProfile;
            if (customProfile != null)
                profile = customProfile;
            try
            {
                if (profile == null)
                    return;
                string errorMessage;
                if (!CheckLicense(out errorMessage))
                {
                    MessageBox.Show(String.Format("Invalid license.\n\nDetails: {0}", errorMessage), "License check", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                if (!Dms.IsConnected)
                {
                    ShowWaitDialogDelayed(hWnd);
                    Dms.DocuwareServer = profile.DocuwareServer;
                    Dms.DocuwareServerPort = profile.DocuwarePort;
                    Dms.UserName = profile.DocuwareUserName;
                    Dms.Password = profile.DocuwarePassword;
                    Dms.Organization = profile.DocuwareOrganization;
                    Dms.Login("");
                }
            }
            catch (NullReferenceException e)
            {
                Log.Error(e.Message);
            }
            catch (Exception ex)
            {
                bool suppress = ex.Message.StartsWith("401");
                ExceptionHandler.HandleException(ex, false, false, suppress);
            }
            finally
            {
                ProgressDialogHelper.Dialog.Close();
            }
        }

        private void Disconnect()
        {
            Log.Debug("Disconnect called");
            try
            {
                Dms?.Logout();
            }
            catch (Exception ex)
            {
                ExceptionHandler.HandleException(ex, false);
            }
        }

        [Localizable(false)]
        private void ShowWaitDialogDelayed(IntPtr hWnd)
        {
            ProgressDialogHelper.Dialog.Show(hWnd);
        }

        [Localizable(false)]
        private bool CheckLicense(out string failureMessage)
        {
            failureMessage = string.Empty;
            if (CurrentProfile == null)
                return true;

            Telmevio.Licensing.License License = new Telmevio.Licensing.License(1810);
            if (!String.IsNullOrWhiteSpace(CurrentProfile.LicenseKey))
                if (!License.Register(CurrentProfile.LicenseKey))
                    Log.Warn("Unable to register license");
            if (!License.IsLicensed())
            {
                failureMessage = String.Format(Properties.Resources.AXP_CheckLicense_ErrorMessage, License.LicensedTo, License.Status);
                return false;
            }
            else
            {
                failureMessage = string.Empty;
                return true;
            }
        }

        [Localizable(false)]
        public static string PathCombine(string p1, string p2)
        {
            if (p1 == null)
                p1 = string.Empty;
            if (p2 == null)
                p2 = string.Empty;
            return p1.TrimEnd('\\') + @"\" + p2.TrimStart('\\');
        }

        [Localizable(false)]
        public static void BrowseTo(string targetFolder, IntPtr hWnd, BrowseFlags flags)
        {
            try
            {
                LogicNP.EZNamespaceExtensions.Utils.BrowseTo(@"::{20D04FE0-3AEA-1069-A2D8-08002B30309D}\::{0C83238F-AE09-4467-89C1-5280BDD0A319}\" + targetFolder, hWnd, flags);
            }
            catch (Exception ex)
            {
                Log.Error(String.Format("Cannot browse to folder {0}", targetFolder), ex);
            }
        }

        static List<string> GetRecentLocationsSetting()
        {
            List<string> recentLocations = new List<string>();
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "UserConfig.config");
            if (!File.Exists(path))
                return recentLocations;
            System.Data.DataTable table = new System.Data.DataTable("settings");
            table.Columns.Add("RecentLocations", typeof(string));
            table.ReadXml(path);

            for (int x = 0; x < table.Rows.Count; x++)
            {
                recentLocations.Add(table.Rows[x]["RecentLocations"].ToString());
            }
            return recentLocations;
        }

        static void SetRecentLocationsSettings(List<string> recentLocations)
        {
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "UserConfig.config");
            System.Data.DataTable table = new System.Data.DataTable("settings");
            table.Columns.Add("RecentLocations", typeof(string));
            foreach (string location in recentLocations)
            {
                table.Rows.Add(new String[] { location });
            }
            table.WriteXml(path);
        }

        static private string GetDisplayFileName(string fieldName, Document document)
        {
            string realFileName = string.Empty;
            if (!string.IsNullOrWhiteSpace(fieldName))
            {
                if (document.MetadataList.Contains(fieldName))
                    realFileName = document.MetadataList[fieldName].FieldValue;
            }
            realFileName = String.IsNullOrWhiteSpace(realFileName) ? document.DocumentId.ToString() : realFileName;
            return realFileName;
        }

        public static void UpdateDocument(int documentId, List<string> files, ArchiveProfile profile)
        {
            DocumentVersion version = new DocumentVersion();
            DocumentChangedDialogResult choice = DocumentChangedDialogResult.Append;
            bool promptAppend = true;
            Document document = Dms.GetDocumentFromFileCabinet(profile.FileCabinetGuid, documentId);
            List<string> allFiles = new List<string>(document.Files);
            allFiles.Add(files[0]);
            if (!String.IsNullOrWhiteSpace(profile.FileExtensionField))
                document.MetadataList.SetValue(profile.FileExtensionField, DocuwareProxyBase.GetVirtualExtension(document.Files), false);
            if (choice == DocumentChangedDialogResult.NewVersion)
            {
                document.Files = new List<string>() { files[0] };
                Dms.StoreDocumentVersion(profile.FileCabinetGuid, document, version);
                Win32.RefreshWindow();
            }

            if (choice == DocumentChangedDialogResult.Overwrite)
            {
                document.Files = new List<string>() { files[0] };
                Dms.UpdateDocument(profile.FileCabinetGuid, document, UpdateMode.dwmReplace);
                Win32.RefreshWindow();
            }

            if (choice == DocumentChangedDialogResult.Append)
            {
                if (
                    !promptAppend ||
                    MessageBox.Show(Properties.Resources.AXP_AppendFilesMsg,
                        Properties.Resources.AXP_AppendFilesTitle,
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    document.Files.AddRange(files);
                    Dms.AttachDocument(profile.FileCabinetGuid, document);
                    Win32.RefreshWindow();
                }
            }
        }

        public override ShellToolbarButton[] GetToolbarButtons()
        {
            return base.GetToolbarButtons();
        }
    }
}
