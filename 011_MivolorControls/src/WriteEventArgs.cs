using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// Progress of a writer: current step of total; MessageKey names the text to show, or null
    /// to keep the last one.
    /// </summary>
    public class WriteEventArgs : EventArgs
    {
        private int _current;
        private int _total;
        private string _messageKey;
        public WriteEventArgs(int current, int total, string messageKey)
        {
            this._current = current;
            this._total = total;
            this._messageKey = messageKey;
        }
        public int Current { get { return this._current; } }
        public int Total { get { return this._total; } }
        public string MessageKey { get { return this._messageKey; } }
    }
}
