/*
 * Adds a separator and two commands, refresh settings and disconnect, to the shell context menu of
 * the registered folder class, and runs the matching action when one is chosen. Items are matched
 * back to actions by their verb strings, so a verb added in OnGetMenuItems must equal the one
 * compared in OnExecuteMenuItem. Both actions log exceptions through ArchiveXplorerFolder.Log so
 * that they do not reach the shell, and disconnect acts on the shared ArchiveXplorerFolder.Dms
 * session.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using LogicNP.EZShellExtensions;
using Telmevio.Common;
using Telmevio.Docuware;
using Microsoft.Win32;
using Telmevio.ArchiveXplorer.Properties;
using Telmevio.Licensing;

namespace Telmevio.ArchiveXplorer
{
    /// <summary>
    /// The target key is the CLSID key of a shell folder class, so Register attaches the menu to
    /// that folder.
    /// </summary>
    [Guid("BE21EE4D-638E-4AB0-B057-294296D042D8")]
    [TargetExtension(RegistryHive.ClassesRoot, @"CLSID\{0C83238F-AE09-4467-89C1-5280BDD0A319}")]
    [ComVisible(true)]
    public class RootContextMenuExtension : LogicNP.EZShellExtensions.ContextMenuExtension
    {
        protected override bool OnInitialize()
        {
            return base.OnInitialize();
        }

        protected override void OnGetMenuItems(GetMenuitemsEventArgs e)
        {
            // An item with empty text marked as a separator divides these commands from the
            // preceding menu items.
            var emptyLine = e.Menu.AddItem("");
            emptyLine.Separator = true;
            string appName = "ArchiveXplorer";
            // The resource string is a format string whose placeholder receives the application
            // name.
            e.Menu.AddItem(string.Format(Resources.AXP_RootContextMenu_RefreshSettings, appName), "refreshsettings", string.Empty);

            e.Menu.AddItem(Resources.AXP_RootContextMenu_Disconnect, "disconnect", string.Empty);
        }

        protected override bool OnExecuteMenuItem(ExecuteItemEventArgs e)
        {
            if (e.MenuItem.Verb == "refreshsettings")
                OnRefreshSettings();

            if (e.MenuItem.Verb == "manageconnections")
                OnManageConnections();

            if (e.MenuItem.Verb == "disconnect")
                OnDisconnect();                
 
            // Returns true for every verb, including ones not matched above.
            return true;
        }

        private void OnRefreshSettings()
        {
            try
            {
                // Settings are reloaded before the window refresh so the redrawn view reflects
                // them.
                LegacySettingsProvider.Configs.Initialize(true, false);
                Win32.RefreshWindow();
            }
            catch (Exception ex)
            {
                ArchiveXplorerFolder.Log.Error("OnRefreshSettings()", ex);
            }
        }

        private void OnManageConnections()
        {
        }

        private void OnDisconnect()
        {
            try
            {
                // When there is no session, Dms is null and the call is skipped.
                ArchiveXplorerFolder.Dms?.Logout();
            }
            catch (Exception ex)
            {
                ArchiveXplorerFolder.Log.Error("OnDisconnect()", ex);
            }
        }

        #region Register

        // Called when the extension is being registered
        [ComRegisterFunction]
        public static void Register(System.Type t)
        {
            LogicNP.EZShellExtensions.ContextMenuExtension.RegisterExtension(typeof(RootContextMenuExtension));
        }

        // Called when the extension is being unregistered
        [ComUnregisterFunction]
        public static void UnRegister(System.Type t)
        {
            LogicNP.EZShellExtensions.ContextMenuExtension.UnRegisterExtension(typeof(RootContextMenuExtension));
        }

        #endregion
    }
}
