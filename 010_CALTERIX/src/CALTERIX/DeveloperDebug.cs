using System;
using System.CodeDom.Compiler;
using System.Drawing.Imaging;
using System.IO.Compression;
using Com.Elbetec;

namespace CALTERIX
{
/// <summary>
/// Use this instead of Logger.Debug: messages are written to the debug log and also passed to any listeners
/// of the Message event.
/// </summary>

        public static class DeveloperDebug
        {
            public class MessageEventArgs : LogMessageEventArgs
            {
            }


            /// <summary>
            /// implement optional callers for debugging messages somewhere else:
            /// </summary>
            public static event EventHandler<MessageEventArgs> Message;

            private static Logger Logger = new Logger();

            /// <summary>
            /// notifies the user of debug information in the current desired format 
            /// </summary>
            /// <param name="format"></param>
            /// <param name="args"></param>
            public static void Log(string format, params object[] args)
            {
                Log(LogMessageType.Normal, format, args);
            }

            /// <summary>
            /// Writes the formatted message to the debug log and raises the Message event with it.
            /// </summary>
            /// <param name="format"></param>
            /// <param name="args"></param>
            public static void Log(LogMessageType type, string format, params object[] args)
            {
                Logger.Debug(format, args);
                

                if (Message != null)
                {
                    MessageEventArgs e = new MessageEventArgs();
                    e.Message = StringUtils.Format(format, args);
                    e.Type = type;

                    Message(null, e);
                }
            }
        }
}
