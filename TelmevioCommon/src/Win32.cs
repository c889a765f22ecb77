using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;

namespace Telmevio.Common
{
    /// <summary>The shell windows, through user32 as on Windows.</summary>
    public static class Win32
    {
        private const uint WM_KEYDOWN = 0x100;
        private const uint WM_KEYUP = 0x101;
        private static readonly IntPtr VK_F5 = (IntPtr)0x74;

        [DllImport("user32.dll", EntryPoint = "GetWindowTextW", CharSet = CharSet.Unicode)]
        private static extern int GetWindowTextNative(IntPtr hWnd, StringBuilder text, int maxCount);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr FindWindowW(string className, string windowName);

        [DllImport("user32.dll")]
        private static extern bool PostMessageW(IntPtr hWnd, uint message, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        public static extern IntPtr GetForegroundWindow();

        public static string GetWindowText(IntPtr hWnd)
        {
            var text = new StringBuilder(512);
            GetWindowTextNative(hWnd, text, text.Capacity);
            return text.ToString();
        }

        /// <summary>The Explorer window whose title is the folder's name.</summary>
        public static IntPtr GetCurrentExplorerWindowHwnd(string folderName)
        {
            return FindWindowW("CabinetWClass", folderName);
        }

        /// <summary>Refreshes the window in front.</summary>
        public static void RefreshWindow()
        {
            RefreshWindow(GetForegroundWindow());
        }

        /// <summary>Refreshes the window as F5 does.</summary>
        public static void RefreshWindow(IntPtr hWnd)
        {
            if (hWnd == IntPtr.Zero)
                return;
            PostMessageW(hWnd, WM_KEYDOWN, VK_F5, IntPtr.Zero);
            PostMessageW(hWnd, WM_KEYUP, VK_F5, IntPtr.Zero);
        }

        /// <summary>
        /// Opens a URL or a document with the program the system associates with it. Windows' shell
        /// does it for Process.Start; Mono's shell execute finds the system's opener (xdg-open) but
        /// never starts it, so there the opener is started directly.
        /// </summary>
        public static void ShellExecute(string target)
        {
            if (Environment.OSVersion.Platform != PlatformID.Unix)
                Process.Start(target);
            else
                Process.Start(new ProcessStartInfo("xdg-open", "\"" + target.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"") { UseShellExecute = false });
        }
    }
}
