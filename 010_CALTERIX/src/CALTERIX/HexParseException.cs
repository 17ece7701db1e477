using System;

namespace CALTERIX
{
    /// <summary>
    /// Thrown when text given as hex digits is empty or holds other characters.
    /// </summary>
    public class HexParseException : TIException
    {
        public HexParseException(string msg) : base(msg) { }
    }
}
