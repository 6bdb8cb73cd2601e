// Stand-in for CALTALOR.BEventViewer of the imaging SDK, which can't be had: the SDK's event
// sink. The stand-in passes each event to System.Diagnostics.Trace.
using System.Diagnostics;

namespace CALTALOR
{
    /// <summary>
    /// Receives the SDK's events.
    /// </summary>
    public class BEventViewer
    {
        /// <summary>
        /// Kind of event. Names differ between versions; aliases share one value.
        /// </summary>
        public enum BLeventtype
        {
            BLET_FATAL = 0,
            BLET_ERROR = 1,
            BLET_WARNING = 2,
            BLET_INFO = 3,
            BLET_PROGRESS = 4,
            BL_EVENT_TYPE_TRACE_DEBUG = 5
        }

        /// <summary>
        /// Event code.
        /// </summary>
        public enum BLeventcode
        {
            BL_EVENT_CODE_GENERIC = 0
        }

        /// <summary>
        /// Notifies an event raised inside the SDK.
        /// </summary>
        public static void InternalNotifyEvent(BLeventtype type, BLeventcode code, string message)
        {
            Trace.WriteLine(string.Format("QUAVENIA {0} {1}: {2}", type, code, message));
        }
    }
}
