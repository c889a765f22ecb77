using System;
using System.IO;

namespace ArchivExplorer.Tests
{
    /// <summary>A fresh copy of the demo server for each test, and an empty settings file.</summary>
    public abstract class TestServer : IDisposable
    {
        protected static readonly Guid Invoices = new Guid("5d6e7f80-0000-4000-8000-000000000011");
        protected static readonly Guid Contracts = new Guid("5d6e7f80-0000-4000-8000-000000000012");
        protected static readonly Guid Basket = new Guid("5d6e7f80-0000-4000-8000-000000000013");
        protected readonly string Root = Path.Combine(Path.GetTempPath(), "dw-" + Guid.NewGuid().ToString("N"));
        protected readonly string ConfigFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ArchivExplorer", "ArchivExplorer.config");

        protected TestServer()
        {
            string demo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo", "dwserver");
            foreach (var file in Directory.GetFiles(demo, "*", SearchOption.AllDirectories))
            {
                string target = Path.Combine(Root, "dwserver", file.Substring(demo.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
            Environment.SetEnvironmentVariable("DW_SERVER_ROOT", Root);
            if (File.Exists(ConfigFile))
                File.Delete(ConfigFile);
        }

        public virtual void Dispose()
        {
            Directory.Delete(Root, true);
        }
    }
}
