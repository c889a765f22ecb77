// Stand-in for Windows Explorer, the host of the namespace extension: it finds the extension
// registered below My Computer, creates its root folder as Explorer does, and browses it, in a
// window or from the command line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LogicNP.EZNamespaceExtensions;
using Microsoft.Win32;

namespace Explorer
{
    /// <summary>The registered extension, its folders and what the shell does for them.</summary>
    public class Shell : INSEHost
    {
        public const string MyComputer = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}";

        public Shell()
        {
            using (var ns = Registry.LocalMachine.OpenSubKey(Registration.NameSpace.TrimEnd('\\')))
            {
                string clsid = ns?.GetSubKeyNames().FirstOrDefault() ?? throw new InvalidOperationException("No namespace extension is registered.");
                ClassId = clsid.ToUpperInvariant();
                Root = (NSEFolder)CreateRegistered(ClassId);
                RootName = Root.GetNSETargetInfo()?.Name ?? (string)ns.OpenSubKey(clsid).GetValue(string.Empty);
            }
            _places[Root] = RootName;
            NSEHost.Current = this;
        }

        public string ClassId { get; }
        public NSEFolder Root { get; }
        public string RootName { get; }
        public IntPtr Window { get; set; }
        public CommonDialogType HostType { get; set; } = CommonDialogType.NSE_COMMONDIALOGTYPE_OTHER;
        public NSEDataObject Clipboard { get; set; }
        public event Action<string, BrowseFlags> Browsing;
        public event Action<NSEFolder> Refreshing;
        public Func<NSEFolder, NSEItem[]> Selection { get; set; } = folder => new NSEItem[0];
        public Func<NSEItem, string> AskNewName { get; set; } = item => null;

        /// <summary>Where each folder the shell has listed lies: its parent's place and its name, as the shell keeps a folder's parent chain.</summary>
        private readonly Dictionary<NSEFolder, string> _places = new Dictionary<NSEFolder, string>();

        /// <summary>An instance of a registered class, loaded from the assembly its registration names.</summary>
        public static object CreateRegistered(string clsid)
        {
            using (var server = Registry.ClassesRoot.OpenSubKey(@"CLSID\" + clsid + @"\InprocServer32"))
            {
                if (server == null)
                    throw new InvalidOperationException($"The class {clsid} is not registered.");
                var assembly = Assembly.LoadFrom(new Uri((string)server.GetValue("CodeBase")).LocalPath);
                return Activator.CreateInstance(assembly.GetType((string)server.GetValue("Class"), true));
            }
        }

        /// <summary>The handlers registered for the root's class under shellex.</summary>
        public IEnumerable<object> Handlers(string kind)
        {
            using (var key = Registry.ClassesRoot.OpenSubKey(@"CLSID\" + ClassId + @"\shellex\" + kind))
                return (key?.GetSubKeyNames() ?? new string[0]).Select(CreateRegistered).ToList();
        }

        public List<NSEItem> Children(NSEFolder folder)
        {
            var children = folder.GetChildren(new GetChildrenEventArgs(ChildrenType.NSE_CHILDRENTYPE_FOLDERS | ChildrenType.NSE_CHILDRENTYPE_NONFOLDERS, Window))?.Cast<NSEItem>().ToList() ?? new List<NSEItem>();
            foreach (var child in children.OfType<NSEFolder>())
                Place(folder, child);
            return children;
        }

        /// <summary>The folder's columns, numbered as the shell numbers them.</summary>
        public ShellColumn[] Columns(NSEFolder folder)
        {
            var columns = folder.GetColumns() ?? new ShellColumn[0];
            for (int i = 0; i < columns.Length; i++)
                columns[i].Index = i;
            return columns;
        }

        public string ColumnValue(NSEItem item, ShellColumn column)
        {
            var value = new VARIANT();
            return item.GetColumnValueEx(ref value, column) ? value.ToString() : string.Empty;
        }

        /// <summary>
        /// The folder or item at the path: "DocuWare\Cabinet\Folder", Explorer's
        /// "::{My Computer}\::{root}\..." or a path below the root.
        /// </summary>
        public NSEItem Resolve(string path)
        {
            var segments = path.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            segments.RemoveAll(s => s.StartsWith("::"));
            if (segments.Count > 0 && segments[0].Equals(RootName, StringComparison.OrdinalIgnoreCase))
                segments.RemoveAt(0);
            NSEItem current = Root;
            for (int i = 0; i < segments.Count; i++)
            {
                var folder = current as NSEFolder ?? throw new DirectoryNotFoundException(path);
                // Folders on the way are found among the subfolders; only the last name may be an item.
                Func<ChildrenType, NSEItem> find = type => (folder.GetChildren(new GetChildrenEventArgs(type, Window))?.Cast<NSEItem>() ?? new NSEItem[0])
                    .FirstOrDefault(c => c.GetDisplayName().Equals(segments[i], StringComparison.OrdinalIgnoreCase));
                current = find(ChildrenType.NSE_CHILDRENTYPE_FOLDERS) ?? (i == segments.Count - 1 ? find(ChildrenType.NSE_CHILDRENTYPE_NONFOLDERS) : null)
                    ?? throw new DirectoryNotFoundException($"{segments[i]} is not in {folder.GetDisplayName()}");
                if (current is NSEFolder found)
                    Place(folder, found);
            }
            return current;
        }

        /// <summary>Keeps where a folder listed in its parent lies.</summary>
        private void Place(NSEFolder parent, NSEFolder child) => _places[child] = _places[parent] + "\\" + child.GetDisplayName();

        public ShellMenu Menu(NSEFolder folder, NSEItem[] children)
        {
            var e = new GetMenuitemsEventArgs(children);
            folder.GetMenuItems(e);
            return e.Menu;
        }

        public static ShellMenuItem Find(ShellMenu menu, string verb)
        {
            foreach (var item in menu.Items)
            {
                if (item.Verb == verb)
                    return item;
                var sub = item.HasSubMenu ? Find(item.SubMenu, verb) : null;
                if (sub != null)
                    return sub;
            }
            return null;
        }

        /// <summary>Runs the verb as the menu item offers it (or as the shell's own verb).</summary>
        public void Execute(NSEFolder folder, NSEItem[] children, string verb)
        {
            var item = Find(Menu(folder, children), verb) ?? new ShellMenuItem { Verb = verb };
            if (!item.Enabled)
                throw new InvalidOperationException($"{verb} is not enabled here.");
            folder.OnExecuteMenuItem(new ExecuteMenuitemsEventArgs(children, item, Window));
        }

        /// <summary>A double-click: a folder is browsed, anything else goes to the folder's open handler.</summary>
        public void Open(NSEFolder folder, NSEItem[] children)
        {
            if (children.Length == 1 && children[0] is NSEFolder target)
                Explore(target, Window);
            else
                folder.OnOpen(new ExecuteMenuitemsEventArgs(children, new ShellMenuItem { Verb = "open" }, Window));
        }

        /// <summary>Copies the items and pastes them into a folder on disk, as the shell does with a copy.</summary>
        public List<string> CopyOut(NSEFolder folder, NSEItem[] children, string target)
        {
            Execute(folder, children, "copy");
            var written = new List<string>();
            foreach (var child in Clipboard?.Children ?? new NSEItem[0])
                Write(child, target, written);
            return written;
        }

        /// <summary>Writes an item's file, or a folder with its documents and subfolders, which the shell browses for them.</summary>
        private void Write(NSEItem item, string target, List<string> written)
        {
            var descriptor = item.GetFileDescriptor();
            string path = Path.Combine(target, descriptor.FileName);
            if (descriptor.Attributes.HasFlag(FileAttributes.Directory))
            {
                Directory.CreateDirectory(path);
                foreach (var child in item is NSEFolder folder ? Children(folder) : new List<NSEItem>())
                    Write(child, path, written);
            }
            else
                using (var source = item.GetStream())
                using (var file = File.Create(path))
                    source?.CopyTo(file);
            written.Add(path);
        }

        /// <summary>Files on disk as the shell hands them to a drop or a paste.</summary>
        public static NSEDataObject FileData(IEnumerable<string> paths)
        {
            var data = new NSEDataObject();
            data.SetData(DataFormats.FileDrop, paths.Select(Path.GetFullPath).ToArray());
            return data;
        }

        /// <summary>Files that exist only as data, as a mail program drags its attachments.</summary>
        public static NSEDataObject ContentData(IEnumerable<string> paths)
        {
            var data = new NSEDataObject();
            var files = paths.ToArray();
            data.SetFileContents(files.Select(f => new FileDescriptor { FileName = Path.GetFileName(f), FileSize = new FileInfo(f).Length }).ToArray(),
                files.Select(f => (Stream)new MemoryStream(File.ReadAllBytes(f))).ToArray());
            return data;
        }

        /// <summary>Drags the data over a folder or an item and drops it there (key state 4 = Shift, 8 = Ctrl).</summary>
        public void Drop(NSEItem target, NSEDataObject data, int keyState = 0)
        {
            var e = new NSEDragEventArgs(data, DragDropEffects.None, keyState, Window);
            target.DragEnter(e);
            target.DragOver(e);
            if (e.Effect != DragDropEffects.None)
                target.DragDrop(e);
        }

        /// <summary>
        /// Another program's Save dialog on the folder: the dialog asks the folder where files go,
        /// reports OK with the typed name, and the program writes its file there.
        /// </summary>
        public void SaveDialog(NSEFolder folder, string source, string typed = null)
        {
            HostType = CommonDialogType.NSE_COMMONDIALOGTYPE_SAVE;
            string name = Path.GetFileName(source);
            string directory = folder.GetDisplayNameEx(DisplayNameFlags.NSE_DISPLAYNAME_FILESYSPATH);
            // The name may be typed without the extension that the program then adds.
            folder.OnCommonDialogOKButtonClicked(new CommonDialogOKButtonClickedEventArgs(typed ?? name));
            // The program writes its file once the dialog has closed.
            System.Threading.Thread.Sleep(500);
            File.Copy(source, Path.Combine(directory, name), true);
        }

        /// <summary>Another program's Open dialog: the chosen items are selected, OK is reported, and the paths the program opens are returned.</summary>
        public List<string> OpenDialog(NSEFolder folder, NSEItem[] items)
        {
            HostType = CommonDialogType.NSE_COMMONDIALOGTYPE_OPEN;
            Selection = f => items;
            folder.OnSelectionChanged();
            folder.OnCommonDialogOKButtonClicked(new CommonDialogOKButtonClickedEventArgs(string.Join(" ", items.Select(i => "\"" + i.GetDisplayName() + "\""))));
            return items.Select(i => i.GetDisplayNameEx(DisplayNameFlags.ForParsing)).ToList();
        }

        public void Browse(string path, IntPtr hWnd, BrowseFlags flags) => Browsing?.Invoke(path, flags);
        public void Explore(NSEFolder folder, IntPtr hWnd) => Browse(_places[folder], hWnd, BrowseFlags.NSE_BROWSE_FLAG_DEFAULT);
        public void AddChild(NSEFolder folder, NSEItem item) => Refreshing?.Invoke(folder);
        public void Refresh(NSEFolder folder) => Refreshing?.Invoke(folder);
        public void Select(NSEItem item, ItemSelectionCommand command)
        {
            if (command == ItemSelectionCommand.NSE_SELECTIONCOMMAND_ENTER_RENAME)
                BeginRename(item, Window);
        }
        public void Removed(NSEItem item) => Refreshing?.Invoke(null);
        public NSEItem[] GetSelectedItems(NSEFolder folder) => Selection(folder);

        /// <summary>The shell asks for the new name; the item takes it or refuses.</summary>
        public void BeginRename(NSEItem item, IntPtr hWnd)
        {
            string name = AskNewName(item);
            if (!string.IsNullOrEmpty(name))
                item.OnChangeName(new ChangeNameEventArgs(name, hWnd));
        }
    }
}
