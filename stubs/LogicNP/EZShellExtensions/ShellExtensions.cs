// Stand-in for LogicNP's EZShellExtensions framework: context-menu and property-sheet extensions
// registered for a target (here the namespace extension's class). The host asks them for their
// menu and runs a verb through the public entry points, as Explorer does through COM.
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Registration = LogicNP.EZNamespaceExtensions.Registration;

namespace LogicNP.EZShellExtensions
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public class TargetExtensionAttribute : Attribute
    {
        public TargetExtensionAttribute(RegistryHive hive, string keyPath)
        {
            Hive = hive;
            KeyPath = keyPath;
        }

        public RegistryHive Hive { get; }
        public string KeyPath { get; }
    }

    public class ShellMenu
    {
        public System.Collections.Generic.List<ShellMenuItem> Items { get; } = new System.Collections.Generic.List<ShellMenuItem>();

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
        public string Text { get; set; }
        public string Verb { get; set; }
        public string HelpText { get; set; }
        public bool Separator { get; set; }
    }

    public class GetMenuitemsEventArgs : EventArgs
    {
        public ShellMenu Menu { get; } = new ShellMenu();
    }

    public class ExecuteItemEventArgs : EventArgs
    {
        public ExecuteItemEventArgs(ShellMenuItem menuItem)
        {
            MenuItem = menuItem;
        }

        public ShellMenuItem MenuItem { get; }
    }

    internal static class Targets
    {
        /// <summary>Registers the handler class under each target's shellex key.</summary>
        public static void Register(Type type, string handlers)
        {
            Registration.WriteClass(type, type.Name);
            foreach (TargetExtensionAttribute target in type.GetCustomAttributes(typeof(TargetExtensionAttribute), false))
                using (var key = RegistryKey.OpenBaseKey(target.Hive, RegistryView.Default).CreateSubKey(target.KeyPath + @"\shellex\" + handlers + @"\" + type.GUID.ToString("B").ToUpperInvariant()))
                    key.SetValue(string.Empty, type.Name);
        }

        public static void Unregister(Type type, string handlers)
        {
            foreach (TargetExtensionAttribute target in type.GetCustomAttributes(typeof(TargetExtensionAttribute), false))
                RegistryKey.OpenBaseKey(target.Hive, RegistryView.Default).DeleteSubKeyTree(target.KeyPath + @"\shellex\" + handlers + @"\" + type.GUID.ToString("B").ToUpperInvariant(), false);
            Registration.DeleteClass(type);
        }
    }

    public class ContextMenuExtension
    {
        protected virtual bool OnInitialize() => true;
        protected virtual void OnGetMenuItems(GetMenuitemsEventArgs e) { }
        protected virtual bool OnExecuteMenuItem(ExecuteItemEventArgs e) => false;

        /// <summary>The menu the extension adds, as the shell asks for it; empty when it declines.</summary>
        public ShellMenu QueryMenu()
        {
            var e = new GetMenuitemsEventArgs();
            if (OnInitialize())
                OnGetMenuItems(e);
            return e.Menu;
        }

        /// <summary>Runs the menu item with the verb, as the shell does when it is chosen.</summary>
        public bool Invoke(string verb)
        {
            var item = QueryMenu().Items.FirstOrDefault(i => i.Verb == verb);
            return item != null && OnExecuteMenuItem(new ExecuteItemEventArgs(item));
        }

        public static void RegisterExtension(Type type) => Targets.Register(type, "ContextMenuHandlers");
        public static void UnRegisterExtension(Type type) => Targets.Unregister(type, "ContextMenuHandlers");
    }

    /// <summary>A page of the target's property sheet.</summary>
    public class PropertySheetExtension : UserControl
    {
        public static void RegisterExtension(Type type) => Targets.Register(type, "PropertySheetHandlers");
        public static void UnRegisterExtension(Type type) => Targets.Unregister(type, "PropertySheetHandlers");
    }
}
