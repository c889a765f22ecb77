/*
 * Gives each test its own copy of the demo server's files under a fresh temporary Root, points
 * DW_SERVER_ROOT at it and removes the per-user settings file, so every test starts from the demo
 * state with no configuration. xUnit makes a new instance for each test, so the constructor runs
 * before each test and Dispose runs after it. The static helpers write the admin configuration,
 * build index values, list processes from /proc and poll a condition until a deadline.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Telmevio.Common;
using Telmevio.Configuration.Legacy;
using Telmevio.Docuware;

namespace ArchivExplorer.Tests
{
    /// <summary>A fresh copy of the demo server for each test, and an empty settings file.</summary>
    public abstract class TestServer : IDisposable
    {
        /// <summary>
        /// These are the ids of the demo server's cabinets. Tests match them against the id
        /// attributes in server.xml, and Basket is used as the web basket.
        /// </summary>
        protected static readonly Guid Invoices = new Guid("5d6e7f80-0000-4000-8000-000000000011");
        protected static readonly Guid Contracts = new Guid("5d6e7f80-0000-4000-8000-000000000012");
        protected static readonly Guid Basket = new Guid("5d6e7f80-0000-4000-8000-000000000013");
        /// <summary>
        /// A new GUID for each instance gives each test its own folder.
        /// </summary>
        protected readonly string Root = Path.Combine(Path.GetTempPath(), "dw-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// This is one file for the whole user account, not one per test, which is why the
        /// constructor deletes it.
        /// </summary>
        protected readonly string ConfigFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ArchivExplorer", "ArchivExplorer.config");

        protected TestServer()
        {
            string demo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo", "dwserver");
            foreach (var file in Directory.GetFiles(demo, "*", SearchOption.AllDirectories))
            {
                // Keeps the path below the demo folder, so demo/dwserver/server.xml becomes
                // Root/dwserver/server.xml; the +1 drops the separator.
                string target = Path.Combine(Root, "dwserver", file.Substring(demo.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
            // The variable is process-wide. It names this test's copy until the next test's
            // constructor sets it again.
            Environment.SetEnvironmentVariable("DW_SERVER_ROOT", Root);
            // The tests stand for the observer, so that the extension starts no ArchiveXplorerObserver.exe.
            File.WriteAllText(Telmevio.ArchiveXplorer.WatchDog.WatchDog.ObserverIdFile, System.Diagnostics.Process.GetCurrentProcess().Id.ToString());
            if (File.Exists(ConfigFile))
                File.Delete(ConfigFile);
        }

        /// <summary>Two configurations as the admin tool writes them: "Rechnungen\Eingang" and "Verträge".</summary>
        protected static Settings WriteAdminConfiguration(bool withStoreDialog = true)
        {
            var s = new Settings("ArchivExplorer");
            s.SaveSetting("USER", "admin");
            s.SaveSetting("PASSWORD", Crypt.QuickEncrypt("admin"));
            s.SaveSetting("SERVER", "dwserver");
            s.SaveSetting("ORGANISATION", "Telmevio");
            s.SaveSetting("LANGUAGE", "0");
            // SETTINGS lists the configuration names joined by ';'. Each name is then mapped, in
            // the ConfigurationNames section, to the section that holds its values.
            s.SaveSetting("SETTINGS", "Rechnungen\\Eingang;Verträge");
            s.SaveSetting("Rechnungen\\Eingang", "Config1", "ConfigurationNames");
            s.SaveSetting("Verträge", "Config2", "ConfigurationNames");
            // Config1 gets every key. DIALOGIDSEARCH stays empty, and DIALOGIDS is empty when
            // withStoreDialog is false.
            foreach (var kv in new[] {
                new[] { "GUID", Invoices.ToString() }, new[] { "TREE", "COMPANY,DOCTYPE" }, new[] { "FILENAME", "DOCNO" },
                new[] { "TIFASPDF", "True" }, new[] { "SHOWSTOREDIALOG", "False" }, new[] { "SHOWDELETEEMPTY", "True" },
                new[] { "DIALOGID", "a1b2c3d4-1000-4000-8000-000000000011" }, new[] { "DIALOGIDSEARCH", "" },
                new[] { "DIALOGIDS", withStoreDialog ? "a1b2c3d4-3000-4000-8000-000000000011" : "" }, new[] { "DIALOGIDI", "a1b2c3d4-2000-4000-8000-000000000011" },
                new[] { "SELECTIV", "True" }, new[] { "WEBCLIENTURL", "http://dwserver/DocuWare/Platform/WebClient" },
                new[] { "COLUMNS", "DOCDATE,AMOUNT" }, new[] { "COLUMNSTEXT", "Belegdatum,Betrag" }, new[] { "COLUMNFORMATS", "Date,Decimal" },
                new[] { "SHOWCHECKEDOUT", "True" }, new[] { "SHOWEMPTYFOLDERS", "False" }, new[] { "FOLDERSASINDEX", "True" },
                new[] { "HIDESYSTEM", "False" }, new[] { "EXTENSIONFIELD", "EXT" }, new[] { "DEFAULTCLICK", "5" },
                new[] { "PROPERTYCREATIONDATE", "DOCDATE" }, new[] { "WEBCLIENTDIALOGS", "True" }, new[] { "WEBBASKETNAME", "Web basket" } })
                s.SaveSetting(kv[0], kv[1], "Config1");
            // Config2 gets only a cabinet, a tree and two dialog ids.
            s.SaveSetting("GUID", Contracts.ToString(), "Config2");
            s.SaveSetting("TREE", "COMPANY", "Config2");
            s.SaveSetting("DIALOGID", "b1b2c3d4-1000-4000-8000-000000000012", "Config2");
            s.SaveSetting("DIALOGIDI", "b1b2c3d4-2000-4000-8000-000000000012", "Config2");
            return s;
        }

        /// <summary>Index values from name/value pairs.</summary>
        public static MetadataCollection Values(params string[] pairs)
        {
            var values = new MetadataCollection();
            // Pairs are read two at a time, so Values("COMPANY", "Weber AG", "NOTES", "x") sets
            // two fields. An odd count indexes past the array and throws IndexOutOfRangeException.
            for (int i = 0; i < pairs.Length; i += 2)
                values.SetValue(pairs[i], pairs[i + 1], true);
            return values;
        }

        /// <summary>The running processes and their command lines, read from /proc.</summary>
        public static Dictionary<int, string[]> Processes()
        {
            var found = new Dictionary<int, string[]>();
            foreach (var process in Directory.GetDirectories("/proc"))
                try
                {
                    // Only numeric directory names are processes. cmdline holds the arguments
                    // separated by NUL, and RemoveEmptyEntries drops the trailing empty entry. A
                    // process that ends between listing and reading raises IOException and is left
                    // out.
                    if (int.TryParse(Path.GetFileName(process), out int id))
                        found[id] = File.ReadAllText(Path.Combine(process, "cmdline")).Split(new[] { '\0' }, StringSplitOptions.RemoveEmptyEntries);
                }
                catch (IOException)
                {
                }
            return found;
        }

        /// <summary>Waits until the condition holds (a failing check, such as a file being written, counts as not yet), and asserts it.</summary>
        public static void Until(Func<bool> condition, int seconds = 20)
        {
            // Checks every 100 ms until the deadline; a condition that throws counts as not yet
            // true.
            for (var until = DateTime.Now.AddSeconds(seconds); DateTime.Now < until; System.Threading.Thread.Sleep(100))
                try
                {
                    if (condition())
                        return;
                }
                catch (Exception)
                {
                }
            // The condition is checked once more outside the try. A condition still false fails
            // the assertion, and one that throws fails the test with its own exception.
            Xunit.Assert.True(condition());
        }

        public virtual void Dispose()
        {
            Directory.Delete(Root, true);
        }
    }
}
