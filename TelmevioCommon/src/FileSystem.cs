/*
 * Manages the application's own folder below the system temp folder and does related file tasks.
 * GetUniqueTemporaryDirectory makes fresh subfolders under that folder, and
 * CleanTemporaryDirectory later empties it, leaving alone any path listed in
 * ProtectedTemporaryFiles. IsFileInUse tries an exclusive open first. Where a platform shares no
 * locks between processes, it also looks through the Linux /proc table for open handles. The class
 * also checks names and paths against the platform's invalid characters, saves a stream to disk
 * and zips a list of files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace Telmevio.Common
{
    /// <summary>The application's temporary folders, zipping, in-use checks and file-name rules.</summary>
    public static class FileSystem
    {
        /// <summary>
        /// Windows' reserved file-name characters, so that IsValidFileName rejects them even on a
        /// platform whose own invalid set is smaller.
        /// </summary>
        private static readonly char[] WindowsInvalidFileNameChars = "\\/:*?\"<>|".ToCharArray();

        /// <summary>Names the application's folder below the system temp folder.</summary>
        public static string ApplicationName { get; set; }

        /// <summary>Files that the cleanup of the temporary folder leaves alone.</summary>
        public static List<string> ProtectedTemporaryFiles { get; } = new List<string>();

        /// <summary>
        /// Falls back to "Telmevio" while ApplicationName is null or empty, so changing
        /// ApplicationName later moves every temporary path.
        /// </summary>
        private static string TemporaryRoot => Path.Combine(Path.GetTempPath(), string.IsNullOrEmpty(ApplicationName) ? "Telmevio" : ApplicationName);

        public static string GetApplicationDirectory()
        {
            // GetCallingAssembly names the assembly of the method calling this one, so the result
            // is that caller's folder, not this library's.
            return Path.GetDirectoryName(Assembly.GetCallingAssembly().Location);
        }

        public static string RemoveInvalidCharsFromPath(string path)
        {
            return RemoveInvalidCharsFromPath(path, '\0');
        }

        /// <summary>Replaces the characters invalid in a path; '\0' drops them.</summary>
        public static string RemoveInvalidCharsFromPath(string path, char replacement)
        {
            // With replacement '\0' the Where drops invalid characters and the Select changes
            // nothing, so a path with one invalid character comes back one character shorter; any
            // other replacement keeps the length and swaps each invalid character.
            if (path == null)
                return null;
            var invalid = Path.GetInvalidPathChars();
            return new string(path.Where(c => replacement != '\0' || !invalid.Contains(c)).Select(c => invalid.Contains(c) ? replacement : c).ToArray());
        }

        public static bool IsValidFileName(string name)
        {
            // Null, empty or blank names fail, and so does "a:b", because ':' is in the Windows
            // set.
            return !string.IsNullOrWhiteSpace(name) && name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && name.IndexOfAny(WindowsInvalidFileNameChars) < 0;
        }

        /// <summary>True when the file exists and cannot be opened exclusively, or another process holds it open.</summary>
        public static bool IsFileInUse(string path)
        {
            // A missing file counts as not in use, so callers must check existence separately.
            if (!File.Exists(path))
                return false;
            try
            {
                // The exclusive open throws when any handle to the file exists on Windows; the
                // empty block closes it at once again.
                using (File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                }
                // Reached only when the exclusive open succeeded, which on Mono says nothing about
                // other processes.
                return IsOpenInAnyProcess(path);
            }
            catch (IOException)
            {
                return true;
            }
            catch (UnauthorizedAccessException)
            {
                return true;
            }
        }

        /// <summary>
        /// Mono shares no file locks between processes; on Linux every process's open files are
        /// links in /proc/[id]/fd. As with an exclusive open on Windows, a handle of this process counts too.
        /// </summary>
        private static bool IsOpenInAnyProcess(string path)
        {
            // No /proc/self/fd (for example on Windows) means the table cannot be read, so the
            // answer is false.
            if (!Directory.Exists("/proc/self/fd"))
                return false;
            // Backslashes become slashes so a Windows-style path compares equal to the link
            // targets, which are absolute Linux paths.
            string fullPath = Path.GetFullPath(path.Replace('\\', '/'));
            var target = new byte[4096];
            // Only all-digit folder names under /proc are processes; each one's fd folder holds
            // one link per open handle.
            foreach (var process in Directory.GetDirectories("/proc").Where(p => Path.GetFileName(p).All(char.IsDigit)))
                try
                {
                    foreach (var handle in Directory.GetFiles(Path.Combine(process, "fd")))
                    {
                        // readlink writes no terminating zero, so only the returned length is
                        // decoded; a negative result (failure) is skipped.
                        int length = readlink(handle, target, target.Length);
                        if (length > 0 && Encoding.UTF8.GetString(target, 0, length) == fullPath)
                            return true;
                    }
                }
                catch (Exception)
                {
                    // A process that ended or is not ours to read.
                }
            return false;
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int readlink(string path, byte[] buffer, int size);

        public static string GetUniqueTemporaryDirectory(bool create)
        {
            // The "N" format gives 32 hex digits with no dashes, so each call names a new folder
            // below the application's temp root.
            string path = Path.Combine(TemporaryRoot, Guid.NewGuid().ToString("N"));
            if (create)
                Directory.CreateDirectory(path);
            return path;
        }

        /// <summary>Empties the application's temporary folder; protected files stay unless ignoreProtection.</summary>
        public static void CleanTemporaryDirectory(bool ignoreProtection)
        {
            // Clearing the list is permanent: files protected before this call stay unprotected
            // afterwards.
            if (ignoreProtection)
                ProtectedTemporaryFiles.Clear();
            CleanDirectory(TemporaryRoot, ProtectedTemporaryFiles);
        }

        /// <summary>Empties the given folder.</summary>
        public static void CleanTemporaryDirectory(string path)
        {
            CleanDirectory(path, new List<string>());
        }

        public static void CleanupAllTemporaryLocations(bool ignoreProtection)
        {
            CleanTemporaryDirectory(ignoreProtection);
        }

        private static void CleanDirectory(string path, List<string> keep)
        {
            // A folder that does not exist is treated as already clean.
            if (!Directory.Exists(path))
                return;
            foreach (var file in Directory.GetFiles(path, "*", SearchOption.AllDirectories))
            {
                // Both sides go through GetFullPath and are compared without regard to case, so
                // relative or differently cased entries in keep still match.
                if (keep.Any(k => string.Equals(Path.GetFullPath(k), Path.GetFullPath(file), StringComparison.OrdinalIgnoreCase)))
                    continue;
                try
                {
                    // Clearing attributes first lets read-only files be deleted; files still
                    // locked or denied are skipped silently.
                    File.SetAttributes(file, FileAttributes.Normal);
                    File.Delete(file);
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
            // Longest paths first puts every child before its parent, so nested empty folders go
            // in one pass; folders still holding kept or locked files stay, and the root itself is
            // never removed.
            foreach (var dir in Directory.GetDirectories(path, "*", SearchOption.AllDirectories).OrderByDescending(d => d.Length))
                if (!Directory.EnumerateFileSystemEntries(dir).Any())
                    Directory.Delete(dir);
        }

        public static void SaveStreamToFile(Stream stream, string path)
        {
            if (stream == null)
                throw new ArgumentNullException(nameof(stream), "No content to save for " + path);
            // File.Create overwrites an existing file, and copying starts at the stream's current
            // position.
            using (var file = File.Create(path))
                stream.CopyTo(file);
        }

        public static void ZipFiles(List<TelmevioFile> files, string zipPath)
        {
            // ZipArchiveMode.Create fails on an existing file, so any earlier archive is removed
            // first.
            if (File.Exists(zipPath))
                File.Delete(zipPath);
            // Entries are named by file name only, without folders, so the archive is flat.
            using (var zip = ZipFile.Open(zipPath, ZipArchiveMode.Create))
                foreach (var file in files)
                    zip.CreateEntryFromFile(file.Path, Path.GetFileName(file.Path));
        }
    }
}
