using System;

namespace CALTERIX
{
    /// <summary>
    /// A log message and its kind, as passed to message listeners.
    /// </summary>
    public class LogMessageEventArgs : EventArgs
    {
        public string Message;
        public LogMessageType Type;
    }
}
