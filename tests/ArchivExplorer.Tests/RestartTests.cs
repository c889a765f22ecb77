using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>ArchivExplorerRestart.exe against the Explorer stand-in that build.sh puts on out/shell as explorer.exe.</summary>
    public class RestartTests
    {
        /// <summary>The command lines of the running Explorer stand-ins.</summary>
        private static List<string> Explorers()
        {
            return TestServer.Processes().Values.Where(c => c.Length > 0 && Path.GetFileName(c[0]) == "explorer-mono").Select(c => string.Join(" ", c)).ToList();
        }

        [Fact]
        public void RestartEndsTheShellSeesOneAgainAndOpensTheFolders()
        {
            string shellFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "shell");
            // The windows that Explorer opens show the registered extension.
            LogicNP.EZNamespaceExtensions.NSEFolder.RegisterExtension(typeof(Telmevio.ArchiveXplorer.ArchiveXplorerFolder));
            var shell = Process.Start(new ProcessStartInfo(Path.Combine(shellFolder, "explorer.exe")) { UseShellExecute = false });
            try
            {
                TestServer.Until(() => Explorers().Count == 1, 10);
                var main = Assembly.Load("ArchivExplorerRestart").GetType("RestartWindowsExplorer.RestartExplorer").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
                // Started elsewhere than out/, whose explorer.exe is the managed assembly and not the one on the PATH.
                string folder = Environment.CurrentDirectory;
                Environment.CurrentDirectory = Path.GetTempPath();
                main.Invoke(null, new object[] { new[] { "DocuWare/Verträge" } });
                Environment.CurrentDirectory = folder;
                Assert.True(shell.HasExited);
                // A second shell, started while the first is still starting, ends by itself.
                var expected = new[] { "", " /n,/e,DocuWare/Verträge" };
                Func<string[]> shown = () => Explorers().Select(c => c.Substring(c.IndexOf("explorer.exe") + 12)).OrderBy(a => a).ToArray();
                TestServer.Until(() => shown().SequenceEqual(expected), 10);
                Assert.Equal(expected, shown());
            }
            finally
            {
                LogicNP.EZNamespaceExtensions.NSEFolder.UnregisterExtension(typeof(Telmevio.ArchiveXplorer.ArchiveXplorerFolder));
                foreach (var process in TestServer.Processes().Where(p => p.Value.Length > 0 && p.Value[0].StartsWith(Path.Combine(shellFolder, "explorer-mono"))))
                    try
                    {
                        Process.GetProcessById(process.Key).Kill();
                    }
                    catch (Exception)
                    {
                    }
            }
        }
    }
}
