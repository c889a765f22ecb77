/*
 * Runs an action on the thread pool through a System.Threading.Timer, first one second after
 * construction and then every interval milliseconds, until stopped or disposed.
 */
using System;
using System.Threading;

namespace Telmevio.ArchiveXplorer
{
    internal class WorkerTimer : IDisposable
    {
        private Timer _timer;
        private Action _action;
        string _name = string.Empty;

        public WorkerTimer(string name, int interval, Action action)
        {
            _name = name;
            _action = action;
            _timer = new Timer(Tick, null, 1000, interval);
        }

        private void Tick(Object state)
        {
            // Ticks are not serialized: if the action outlasts the interval, the next call can
            // start on another thread while it still runs.
            _action.Invoke();
        }

        public void Stop()
        {
            // Only pauses the timer; Dispose releases it.
            _timer.Change(Timeout.Infinite, Timeout.Infinite);
        }

        public void Dispose()
        {
            _timer.Dispose();
        }
    }
}
