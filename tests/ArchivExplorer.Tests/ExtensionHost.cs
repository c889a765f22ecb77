using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Explorer;
using LogicNP.EZNamespaceExtensions;
using Microsoft.Win32;
using Telmevio.ArchiveXplorer;
using Telmevio.Docuware;
using Telmevio.Docuware.PlatformServices;
using Telmevio.Configuration.Legacy;

namespace ArchivExplorer.Tests
{
    /// <summary>
    /// The Explorer extension as the shell runs it: registered, loaded from the registry by the
    /// Explorer stand-in, browsed against a copy of the demo server. The licence check refuses;
    /// listing the root connects, and everything after starts behind the check's message.
    /// </summary>
    public abstract class ExtensionHost : TestServer
    {
        protected readonly Shell _shell;
        protected readonly List<string> _messages = new List<string>();
        protected readonly List<string> _browsed = new List<string>();
        protected const string Cabinet = @"DocuWare\Rechnungen\Eingang";

        protected ExtensionHost()
        {
            var settings = WriteAdminConfiguration();
            settings.SaveSetting("MAXRESULTS", "2", "Config1");
            settings.SaveSetting("TREE", "COMPANY,DOCTYPE,RATE", "Config1");
            settings.SaveSetting("SHOWEMPTYFOLDERS", "True", "Config1");
            Configure(settings);
            LegacySettingsProvider.Configs.Initialize(true, false);
            ArchiveXplorerFolder.LastMaxCount = 0;
            // Local copies and recent locations of earlier tests are gone.
            foreach (var folder in new[] { Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolder.ApplicationData })
                foreach (var entry in new[] { "ArchiveXplorer", "UserConfig.config" }.Select(e => Path.Combine(Environment.GetFolderPath(folder), e)))
                    if (Directory.Exists(entry)) DeleteTree(entry); else File.Delete(entry);
            NSEFolder.RegisterExtension(typeof(ArchiveXplorerFolder));
            RootContextMenuExtension.Register(typeof(RootContextMenuExtension));
            RootProperties.Register(typeof(RootProperties));
            _shell = new Shell();
            _shell.Browsing += (path, flags) => _browsed.Add(path);
            Host(() => _shell.Children(_shell.Root));
        }

        /// <summary>Settings a test class changes before the extension reads them.</summary>
        protected virtual void Configure(Settings settings)
        {
        }

        private static void DeleteTree(string folder)
        {
            foreach (var file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(folder, true);
        }

        public override void Dispose()
        {
            ArchiveXplorerFolder.Dms.Logout();
            NSEFolder.UnregisterExtension(typeof(ArchiveXplorerFolder));
            base.Dispose();
        }

        /// <summary>Runs a host call, answering (and keeping) the messages it shows.</summary>
        protected T Host<T>(Func<T> call, Action<Form> onForm = null, params DialogResult[] answers)
        {
            T result = default(T);
            _messages.AddRange(UiDriver.Drive(() => result = call(), onForm, answers));
            return result;
        }

        protected List<string> Names(string path) => Host(() => _shell.Children((NSEFolder)_shell.Resolve(path))).Select(c => c.GetDisplayName()).ToList();

        protected NSEItem[] Items(string folder, params string[] names) => names.Select(n => Host(() => _shell.Resolve(folder + "\\" + n))).ToArray();
    }
}
