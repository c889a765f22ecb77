/*
 * Adapts the framework FileSystemWatcher to IObserverWatcher by implementing each interface member
 * explicitly and forwarding it to the inherited member, so callers can use either this event-based
 * watcher or the polling FileFolderWatcher through one interface.
 */
using System.IO;

namespace Telmevio.ArchiveXplorer
{
    public class ObserverFileSystemWatcher : FileSystemWatcher, IObserverWatcher
    {
        public ObserverFileSystemWatcher(string path) : base(path)
        {
        }

        public ObserverFileSystemWatcher(string path, string filter) : base(path, filter)
        {
        }

        /// <summary>
        /// Handlers added through the interface are attached to the inherited event of the same
        /// name, which the base class raises as usual.
        /// </summary>
        event FileSystemEventHandler IObserverWatcher.Created
        {
            add { Created += value; }
            remove { Created -= value; }
        }

        event FileSystemEventHandler IObserverWatcher.Changed
        {
            add { Changed += value; }
            remove { Changed -= value; }
        }

        event FileSystemEventHandler IObserverWatcher.Deleted
        {
            add { Deleted += value; }
            remove { Deleted -= value; }
        }

        /// <summary>
        /// Reading and writing through the interface gives exactly the inherited property's
        /// behavior, including starting or stopping the base watcher.
        /// </summary>
        bool IObserverWatcher.EnableRaisingEvents
        {
            get { return EnableRaisingEvents; }
            set { EnableRaisingEvents = value; }
        }

        bool IObserverWatcher.IncludeSubdirectories
        {
            get { return IncludeSubdirectories; }
            set { IncludeSubdirectories = value; }
        }

        NotifyFilters IObserverWatcher.NotifyFilter
        {
            get { return NotifyFilter; }
            set { NotifyFilter = value; }
        }
    }
}
