/*
 * Restarts the Windows shell: Main ends every process whose lowercased name begins with "explore",
 * pauses three seconds, then polls until such a process appears again. If more than five seconds
 * of polling pass, it launches explorer.exe itself. Each command-line argument is then opened in a
 * new Explorer window, and any exception in Main ends the program silently.
 */
using System;
using System.Diagnostics;
using System.Threading;

namespace RestartWindowsExplorer
{
    class RestartExplorer
    {
        private static bool IsExplorerRunning()
        {
            Process[] processes = Process.GetProcesses();

            foreach (Process p in processes)
            {
                // Uses the same prefix test as KillExplorerProcesses, so the check after killing
                // looks for exactly the processes that were ended.
                if (p.ProcessName.ToLower().StartsWith("explore"))
                    return true;
            }

            return false;
        }

        private static void KillExplorerProcesses()
        {
            Process[] processes = Process.GetProcesses();

            foreach (Process process in processes)
            {
                if (process.ProcessName.ToLower().StartsWith("explore"))
                {
                    // A shell that has ended meanwhile, or may not be ended, does not stop the restart.
                    try
                    {
                        process.Kill();
                    }
                    catch (InvalidOperationException)
                    {
                    }
                    catch (System.ComponentModel.Win32Exception)
                    {
                    }
                }
            }
        }

        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // Enables the debug privilege so that Kill can reach processes that it might
                // otherwise be refused.
                Process.EnterDebugMode();
                //Kill explorer proccesses
                KillExplorerProcesses();
                Thread.Sleep(3000);
                //verify explorer is restarted
                VerifyExplorerRunning();

                if (args.Length > 0)
                {
                    foreach (var arg in args)
                    {
                        // The argument is appended as is, so "C:\Temp" gives "/n,/e,C:\Temp".
                        ProcessStartInfo startInfo = new ProcessStartInfo("explorer.exe", "/n,/e," + arg);
                        startInfo.UseShellExecute = true;
                        Process.Start(startInfo);
                    }
                }

                // leave the debug mode.
                Process.LeaveDebugMode();
            }
            catch (Exception)
            {
            }
        }

        private static void VerifyExplorerRunning()
        {
            var beginMeasureTime = DateTime.Now;
            while (!IsExplorerRunning())
            {
                Thread.Sleep(200);
                // The clock starts before the first sleep, so explorer.exe is first launched on
                // the first pass taken after more than 5000 ms.
                var isTimeOut = (DateTime.Now - beginMeasureTime).TotalMilliseconds > 5000;
                if (!isTimeOut)
                    continue;
                Process.Start("explorer.exe");
            }
        }
    }

}
