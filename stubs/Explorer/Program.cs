// Stand-in for Windows Explorer (see Shell.cs). Without arguments it runs as the shell with a window
// on the extension's root (one shell at a time; out/shell/explorer.exe starts it under an explore… name); with Explorer's arguments (/e,/select,<target> or /n,/e,<folder>) it opens
// a window on that folder. Commands work the extension from the command line:
//   list <folder> | menu <folder> [items] | verb <verb> <folder> [items] | open <folder> <item>
//   copy <folder> <item>... --to <dir> | rootmenu [verb] | properties
//   drop|paste <folder> [--on <item>] [--contents] <file>... | rename <folder> <item> <name>
//   newfolder <folder> <name> | save <folder> <file> (a Save dialog) | opendialog <folder> <item>...
// Message boxes the extension shows are printed; those with a choice are answered (--answers yes,no,...), the rest with OK.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LogicNP.EZNamespaceExtensions;
using ContextMenuExtension = LogicNP.EZShellExtensions.ContextMenuExtension;

namespace Explorer
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            var options = args.ToList();
            var answers = new Queue<DialogResult>();
            int answerAt = options.IndexOf("--answers");
            if (answerAt >= 0)
            {
                foreach (var a in options[answerAt + 1].Split(','))
                    answers.Enqueue((DialogResult)Enum.Parse(typeof(DialogResult), a, true));
                options.RemoveRange(answerAt, 2);
            }
            // Started without arguments it is the shell, of which one runs; it stays even with no extension.
            if (options.Count == 0 && ShellRunning())
                return 0;
            Shell shell;
            try
            {
                shell = new Shell();
            }
            catch (InvalidOperationException ex)
            {
                Console.Error.WriteLine(ex.Message);
                if (options.Count == 0)
                    Application.Run(new Form { Text = "Explorer" });
                return 1;
            }
            string joined = string.Join(" ", options);
            if (options.Count == 0 || joined.StartsWith("/"))
                return Window(shell, joined);
            var owner = new Form { Text = shell.RootName };
            shell.Window = owner.Handle;
            shell.Browsing += (path, flags) => Console.WriteLine($"browse {path}");
            using (AnswerMessageBoxes(answers))
                try
                {
                    return Command(shell, options);
                }
                catch (Exception ex) when (ex is DirectoryNotFoundException || ex is InvalidOperationException)
                {
                    Console.Error.WriteLine(ex.Message);
                    return 1;
                }
        }

        private static int Command(Shell shell, List<string> args)
        {
            string command = args[0];
            var folder = args.Count > 1 && command != "rootmenu" && command != "properties" && command != "verb" ? (NSEFolder)shell.Resolve(args[1]) : shell.Root;
            Func<int, NSEItem[]> items = from => args.Skip(from).TakeWhile(a => a != "--to").Select(a => shell.Resolve(FolderPath(args, command) + "\\" + a)).ToArray();
            switch (command)
            {
                case "list":
                    var children = shell.Children(folder);
                    var columns = shell.Columns(folder);
                    Console.WriteLine(string.Join("\t", columns.Select(c => c.Name)));
                    foreach (var child in children)
                        Console.WriteLine(string.Join("\t", columns.Select(c => shell.ColumnValue(child, c))) + (child is NSEFolder ? "\t<folder>" : string.Empty));
                    return 0;
                case "menu":
                    Print(shell.Menu(folder, items(2)), "");
                    return 0;
                case "verb":
                    folder = (NSEFolder)shell.Resolve(args[2]);
                    shell.Execute(folder, items(3), args[1]);
                    return 0;
                case "open":
                    shell.Open(folder, items(2));
                    return 0;
                case "copy":
                    foreach (var written in shell.CopyOut(folder, items(2), args[args.IndexOf("--to") + 1]))
                        Console.WriteLine(written);
                    return 0;
                case "drop":
                case "paste":
                    bool contents = args.Remove("--contents");
                    int on = args.IndexOf("--on");
                    NSEItem target = on > 0 ? shell.Resolve(args[1] + "\\" + args[on + 1]) : folder;
                    if (on > 0)
                        args.RemoveRange(on, 2);
                    var data = contents ? Shell.ContentData(args.Skip(2)) : Shell.FileData(args.Skip(2));
                    if (command == "drop")
                        shell.Drop(target, data);
                    else
                    {
                        shell.Clipboard = data;
                        shell.Execute(folder, new NSEItem[0], "paste");
                    }
                    return 0;
                case "rename":
                case "newfolder":
                    string newName = args.Last();
                    shell.AskNewName = item => newName;
                    shell.Execute(folder, command == "rename" ? new[] { shell.Resolve(args[1] + "\\" + args[2]) } : new NSEItem[0], command == "rename" ? "rename" : "actionNewFolder");
                    return 0;
                case "save":
                    int shown = _messages;
                    shell.SaveDialog(folder, args[2]);
                    for (var until = DateTime.Now.AddSeconds(60); _messages == shown && DateTime.Now < until; System.Threading.Thread.Sleep(50))
                        Application.DoEvents();
                    return 0;
                case "opendialog":
                    foreach (var path in shell.OpenDialog(folder, items(2)))
                        Console.WriteLine(path);
                    return 0;
                case "rootmenu":
                    foreach (ContextMenuExtension handler in shell.Handlers("ContextMenuHandlers"))
                    {
                        if (args.Count > 1)
                            return handler.Invoke(args[1]) ? 0 : 1;
                        foreach (var item in handler.QueryMenu().Items)
                            Console.WriteLine(item.Separator ? "----" : $"{item.Text}\t[{item.Verb}]");
                    }
                    return 0;
                case "properties":
                    foreach (Control page in shell.Handlers("PropertySheetHandlers"))
                        using (var form = new Form { Text = shell.RootName + " Properties", ClientSize = new Size(360, 200) })
                        {
                            page.Dock = DockStyle.Fill;
                            form.Controls.Add(page);
                            form.Show();
                            Application.DoEvents();
                            foreach (var list in page.Controls.OfType<ListView>())
                                foreach (ListViewItem row in list.Items)
                                    Console.WriteLine(string.Join("\t", row.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text)));
                        }
                    return 0;
            }
            Console.Error.WriteLine("unknown command " + command);
            return 2;
        }

        private static int _messages;

        private static FileStream _shellLock;

        /// <summary>
        /// Whether another process runs the stand-in as the shell (this program with no arguments): the
        /// shell holds a lock in the temp folder while it runs, so of two started at once one stays.
        /// </summary>
        private static bool ShellRunning()
        {
            try
            {
                _shellLock = new FileStream(Path.Combine(Path.GetTempPath(), "explorer-shell.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                _shellLock.Lock(0, 1);
                return false;
            }
            catch (IOException)
            {
                return true;
            }
        }

        private static string FolderPath(List<string> args, string command) => command == "verb" ? args[2] : args[1];

        private static void Print(LogicNP.EZNamespaceExtensions.ShellMenu menu, string indent)
        {
            foreach (var item in menu.Items)
            {
                Console.WriteLine(item.Separator ? indent + "----" : $"{indent}{item.Text}\t[{item.Verb}]{(item.DefaultItem ? " default" : "")}{(item.Checked ? " checked" : "")}{(item.Enabled ? "" : " disabled")}");
                if (item.HasSubMenu)
                    Print(item.SubMenu, indent + "  ");
            }
        }

        /// <summary>Prints each message box shown while the command runs and answers it (a box with only OK takes no answer).</summary>
        private static IDisposable AnswerMessageBoxes(Queue<DialogResult> answers)
        {
            var timer = new Timer { Interval = 100 };
            var seen = new HashSet<Form>();
            timer.Tick += (sender, e) =>
            {
                foreach (var form in Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.GetType().Name == "MessageBoxForm" && seen.Add(f)).ToList())
                {
                    _messages++;
                    Console.WriteLine("message: " + form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(form));
                    bool choice = (MessageBoxButtons)form.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form) != MessageBoxButtons.OK;
                    form.DialogResult = choice && answers.Count > 0 ? answers.Dequeue() : DialogResult.OK;
                }
            };
            timer.Start();
            return timer;
        }

        /// <summary>Explorer's window on a folder ("/n,/e,<folder>", "/e,/select,<item>"), or on the root as the shell.</summary>
        private static int Window(Shell shell, string arguments)
        {
            var parts = arguments.Split(new[] { ',' }, 4).Select(p => p.Trim()).ToList();
            bool select = parts.Contains("/select");
            string target = parts.LastOrDefault(p => !p.StartsWith("/"))?.Trim('"') ?? string.Empty;
            string folder = target, item = null;
            if (select && target.Contains("\\") && !target.TrimEnd('\\').EndsWith(shell.ClassId, StringComparison.OrdinalIgnoreCase))
            {
                folder = target.Substring(0, target.LastIndexOf('\\'));
                item = target.Substring(target.LastIndexOf('\\') + 1);
            }
            Application.Run(new FolderWindow(shell, folder, item));
            return 0;
        }
    }
}
