using System;
using System.IO;

namespace Telmevio.ArchiveXplorer
{
    /// <summary>What the WatchDog needs of a watcher: file events for the documents it observes.</summary>
    public interface IObserverWatcher : IDisposable
    {
        event FileSystemEventHandler Created;
        event FileSystemEventHandler Changed;
        event FileSystemEventHandler Deleted;
        bool EnableRaisingEvents { get; set; }
        bool IncludeSubdirectories { get; set; }
        NotifyFilters NotifyFilter { get; set; }
    }
}
