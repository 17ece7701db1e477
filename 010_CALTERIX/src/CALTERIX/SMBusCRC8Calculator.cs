using System;
using System.Collections.Generic;

namespace CALTERIX
{
    /// <summary>
    /// Computes the SMBus packet error code: CRC-8 with polynomial x^8 + x^2 + x + 1 (0x07),
    /// initial value 0, no reflection and no final XOR.
    /// </summary>
    public class SMBusCRC8Calculator
    {
        /// <summary>
        /// The CRC of every byte fed so far; starts at 0.
        /// </summary>
        public uint Value { get; private set; }

        /// <summary>
        /// Feeds len bytes of data starting at offset into the running CRC.
        /// </summary>
        public void Crc(IList<byte> data, int offset, int len)
        {
            uint crc = Value;
            for (int i = offset; i < offset + len; i++)
            {
                crc ^= data[i];
                for (int bit = 0; bit < 8; bit++)
                    crc = ((crc & 0x80) != 0) ? ((crc << 1) ^ 0x07) & 0xFF : (crc << 1) & 0xFF;
            }
            Value = crc;
        }
    }
}
