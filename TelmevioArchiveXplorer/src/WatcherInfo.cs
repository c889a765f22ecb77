/*
 * Holds a file's full path, an optional marker path and a snapshot of its length and last write
 * time, which the checker uses as the baseline when it compares the file on disk.
 */
using System;
using System.IO;

namespace Telmevio.ArchiveXplorer
{
    class WatcherInfo
    {
        private readonly FileInfo _fileInfo;

        public WatcherInfo(string fileName)
        {
            FullName = fileName;
            _fileInfo = new FileInfo(fileName);
            // False is passed because a new FileInfo reads the file on first access; reading
            // Length throws FileNotFoundException if the file is gone.
            Refresh(false);
        }

        public WatcherInfo(string fileName, string reSyncFileName) : this(fileName)
        {
            ReSyncFileName = reSyncFileName;
        }

        public string FullName { get; set; }
        public string ReSyncFileName { get; set; }
        public long Length { get; set; }
        public DateTime LastWriteTime { get; set; }

        public void Refresh()
        {
            Refresh(true);
        }

        private void Refresh(bool refreshFileInfo)
        {
            if (refreshFileInfo)
                _fileInfo.Refresh();

            Length = _fileInfo.Length;
            LastWriteTime = _fileInfo.LastWriteTime;
        }
    }
}
