/*
 * Coordinates work between a map control's UI thread and background threads, and keeps counters
 * the map can read. Invoke runs a delegate on the UI thread, queuing it asynchronously when called
 * from another thread. InvokeOnBackground runs work on the thread pool, reports failures back
 * through Invoke, and marks an optional busy indicator done on the UI thread.
 * NotifyNewTaskWasStarted and NotifyTaskWasEnded must be paired: the loading event fires with true
 * when the task count leaves zero and with false when it returns to zero. The counters and the
 * Disposed flag are all read and written under a lock on this instance.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public class MapContext
    {
        Map map;
        public MapContext(Map map)
        {
            this.map = map;
        }

        /// <summary>
        /// Number of wrapped delegates currently running, whether from Invoke's queued wrapper or
        /// from a background work item.
        /// </summary>
        private volatile int _threadsInProgress = 0;

        public int ThreadsInProgress
        {
            get
            {
                lock (this) {
                    return _threadsInProgress;
                } 
            }
        }
         
        private int _activeTasks = 0;
        public int ActiveTasks
        {

            get
            {
                lock (this){ 
                    return _activeTasks; 
                }
            }
        }

        public void NotifyNewTaskWasStarted()
        {
            lock (this){
                if (_activeTasks == 0)
                {
                    map.OnLoadingEvent(new LoadingEventArgs(true));
                }
                _activeTasks++;
            }
        }

        public void NotifyTaskWasEnded()
        {
            lock (this){
                _activeTasks--;
                if (_activeTasks == 0)
                {
                    map.OnLoadingEvent(new LoadingEventArgs(false));
                }
            }
        }

        private void UpdateThreadInprogressCount(int updateValue)
        {
            lock (this) {
                _threadsInProgress += updateValue;
            }
        }

        public void Invoke(MethodInvoker method)
        {
            MethodInvoker target = delegate
            {
                try
                {
                    UpdateThreadInprogressCount(1);
                    if (!Disposed) method();
                }
                catch (Exception ex)
                {
                    map.NotifyEvent(map.MapInstance, EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
                    throw;
                }
                finally
                {
                    UpdateThreadInprogressCount(-1);
                }
            };

            if (map.InvokeRequired)
            {
                // A disposed map has no window to queue the call on any more.
                if (!Disposed) map.BeginInvoke(target);
            }
            else
            {
                // A call made on the UI thread runs the method directly, without the wrapper, so
                // it is not counted, not skipped when Disposed is set, and its errors are not
                // reported.
                method();
            }
        }

        /*
         * http://msdn.microsoft.com/en-us/magazine/cc188732.aspx
         */
        public void InvokeOnBackground(MethodInvoker method, BusyStateIndicator busyIndicator, string invocationDetails)
        {
            if(busyIndicator != null) busyIndicator.NotifyNewTask();

            // Exceptions are caught inside the work item instead of escaping the pool thread, and
            // are reported on the UI thread together with invocationDetails naming the caller.
            System.Threading.ThreadPool.QueueUserWorkItem(delegate(object unused){
                MethodInvoker markDoneMethod = null;
                try
                {
                    try
                    {
                        UpdateThreadInprogressCount(1);
                        if (!Disposed) method();
                    }
                    catch (Exception ex)
                    {
                        {
                            var exception = ex;
                            Invoke(delegate{
                                map.NotifyEvent.Invoke(map.MapInstance, EventType.EVENT_TYPE_TRACE_ERROR, "Error executing background task from: " + invocationDetails);
                                map.NotifyEvent.Invoke(map.MapInstance, EventType.EVENT_TYPE_TRACE_ERROR, exception.ToString());
                            }
                            );
                        }
                    }
                    //Execute the busy state after the method is done if there is a busyIndicator
                }
                finally
                {
                    // TaskWasDone goes through Invoke so that it runs on the UI thread; once
                    // Disposed is set the queued call is skipped and the indicator is not told.
                    if (busyIndicator != null)
                    {
                        if (markDoneMethod == null) markDoneMethod = delegate
                        {
                            busyIndicator.TaskWasDone();
                        };
                        Invoke(markDoneMethod);
                    }
                    UpdateThreadInprogressCount(-1);
                }
            });
        }

         
        /// <summary>
        /// Once set, delegates queued by Invoke or InvokeOnBackground that have not started yet
        /// skip their method.
        /// </summary>
        private volatile bool _disposed = false;

        public bool Disposed
        {
            get
            {
                lock (this)
                {
                    return _disposed;
                }
            }
            set
            {
                lock (this)
                {
                    _disposed = value;
                }
            }

        }

    }
}
