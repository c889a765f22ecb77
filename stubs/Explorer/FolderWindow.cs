// Stand-in for an Explorer window, part of the Explorer stand-in: one folder of the namespace
// extension with its items, columns and menus, open, drop and refresh (F5).
using System;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using LogicNP.EZNamespaceExtensions;

namespace Explorer
{
    /// <summary>A window on one folder: its items with their columns, their menus, open, drop and refresh.</summary>
    public class FolderWindow : Form
    {
        private readonly Shell _shell;
        private readonly ListView _list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, AllowDrop = true };
        private readonly TextBox _address = new TextBox { Dock = DockStyle.Top };
        private NSEFolder _folder;

        public FolderWindow(Shell shell, string path, string select)
        {
            _shell = shell;
            ClientSize = new Size(900, 500);
            Controls.Add(_list);
            Controls.Add(_address);
            KeyPreview = true;
            shell.Window = Handle;
            shell.Browsing += (target, flags) => BeginInvoke(new Action(() => Show(target, null)));
            shell.Refreshing += folder => BeginInvoke(new Action(() => Show(_address.Text, null)));
            shell.Selection = folder => Selected();
            // Renaming asks for the new name in a separate dialog, and only when exactly one row
            // is selected; otherwise it gives null. Explorer instead edits the name in place in
            // the list.
            shell.AskNewName = item => _list.SelectedItems.Count == 1 ? AskName(item.GetDisplayName()) : null;
            _list.DoubleClick += (sender, e) => _shell.Open(_folder, Selected());
            _list.MouseUp += (sender, e) => { if (e.Button == MouseButtons.Right) ShowMenu(e.Location); };
            _list.SelectedIndexChanged += (sender, e) => _folder?.OnSelectionChanged();
            // Any file drop is offered as a copy, whatever keys are held. Explorer instead chooses
            // between copy and move by drive and by Ctrl or Shift. The key state still reaches the
            // shell in the drop handler below.
            _list.DragEnter += (sender, e) => e.Effect = e.Data.GetDataPresent(DataFormats.FileDrop) ? DragDropEffects.Copy : DragDropEffects.None;
            _list.DragDrop += (sender, e) =>
            {
                var row = _list.GetItemAt(_list.PointToClient(new Point(e.X, e.Y)).X, _list.PointToClient(new Point(e.X, e.Y)).Y);
                _shell.Drop((NSEItem)row?.Tag ?? _folder, Shell.FileData((string[])e.Data.GetData(DataFormats.FileDrop)), e.KeyState);
            };
            _address.KeyDown += (sender, e) => { if (e.KeyCode == Keys.Enter) Show(_address.Text, null); };
            KeyDown += (sender, e) => { if (e.KeyCode == Keys.F5) Show(_address.Text, null); };
            Load += (sender, e) => Show(path, select);
            // Mono raises no Activated without a window manager: the window becomes active when shown and when clicked.
            Shown += (sender, e) => NameActive(Handle);
            _list.MouseDown += (sender, e) => NameActive(Handle);
        }

        [DllImport("libX11.so.6")]
        private static extern IntPtr XOpenDisplay(IntPtr name);
        [DllImport("libX11.so.6")]
        private static extern IntPtr XDefaultRootWindow(IntPtr display);
        [DllImport("libX11.so.6")]
        private static extern IntPtr XInternAtom(IntPtr display, string name, bool onlyIfExists);
        [DllImport("libX11.so.6")]
        private static extern int XChangeProperty(IntPtr display, IntPtr window, IntPtr property, IntPtr type, int format, int mode, ref IntPtr data, int count);
        [DllImport("libX11.so.6")]
        private static extern int XFlush(IntPtr display);
        private static IntPtr _display;

        /// <summary>
        /// Names the window active on the root (_NET_ACTIVE_WINDOW, 32-bit window type, replaced), as a
        /// window manager does; without one the extension's GetForegroundWindow finds it there.
        /// </summary>
        private static void NameActive(IntPtr window)
        {
            if (_display == IntPtr.Zero && (_display = XOpenDisplay(IntPtr.Zero)) == IntPtr.Zero)
                return;
            XChangeProperty(_display, XDefaultRootWindow(_display), XInternAtom(_display, "_NET_ACTIVE_WINDOW", false), (IntPtr)33, 32, 0, ref window, 1);
            XFlush(_display);
        }

        private NSEItem[] Selected() => _list.SelectedItems.Cast<ListViewItem>().Select(i => (NSEItem)i.Tag).ToArray();

        private void Show(string path, string select)
        {
            try
            {
                _folder = (NSEFolder)_shell.Resolve(path);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Text);
                return;
            }
            _address.Text = path.Contains(":") ? path.Substring(path.LastIndexOf("::") + 40).TrimStart('\\') : path;
            Text = _folder == _shell.Root ? _shell.RootName : _folder.GetDisplayName();
            var children = _shell.Children(_folder);
            var columns = _shell.Columns(_folder);
            _list.BeginUpdate();
            _list.Clear();
            foreach (var column in columns)
                _list.Columns.Add(column.Name, 120);
            if (columns.Length == 0)
                _list.Columns.Add("Name", 300);
            foreach (var child in children)
            {
                var row = new ListViewItem(columns.Length == 0 ? new[] { child.GetDisplayName() } : columns.Select(c => _shell.ColumnValue(child, c)).ToArray()) { Tag = child };
                row.Selected = select != null && child.GetDisplayName().Equals(select, StringComparison.OrdinalIgnoreCase);
                _list.Items.Add(row);
            }
            _list.EndUpdate();
        }

        private void ShowMenu(Point location)
        {
            var children = _list.GetItemAt(location.X, location.Y) == null ? new NSEItem[0] : Selected();
            var strip = new ContextMenuStrip();
            Add(strip.Items, _shell.Menu(_folder, children), children);
            strip.Show(_list, location);
        }

        private void Add(ToolStripItemCollection target, ShellMenu menu, NSEItem[] children)
        {
            foreach (var item in menu.Items)
            {
                if (item.Separator)
                {
                    target.Add(new ToolStripSeparator());
                    continue;
                }
                var entry = new ToolStripMenuItem(item.Text) { Enabled = item.Enabled, Checked = item.Checked, ToolTipText = item.HelpText };
                if (item.DefaultItem)
                    entry.Font = new Font(entry.Font, FontStyle.Bold);
                if (item.HasSubMenu)
                    Add(entry.DropDownItems, item.SubMenu, children);
                else
                    entry.Click += (sender, e) => _folder.OnExecuteMenuItem(new ExecuteMenuitemsEventArgs(children, item, Handle));
                target.Add(entry);
            }
        }

        private string AskName(string current)
        {
            using (var form = new Form { Text = "Rename", ClientSize = new Size(300, 60), FormBorderStyle = FormBorderStyle.FixedDialog })
            {
                var box = new TextBox { Text = current, Dock = DockStyle.Top };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                form.Controls.AddRange(new Control[] { box, ok });
                form.AcceptButton = ok;
                return form.ShowDialog(this) == DialogResult.OK ? box.Text : null;
            }
        }
    }
}
