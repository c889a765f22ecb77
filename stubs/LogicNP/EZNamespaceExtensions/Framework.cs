// Stand-in for LogicNP's EZNamespaceExtensions framework, from which the Explorer extension derives
// its folders and items. What Explorer would do (browse, clipboard, rename, refresh) is handed to
// the host that loaded the extension, through INSEHost; registration writes the registry as a
// COM registration would.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;

namespace LogicNP.EZNamespaceExtensions
{
    /// <summary>What the hosting shell does for the extension.</summary>
    public interface INSEHost
    {
        void Browse(string path, IntPtr hWnd, BrowseFlags flags);
        /// <summary>Browses into a folder the shell has listed, where the shell keeps it.</summary>
        void Explore(NSEFolder folder, IntPtr hWnd);
        void AddChild(NSEFolder folder, NSEItem item);
        void Refresh(NSEFolder folder);
        void Select(NSEItem item, ItemSelectionCommand command);
        void Removed(NSEItem item);
        NSEItem[] GetSelectedItems(NSEFolder folder);
        CommonDialogType HostType { get; }
        NSEDataObject Clipboard { get; set; }
        void BeginRename(NSEItem item, IntPtr hWnd);
    }

    public static class NSEHost
    {
        public static INSEHost Current { get; set; }
    }

    public class NSEItem
    {
        public NSEItem()
        {
        }

        public virtual void GetIconFileAndIndex(GetIconFileAndIndexEventArgs e) { }
        public virtual bool IsValid() => true;
        public virtual string GetInfoTip() => string.Empty;
        public virtual void Serialize(BinaryWriter writer) { }
        public virtual void DragDrop(NSEDragEventArgs e) { }
        public virtual void DragEnter(NSEDragEventArgs e) { }
        public virtual void DragOver(NSEDragEventArgs e) { }
        public virtual string GetDisplayName() => string.Empty;
        public virtual NSEItemAttributes GetAttributes(NSEItemAttributes requested) => requested;
        public virtual bool OnChangeName(ChangeNameEventArgs e) => false;
        public virtual bool GetColumnValueEx(ref VARIANT value, ShellColumn column) => false;
        public virtual int CompareTo(NSEItem other, ShellColumn column) => string.Compare(GetDisplayName(), other.GetDisplayName(), StringComparison.CurrentCultureIgnoreCase);
        public virtual FileDescriptor GetFileDescriptor() => new FileDescriptor { FileName = GetDisplayName() };
        public virtual string GetDisplayNameEx(DisplayNameFlags flags) => GetDisplayName();
        public virtual void GetThumbnail(GetThumbnailEventArgs e) { }
        public virtual void GetOverlayIcon(GetOverlayIconEventArgs e) { }
        public virtual int[] GetPreviewDetailsColumnIndices() => new int[0];
        public virtual int[] GetContentViewColumnIndices() => new int[0];
        public virtual int[] GetTileViewColumnIndices() => new int[0];
        public virtual CachingPolicy GetThumbnailCachingPolicy() => CachingPolicy.Default;
        public virtual Stream GetStream() => null;

        public void Select(ItemSelectionCommand command) => NSEHost.Current?.Select(this, command);

        /// <summary>Takes the item out of the shell's view.</summary>
        public void Delete() => NSEHost.Current?.Removed(this);
    }

    public class NSEFolder : NSEItem
    {
        public NSEFolder()
        {
        }

        public virtual NSETargetInfo GetNSETargetInfo() => null;
        public virtual void GetMenuItems(GetMenuitemsEventArgs e) { }
        public virtual void GetDataObject(GetDataObjectEventArgs e) { }
        public virtual bool OnDelete(ExecuteMenuitemsEventArgs e) => false;
        public virtual ShellColumn[] GetColumns() => new ShellColumn[0];
        public virtual IEnumerable GetChildren(GetChildrenEventArgs e) => null;
        public virtual NSEItem DeserializeChild(BinaryReader reader) => null;
        public virtual NSEItem GetChildFromDisplayName(GetChildFromDisplayNameEventArgs e) => null;
        public virtual void OnCommonDialogOKButtonClicked(CommonDialogOKButtonClickedEventArgs e) { }
        public virtual void OnSelectionChanged() { }
        public virtual bool OnOpen(ExecuteMenuitemsEventArgs e) => false;
        public virtual ShellToolbarButton[] GetToolbarButtons() => new ShellToolbarButton[0];

        /// <summary>
        /// The shell's own verbs: Explore browses into a folder, copy puts the items on the
        /// clipboard, paste drops the clipboard onto the folder, delete and rename go to the
        /// extension's handlers.
        /// </summary>
        public virtual void OnExecuteMenuItem(ExecuteMenuitemsEventArgs e)
        {
            var host = NSEHost.Current;
            var target = e.Children.Length == 1 && e.Children[0] is NSEFolder folder ? folder : this;
            switch (e.MenuItem.Verb)
            {
                case "Explore":
                    host?.Explore(target, e.HWnd);
                    break;
                case "copy":
                    var copy = new GetDataObjectEventArgs(e.Children);
                    GetDataObject(copy);
                    copy.DataObject.Children = e.Children;
                    if (host != null)
                        host.Clipboard = copy.DataObject;
                    break;
                case "paste":
                    if (host?.Clipboard != null)
                        target.DragDrop(new NSEDragEventArgs(host.Clipboard, DragDropEffects.Copy, 0, e.HWnd));
                    break;
                case "delete":
                    OnDelete(e);
                    break;
                case "rename":
                    if (e.Children.Length == 1)
                        host?.BeginRename(e.Children[0], e.HWnd);
                    break;
            }
        }

        public void AddChild(NSEItem item) => NSEHost.Current?.AddChild(this, item);
        public void RefreshView() => NSEHost.Current?.Refresh(this);
        public void NotifyUpdated() => NSEHost.Current?.Refresh(this);
        public NSEItem[] GetSelectedItems() => NSEHost.Current?.GetSelectedItems(this) ?? new NSEItem[0];
        public CommonDialogType HostType => NSEHost.Current?.HostType ?? CommonDialogType.NSE_COMMONDIALOGTYPE_OTHER;

        /// <summary>Registers the folder type as a namespace extension below My Computer.</summary>
        public static void RegisterExtension(Type type)
        {
            string clsid = type.GUID.ToString("B").ToUpperInvariant();
            var folder = (NSEFolder)Activator.CreateInstance(type);
            var info = folder.GetNSETargetInfo();
            Registration.WriteClass(type, info?.Name ?? type.Name);
            using (var key = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsid))
                key.SetValue("InfoTip", info?.InfoTip ?? string.Empty);
            using (var key = Registry.LocalMachine.CreateSubKey(Registration.NameSpace + clsid))
                key.SetValue(string.Empty, info?.Name ?? type.Name);
        }

        public static void UnregisterExtension(Type type)
        {
            Registry.LocalMachine.DeleteSubKeyTree(Registration.NameSpace + type.GUID.ToString("B").ToUpperInvariant(), false);
            Registration.DeleteClass(type);
        }
    }

    /// <summary>The registry entries of an in-process shell extension class.</summary>
    public static class Registration
    {
        public const string NameSpace = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\";
        public const string Approved = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved";

        public static void WriteClass(Type type, string name)
        {
            string clsid = type.GUID.ToString("B").ToUpperInvariant();
            using (var key = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsid))
            {
                key.SetValue(string.Empty, name);
                using (var server = key.CreateSubKey("InprocServer32"))
                {
                    server.SetValue(string.Empty, "mscoree.dll");
                    server.SetValue("Class", type.FullName);
                    server.SetValue("Assembly", type.Assembly.FullName);
                    server.SetValue("CodeBase", new Uri(type.Assembly.Location).AbsoluteUri);
                    server.SetValue("ThreadingModel", "Apartment");
                }
            }
            using (var key = Registry.LocalMachine.CreateSubKey(Approved))
                key.SetValue(clsid, name);
        }

        public static void DeleteClass(Type type)
        {
            string clsid = type.GUID.ToString("B").ToUpperInvariant();
            Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\" + clsid, false);
            using (var key = Registry.LocalMachine.OpenSubKey(Approved, true))
                key?.DeleteValue(clsid, false);
        }
    }

    public class NSETargetInfo
    {
        public NSETargetInfo(string name, NSETarget target, NSEItemAttributes attributes)
        {
            Name = name;
            Target = target;
            Attributes = attributes;
        }

        public string Name { get; }
        public NSETarget Target { get; }
        public NSEItemAttributes Attributes { get; }
        public string IconFile { get; set; }
        public int IconIndex { get; set; }
        public string InfoTip { get; set; }
        public Dictionary<string, string> RootNodeProperties { get; } = new Dictionary<string, string>();

        public void AddRootNodeProperty(string name, string value) => RootNodeProperties[name] = value;
    }

    public class ShellColumn
    {
        public ShellColumn(string caption)
        {
            Name = caption;
        }

        public string Name { get; }
        public Guid FormatIdentifier { get; set; }
        public int PropertyIdentifier { get; set; }
        public ShellColumnDataType DataType { get; set; }
        /// <summary>The position in the folder's columns, which the host sets.</summary>
        public int Index { get; set; }
    }

    /// <summary>A column value.</summary>
    public class VARIANT
    {
        public VarType vt { get; private set; }
        public object Value { get; private set; }

        public void SetValue(string value) => Set(VarType.VT_BSTR, value);
        public void SetValue(long value) => Set(VarType.VT_UI8, value);
        public void SetValue(DateTime value, bool isLocal) => Set(VarType.VT_DATE, isLocal ? value : value.ToLocalTime());

        private void Set(VarType type, object value)
        {
            vt = value == null ? VarType.VT_EMPTY : type;
            Value = value;
        }

        public override string ToString() => Value is DateTime date ? date.ToString("g") : Value?.ToString() ?? string.Empty;
    }

    public class ShellMenu
    {
        public List<ShellMenuItem> Items { get; } = new List<ShellMenuItem>();

        public ShellMenuItem AddItem(string text) => AddItem(text, string.Empty, string.Empty);

        public ShellMenuItem AddItem(string text, string verb, string helpText)
        {
            var item = new ShellMenuItem { Text = text, Verb = verb, HelpText = helpText };
            Items.Add(item);
            return item;
        }
    }

    public class ShellMenuItem
    {
        private ShellMenu _subMenu;

        public string Text { get; set; }
        public string Verb { get; set; }
        public string HelpText { get; set; }
        public bool Enabled { get; set; } = true;
        public bool DefaultItem { get; set; }
        public bool Separator { get; set; }
        public bool Checked { get; set; }
        public bool HasSubMenu { get; set; }
        public ShellMenu SubMenu => _subMenu ?? (_subMenu = new ShellMenu());
    }

    public class ShellToolbarButton
    {
    }

    public class FileDescriptor
    {
        public string FileName { get; set; }
        public FileAttributes Attributes { get; set; }
        public DateTime CreationTime { get; set; }
        public DateTime LastAccessTime { get; set; }
        public DateTime LastWriteTime { get; set; }
        public long FileSize { get; set; }
    }

    /// <summary>Data moved by the clipboard or by dragging: file lists, or file contents with descriptors.</summary>
    public class NSEDataObject
    {
        private readonly DataObject _data = new DataObject();
        private FileDescriptor[] _descriptors = new FileDescriptor[0];
        private object[] _contents = new object[0];

        public DragDropEffects PreferredDropEffect { get; set; }
        public DragDropEffects PerformedDropEffect { get; set; }
        public DragDropEffects PasteSucceded { get; set; }
        public NSEItem[] Children { get; set; }
        public bool HasFileData { get; private set; }

        public void SetHasFileData() => HasFileData = true;
        public bool GetDataPresent(string format) => _data.GetDataPresent(format);
        public object GetData(string format) => _data.GetData(format);
        public void SetData(string format, object data) => _data.SetData(format, data);
        public FileDescriptor[] GetFileDescriptors() => _descriptors;
        public object GetFileContent(int index) => _contents[index];

        /// <summary>Files that exist only as data, as a mail program offers its attachments.</summary>
        public void SetFileContents(FileDescriptor[] descriptors, Stream[] contents)
        {
            _descriptors = descriptors;
            _contents = contents;
            // Here the two formats hold the managed descriptor and stream arrays themselves. On
            // the Windows clipboard, FileGroupDescriptorW is a single FILEGROUPDESCRIPTORW memory
            // block, and FileContents is fetched one file at a time by its index.
            _data.SetData("FileGroupDescriptorW", descriptors);
            _data.SetData("FileContents", contents);
        }
    }

    public class GetMenuitemsEventArgs : EventArgs
    {
        public GetMenuitemsEventArgs(NSEItem[] children)
        {
            Children = children;
        }

        public NSEItem[] Children { get; }
        public ShellMenu Menu { get; } = new ShellMenu();
    }

    public class ExecuteMenuitemsEventArgs : EventArgs
    {
        public ExecuteMenuitemsEventArgs(NSEItem[] children, ShellMenuItem menuItem, IntPtr hWnd)
        {
            Children = children;
            MenuItem = menuItem;
            HWnd = hWnd;
        }

        public NSEItem[] Children { get; }
        public ShellMenuItem MenuItem { get; }
        public IntPtr HWnd { get; }
    }

    public class GetDataObjectEventArgs : EventArgs
    {
        public GetDataObjectEventArgs(NSEItem[] children)
        {
            Children = children;
        }

        public NSEItem[] Children { get; }
        public NSEDataObject DataObject { get; } = new NSEDataObject();
    }

    public class GetIconFileAndIndexEventArgs : EventArgs
    {
        public IconExtractMode IconExtractMode { get; set; }
        public string IconFile { get; set; }
        public int IconIndex { get; set; }
    }

    public class ChangeNameEventArgs : EventArgs
    {
        public ChangeNameEventArgs(string newName, IntPtr hWnd)
        {
            NewName = newName;
            HWnd = hWnd;
        }

        public string NewName { get; }
        public IntPtr HWnd { get; }
    }

    public class GetChildrenEventArgs : EventArgs
    {
        public GetChildrenEventArgs(ChildrenType childrenType, IntPtr hWnd)
        {
            ChildrenType = childrenType;
            HWnd = hWnd;
        }

        public ChildrenType ChildrenType { get; }
        public IntPtr HWnd { get; }
    }

    public class GetChildFromDisplayNameEventArgs : EventArgs
    {
        public GetChildFromDisplayNameEventArgs(string displayName, bool assumeChildExists, IntPtr hWnd)
        {
            DisplayName = displayName;
            AssumeChildExists = assumeChildExists;
            HWnd = hWnd;
        }

        public string DisplayName { get; }
        public bool AssumeChildExists { get; }
        public IntPtr HWnd { get; }
    }

    public class CommonDialogOKButtonClickedEventArgs : EventArgs
    {
        public CommonDialogOKButtonClickedEventArgs(string textBoxFileName)
        {
            TextBoxFileName = textBoxFileName;
        }

        public string TextBoxFileName { get; }
    }

    public class NSEDragEventArgs : EventArgs
    {
        public NSEDragEventArgs(NSEDataObject data, DragDropEffects effect, int keyState, IntPtr hWnd)
        {
            Data = data;
            Effect = effect;
            KeyState = keyState;
            HWnd = hWnd;
        }

        public NSEDataObject Data { get; }
        public DragDropEffects Effect { get; set; }
        public int KeyState { get; }
        public IntPtr HWnd { get; }
    }

    public class GetThumbnailEventArgs : EventArgs
    {
        public GetThumbnailEventArgs(int width, int height)
        {
            Width = width;
            Height = height;
        }

        public int Width { get; }
        public int Height { get; }
        public Bitmap Thumbnail { get; set; }
    }

    public class GetOverlayIconEventArgs : EventArgs
    {
        public OverlayIconType OverlayIconType { get; set; }
    }

    public static class Utils
    {
        private static readonly List<string> _iconExtensions = new List<string>();

        /// <summary>Words in the titles of Open dialogs, in the languages the shell knows.</summary>
        public static List<string> OpenDialogWordList { get; } = new List<string> { "open", "öffnen" };

        /// <summary>Words in the titles of Save dialogs.</summary>
        public static List<string> SaveDialogWordList { get; } = new List<string> { "save", "speichern" };

        public static void BrowseTo(string path, IntPtr hWnd, BrowseFlags flags) => NSEHost.Current?.Browse(path, hWnd, flags);

        /// <summary>An IStorage is COM; the hosts here hand file contents over as streams.</summary>
        public static Stream GetStreamFromStorage(IntPtr storage) => throw new NotSupportedException("File contents as IStorage need COM.");

        /// <summary>A global memory handle is Windows'; the hosts here hand file contents over as streams.</summary>
        public static Stream GetStreamFromHGLOBAL(HandleRef handle) => throw new NotSupportedException("File contents as HGLOBAL need Windows.");

        /// <summary>The position of the extension's icon in the shell's icon list.</summary>
        public static int GetSystemIconIndexFromExtension(string extension, GetSystemIconIndexFlags flags)
        {
            // This stub numbers extensions from 0 in the order they are first asked for, so .txt
            // and then .pdf give 0 and 1. Case is ignored, null counts as empty, and the flags
            // argument is ignored. The Windows system image list instead returns the index of the
            // icon it holds for that file type.
            extension = (extension ?? string.Empty).ToLowerInvariant();
            lock (_iconExtensions)
            {
                if (!_iconExtensions.Contains(extension))
                    _iconExtensions.Add(extension);
                return _iconExtensions.IndexOf(extension);
            }
        }

        /// <summary>The file type the registry gives the extension, else "EXT file".</summary>
        public static string GetFileTypeFromExtension(string extension)
        {
            extension = "." + (extension ?? string.Empty).TrimStart('.');
            using (var ext = Registry.ClassesRoot.OpenSubKey(extension))
            {
                string progId = ext?.GetValue(string.Empty) as string;
                using (var type = string.IsNullOrEmpty(progId) ? null : Registry.ClassesRoot.OpenSubKey(progId))
                    if (type?.GetValue(string.Empty) is string description && description != "")
                        return description;
            }
            return extension.TrimStart('.').ToUpperInvariant() + " file";
        }
    }
}
