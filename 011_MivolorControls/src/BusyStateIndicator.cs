namespace Mivolor.Controls
{
    /// <summary>
    /// Counts the background tasks of one layer. BusyStateChanged is raised when the first task
    /// starts (busy) and when the last one is done (idle).
    /// </summary>
    public class BusyStateIndicator
    {
        private int _tasks = 0;

        public event BusyStateEventHandler BusyStateChanged;

        public BusyStateIndicator()
        {
        }

        /// <summary>
        /// A task was queued.
        /// </summary>
        public void NotifyNewTask()
        {
            bool changed;
            lock (this)
            {
                _tasks++;
                changed = _tasks == 1;
            }
            if (changed) OnBusyStateChanged(true);
        }

        /// <summary>
        /// A task ended, whether it succeeded or failed.
        /// </summary>
        public void TaskWasDone()
        {
            bool changed;
            lock (this)
            {
                if (_tasks == 0) return;
                _tasks--;
                changed = _tasks == 0;
            }
            if (changed) OnBusyStateChanged(false);
        }

        private void OnBusyStateChanged(bool isBusy)
        {
            BusyStateEventHandler handler = BusyStateChanged;
            if (handler != null) handler(this, new BusyStateEventArgs(isBusy));
        }
    }
}
