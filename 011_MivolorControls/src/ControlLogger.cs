using System.Diagnostics;

namespace Mivolor.Controls
{
    /// <summary>
    /// Log of the control library for messages that belong to no map. They go to the trace
    /// listeners of the process, where the host can collect them.
    /// </summary>
    public static class ControlLogger
    {
        public static void Notify(EventType eventType, string message)
        {
            switch (eventType)
            {
                case EventType.EVENT_TYPE_TRACE_ERROR:
                    Trace.TraceError(message);
                    break;
                case EventType.EVENT_TYPE_TRACE_WARN:
                    Trace.TraceWarning(message);
                    break;
                case EventType.EVENT_TYPE_TRACE_INFO:
                    Trace.TraceInformation(message);
                    break;
                default:
                    Trace.WriteLine(message, "Debug");
                    break;
            }
        }
    }
}
