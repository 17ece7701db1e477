using System.Collections.Generic;
using System.Drawing;

namespace CALTERIX
{
    /// <summary>
    /// The text and background colours each kind of log message is shown in.
    /// </summary>
    public class MessageTypeInfo
    {
        public Color FG_Color;
        public Color BG_Color;

        public MessageTypeInfo(Color fg_color, Color bg_color)
        {
            FG_Color = fg_color;
            BG_Color = bg_color;
        }

        public static readonly Dictionary<LogMessageType, MessageTypeInfo> Info = new Dictionary<LogMessageType, MessageTypeInfo>
        {
            { LogMessageType.Normal,   new MessageTypeInfo(Color.Black, Color.White) },
            { LogMessageType.Warning,  new MessageTypeInfo(Color.Black, Color.Yellow) },
            { LogMessageType.Error,    new MessageTypeInfo(Color.White, Color.Red) },
            { LogMessageType.Success,  new MessageTypeInfo(Color.Black, Color.LightGreen) },
            { LogMessageType.Activity, new MessageTypeInfo(Color.Blue, Color.White) },
            { LogMessageType.Detail,   new MessageTypeInfo(Color.Gray, Color.White) },
            { LogMessageType.Custom1,  new MessageTypeInfo(Color.Black, Color.White) },
            { LogMessageType.Custom2,  new MessageTypeInfo(Color.Black, Color.White) },
            { LogMessageType.Custom3,  new MessageTypeInfo(Color.Black, Color.White) },
            { LogMessageType.Custom4,  new MessageTypeInfo(Color.Black, Color.White) },
            { LogMessageType.Custom5,  new MessageTypeInfo(Color.Black, Color.White) },
        };
    }
}
