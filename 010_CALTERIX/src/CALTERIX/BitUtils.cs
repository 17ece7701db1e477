/*
 * Reads and writes bit fields in single bytes, integers and byte arrays, converts between byte
 * arrays and numeric types, and parses and formats hex text. Multi-byte arrays are treated as most
 * significant byte first: the From_ methods produce that order, and the To_ methods read it back
 * through Validate_And_Reverse_For_Bitconverter. Bit positions across a whole array use BlockBit
 * numbering, where bit 0 is the lowest bit of the last element. The exceptions are the PMBus block
 * helpers and Extract_Byte with reverse_bytes false, where bit 0 lies in bytes[0]. The encoders
 * turn a value into big-endian bytes, then copy its low bits one at a time into the target range
 * through Extract_From_Block and Insert_Into_Block. Hex text always passes through Normalize_Hex
 * before it is split into byte pairs.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Windows.Forms;
using System.Data;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;
using System.Linq;
using System.Globalization;
using Com.Elbetec;

namespace CALTERIX
{
    /// <summary>
    /// Keeps no static fields, so each call depends only on its arguments, except Random_Block,
    /// which draws from a new random source on each call.
    /// </summary>
    public static class BitUtils
    {
        public static bool Are_Equal(byte[] byte_array1, byte[] byte_array2)
        {
            return TIUtils.Are_Lists_Equal(byte_array1, byte_array2);
        }

        // from byte
        public static byte Hi_Nibble(byte full_byte)
        {
            // Shifting right by four leaves the upper nibble, so 0xA7 gives 0x0A.
            return Convert.ToByte(full_byte >> 4);
        }

        /// <summary>
        /// Masking with 15 keeps the lower nibble, so 0xA7 gives 0x07.
        /// </summary>
        public static byte Lo_Nibble(byte full_byte)
        {
            return Convert.ToByte(full_byte & 15); // 0b00001111
        }

        // for example Extract(183, 5, 3) is 6 because 183 = 10110111
        // and bits 3 through 5 are 110 which result in 6
        public static byte Extract(byte value, int hi_bit_index, int lo_bit_index)
        {
            // The full-width case returns early because clearing from bit 8 would call Gen_Mask(7,
            // 8), which throws since its high index is below its low index.
            if ((hi_bit_index == 7) && (lo_bit_index == 0))
            {
                return value;
            }

            Verify_Byte_Extract_Args(hi_bit_index, lo_bit_index);

            // Shifts the field down to bit 0, then clears everything above its width. For 183, 5,
            // 3 the shift gives 22, and clearing from bit 3 leaves 6.
            return BitUtils.Clear_Upper_Bits_Starting_At(
                Convert.ToByte(value >> lo_bit_index),
                hi_bit_index - lo_bit_index + 1);
        }

        public static bool Extract_Bit(byte value, int bit_index)
        {
            return Is_Bit_Set(value, bit_index);
        }

        /// <summary>
        /// Uses BlockBit numbering, so bit 0 is the lowest bit of the last array element.
        /// </summary>
        public static bool Extract_Bit(byte[] bytes, int bit_index)
        {
            return Is_Bit_Set(bytes, bit_index);
        }

        /// <summary>
        /// The value is first laid out as eight big-endian bytes, so bit 0 here is the least
        /// significant bit of the ulong.
        /// </summary>
        public static bool Extract_Bit(ulong value, int bit_index)
        {
            return Is_Bit_Set(value, bit_index);
        }

        public static bool To_Boolean(byte bit)
        {
            // Strict conversion: 0 and 1 map to false and true, and any other value throws instead
            // of being read as true.
            if (bit == 0)
            {
                return false;
            }
            else if (bit == 1)
            {
                return true;
            }
            else
            {
                throw new System.Exception("expected bit input (0 or 1)");
            }
        }

        public static void Insert(ref byte value, int bit_index, bool bit_value)
        {
            if (bit_index < 0 || bit_index > 7)
            {
                throw new System.Exception("bit index must be between 0 and 7");
            }

            // A single bit is a one-bit field, so Do_Insert gets equal high and low indexes.
            Do_Insert(ref value, Convert.ToByte(bit_value ? 1 : 0), bit_index, bit_index);
        }

        public static void Insert(ref byte value, int hi_bit_index, int lo_bit_index, byte to_add)
        {
            // Writing all eight bits replaces the byte outright and skips the width check below.
            if ((hi_bit_index == 7) && (lo_bit_index == 0))
            {
                value = to_add;
                return;
            }

            Verify_Byte_Extract_Args(hi_bit_index, lo_bit_index);

            // A field of width hi-lo+1 holds values below 2 to that power. A 3-bit field at bits
            // 4..2 accepts 0 to 7 and throws on 8.
            if (to_add >= (int)Math.Pow(2, (hi_bit_index - lo_bit_index + 1)))
            {
                throw new System.Exception("to_add " + to_add + " is too large for the destination");
            }

            Do_Insert(ref value, to_add, hi_bit_index, lo_bit_index);
        }

        public static void Insert_Bit(ref uint value, int bit_index, bool bit_value)
        {
            if (bit_index < 0 || bit_index > 31)
            {
                throw new System.Exception("bit index must be between 0 and 31");
            }

            // Bit 0 is the least significant bit. The OR sets the chosen bit, and the AND with the
            // inverted mask clears it, leaving the other 31 bits unchanged.
            uint bit_to_set = Convert.ToUInt32(Math.Pow(2, bit_index));

            if (bit_value)
            {
                value = value | bit_to_set;
            }
            else
            {
                value = value & ~(bit_to_set);
            }
        }

        public static void Insert_Byte(ref uint value, int hi_bit_index, int lo_bit_index, byte to_add)
        {
            if (hi_bit_index < lo_bit_index)
            {
                throw new System.Exception("hi_bit_index must be > lo_bit_index");
            }

            // Round-trips through a big-endian 4-byte array so the block encoder can write the
            // field. In BlockBit numbering, bit 0 of that array is bit 0 of the integer, so the
            // indexes here are integer bit positions from 0 to 31.
            byte[] bytes = BitUtils.From_UInt32(value);

            // to_add widens to ulong, so this reaches the bit-range Insert that calls
            // Encode_Unsigned_Integer, which throws when to_add does not fit the range.
            BitUtils.Insert(bytes, hi_bit_index, lo_bit_index, to_add);

            // To_UInt32 reads the array back most significant byte first, matching From_UInt32.
            value = To_UInt32(bytes);
        }

        // inserts a block of bytes into another block
        public static void Insert(byte[] to_bytes, int to_start_i, ulong from_uint64)
        {
            // The integer is laid out most significant byte first and copied as whole bytes from
            // byte offset to_start_i, so all of its bytes must fit inside to_bytes.
            Insert(to_bytes, to_start_i, From_UInt64(from_uint64));
        }

        public static void Insert(byte[] to_bytes, int to_start_i, long from_int64)
        {
            Insert(to_bytes, to_start_i, From_Int64(from_int64));
        }

        public static void Insert(byte[] to_bytes, int to_start_i, uint from_uint32)
        {
            Insert(to_bytes, to_start_i, From_UInt32(from_uint32));
        }

        public static void Insert(byte[] to_bytes, int to_start_i, UInt16 from_uint16)
        {
            Insert(to_bytes, to_start_i, From_UInt16(from_uint16));
        }

        public static void Insert(byte[] to_bytes, int to_start_i, Int16 from_int16)
        {
            Insert(to_bytes, to_start_i, From_Int16(from_int16));
        }

        // encodes an unsigned value into the given bit range of a block of bytes
        public static void Insert(byte[] to_bytes, int hi_bit_index, int lo_bit_index, ulong to_add)
        {
            // The indexes use BlockBit numbering across the whole array, and
            // Encode_Unsigned_Integer throws if the value is wider than the range.
            Encode_Unsigned_Integer(to_add, to_bytes, hi_bit_index, lo_bit_index);
        }

        public static void Insert(byte[] to_bytes, int bit_index, bool to_add)
        {
            // bit_index counts across the whole array in BlockBit numbering, not within one byte.
            Insert_Into_Block(to_bytes, bit_index, to_add);
        }

        public static byte Extract(uint from_uint32, int byte_index)
        {
            if (byte_index < 0 || byte_index > 3)
            {
                throw new System.Exception("byte index out of range");
            }
            else
            {
                // Index 0 is the most significant byte because From_UInt32 is big-endian, so
                // 0x12345678 with index 2 gives 0x56.
                return BitUtils.From_UInt32(from_uint32)[Convert.ToInt32(byte_index)];
            }
        }

        public static void Insert(byte[] to_bytes, int to_start_i, byte[] from_bytes)
        {
            // An empty source is a no-op and returns before the range checks, so even an
            // out-of-range start is accepted in that case.
            if (from_bytes.Length == 0)
            {
                return;
            }
            if (to_start_i < 0 || to_start_i >= to_bytes.Length)
            {
                throw new System.Exception("to_start_i is out of range");
            }
            // Rejects a copy that would run past the end, so copying 3 bytes at index 2 of a
            // 4-byte block throws.
            if (to_start_i + from_bytes.Length > to_bytes.Length)
            {
                throw new System.Exception(StringUtils.Format("can not fit {} bytes starting at position {} in {} length block",
                    from_bytes.Length, to_start_i, to_bytes.Length));
            }

            int from_i = 0;
            for (int i = to_start_i; i < (to_start_i + from_bytes.Length); i++)
            {
                to_bytes[i] = from_bytes[from_i++];
            }
        }

        // copies num_bits_to_copy bits from from_bytes to to_bytes, starting
        // at the given high bit indexes and moving down one bit at a time
        public static void Insert(byte[] to_bytes, int to_hi_bit_index, int num_bits_to_copy, byte[] from_bytes, int from_hi_bit_index)
        {
            // Both cursors count down together in BlockBit numbering, one bit per pass. Source
            // bits from from_hi_bit_index downward land from to_hi_bit_index downward, and bits
            // outside that run stay unchanged. This loop performs no range checks of its own.
            int from_i = from_hi_bit_index;
            int to_i = to_hi_bit_index;
            int num_copied = 0;

            // The post-increment compares before counting, so exactly num_bits_to_copy bits are
            // copied, and zero copies none.
            while ((num_copied++) < num_bits_to_copy)
            {
                BitUtils.Insert_Into_Block(to_bytes, to_i--, BitUtils.Extract_From_Block(from_bytes, from_i--));
            }
        }

        // copies num_bits_to_copy bits from from_bytes to to_bytes, starting
        // at the given high bit indexes and moving down one bit at a time
        public static void Insert(byte?[] to_bytes, int to_hi_bit_index, int num_bits_to_copy, byte[] from_bytes, int from_hi_bit_index)
        {
            // Same downward walk as the byte[] overload, writing into nullable destination bytes.
            int from_i = from_hi_bit_index;
            int to_i = to_hi_bit_index;
            int num_copied = 0;

            while ((num_copied++) < num_bits_to_copy)
            {
                BitUtils.Insert_Into_Block(to_bytes, to_i--, BitUtils.Extract_From_Block(from_bytes, from_i--));
            }
        }

        public static byte[] Extract(byte[] bytes, int start_byte_index, int end_byte_index)
        {
            // Both indexes are inclusive, must lie inside the array, and start must not be after
            // end. Extracting 1 to 3 from a 5-byte array returns 3 bytes.
            Verify_Bytes_Extract_Args(bytes.Length, start_byte_index, end_byte_index);

            byte[] return_arr = new byte[end_byte_index - start_byte_index + 1];

            int i = 0;
            for (int extract_i = start_byte_index; extract_i <= end_byte_index; extract_i++)
            {
                return_arr[i++] = bytes[extract_i];
            }

            return return_arr;
        }

        public static byte Extract_Byte(byte[] bytes, int hi_bit_index, int low_bit_index,
            bool reverse_bytes = true)
        {
            // Reads up to eight bits into the low bits of a byte. With reverse_bytes, bit 0 is the
            // lowest bit of the last element; without it, bit 0 is the lowest bit of bytes[0]. An
            // inverted range returns 0 instead of throwing.
            if (hi_bit_index < low_bit_index)
            {
                return 0;
            }
            else if (hi_bit_index == low_bit_index)
            {
                // A single bit is read through Is_Bit_Set, which uses BlockBit numbering.
                return Convert.ToByte(Is_Bit_Set(bytes, low_bit_index) ? 1 : 0);
            }
            else if ((hi_bit_index - low_bit_index) > 7)
            {
                // Ranges wider than eight bits are cut to their lowest eight bits, since the
                // result is one byte, so 15..4 is read as 11..4.
                hi_bit_index = low_bit_index + 7;
            }

            // A range that reaches past the array also returns 0 rather than throwing.
            if ((bytes.Length * 8) < low_bit_index + 1 || (bytes.Length * 8) < hi_bit_index + 1)
            {
                return 0;
            }

            byte result = 0;

            Int32 start_extract_i = Convert.ToInt32(low_bit_index / 8);

            // Works on a copy, so the caller's array is not reordered.
            byte[] use_bytes = new byte[bytes.Length];

            if (reverse_bytes)
            {
                // Reversing puts the last input element at index 0, so element block_i holds bits
                // block_i*8 to block_i*8+7.
                for (int i = 0; i < bytes.Length; i++)
                {
                    use_bytes[bytes.Length - 1 - i] = bytes[i];
                }
            }
            else
            {
                for (int i = 0; i < bytes.Length; i++)
                {
                    use_bytes[i] = bytes[i];
                }
            }

            // Scans from the byte that holds the lowest wanted bit and adds 2^(bit -
            // low_bit_index) for each set bit in range. For input {0xAB, 0xCD} with 11..4, the
            // nibble C of 0xCD becomes the low nibble and the nibble B of 0xAB becomes the high
            // nibble, giving 0xBC.
            for (int block_i = start_extract_i; block_i < use_bytes.Length; block_i++)
            {
                for (int bit_i = 0; bit_i < 8; bit_i++)
                {
                    Int32 hex_bit_index = block_i * 8 + bit_i;
                    if (hex_bit_index >= low_bit_index && hex_bit_index <= hi_bit_index)
                    {
                        if (Is_Bit_Set(use_bytes[block_i], bit_i))
                        {
                            double value_to_add = Math.Pow(2, (hex_bit_index - low_bit_index));
                            result += Convert.ToByte(value_to_add);
                        }
                    }
                }
            }

            return result;
        }

        // high to low bit indecies are passed, but these indecies don't
        // take into account beyond index 64; so this is like a byte
        // extraction but with a 64 bit block that contains only zeroes
        // in the higher indecies
        public static UInt64 Extract_Uint64(byte[] bytes, int hi_bit_index, int low_bit_index,
            bool reverse_bytes = true)
        {
            // A null array counts as zero bits, so any index then fails the range checks below
            // instead of the copy dereferencing null.
            int total_number_of_bits = bytes != null ? bytes.Length * 8 : 0;

            if (low_bit_index < 0)
            {
                throw new Exception("low_bit_index must be >= zero");
            }

            if (hi_bit_index < 0)
            {
                throw new System.Exception("hi_bit_index must be >= zero");
            }

            if (low_bit_index > hi_bit_index)
            {
                throw new System.Exception("low_bit_index must be <= hi_bit_index");
            }

            if (low_bit_index >= total_number_of_bits)
            {
                throw new System.Exception("low_bit_index is out of range");
            }

            if (hi_bit_index >= total_number_of_bits)
            {
                throw new System.Exception("hi_bit_index is out of range");
            }

            byte[] use_bytes = new byte[bytes.Length];

            // Same ordering as Extract_Byte: reversed input puts bit 0 at the lowest bit of the
            // last element.
            if (reverse_bytes)
            {
                for (int i = 0; i < (bytes.Length); i++)
                {
                    use_bytes[(bytes.Length - 1) - i] = bytes[i];
                }
            }
            else
            {
                for (int i = 0; i < (bytes.Length); i++)
                {
                    use_bytes[i] = bytes[i];
                }
            }

            ulong result = 0;

            int result_bit_index = 0;

            // Each source bit i moves to result bit i - low_bit_index, so the field is
            // right-aligned. Bits 11..4 of {0xAB, 0xCD} give 0xBC.
            for (int i = low_bit_index; i <= hi_bit_index; i++)
            {
                int byte_index = Convert.ToInt32(i / 8);
                int bit_index = Convert.ToInt32(i % 8);

                if (byte_index >= use_bytes.Length)
                {
                    break;
                }

                bool extracted_bit = Is_Bit_Set(use_bytes[byte_index], bit_index);

                ulong set_mask = Convert.ToUInt64(1UL << result_bit_index);
                ulong unset_mask = ~(set_mask);

                if (extracted_bit)
                {
                    result |= set_mask;
                }
                else
                {
                    result &= unset_mask;
                }

                result_bit_index++;
            }

            return result;
        }

        public static byte Extract_Byte_From_PMBusBlock(byte[] bytes, int hi_bit_index, int low_bit_index)
        {
            // Reads without reversal, so bit 0 is the lowest bit of bytes[0] and bit 8 is the
            // lowest bit of bytes[1].
            return Extract_Byte(bytes, hi_bit_index, low_bit_index, reverse_bytes: false);
        }

        public static byte Extract_Byte_From_PMBusWord(byte[] bytes, int hi_bit_index, int low_bit_index)
        {
            // Reads with reversal, so bit 0 is the lowest bit of the last element.
            return Extract_Byte(bytes, hi_bit_index, low_bit_index, reverse_bytes: true);
        }

        public static void Insert_Byte_Into_PMBusBlock(byte[] bytes, int hi_bit_index, int lo_bit_index, byte value)
        {
            // Writes into an array laid out as Extract_Byte_From_PMBusBlock reads it, with bit 0
            // in bytes[0]. A null or empty array is left as it is, and the range must not pass the
            // last bit.
            if (bytes == null || bytes.Length == 0) { return; }
            if (hi_bit_index < lo_bit_index)
            {
                throw new Exception("hi_bit_index must be > lo_bit_index");
            }

            int block_end_bit_index = (bytes.Length * 8) - 1;
            if (hi_bit_index > block_end_bit_index)
            {
                throw new Exception("hi_bit_index must be <= " + block_end_bit_index);
            }

            // Bits of value above the field width are dropped, so 0x1F written into a 3-bit field
            // writes 0x07.
            value = Convert.ToByte(value & (int)(Math.Pow(2, (hi_bit_index - lo_bit_index + 1)) - 1));

            int low_byte_index = Convert.ToInt32(lo_bit_index / 8);
            int hi_byte_index = Convert.ToInt32(hi_bit_index / 8);

            // A field inside one byte is written there directly with byte-relative indexes, so
            // bits 12..10 become bits 4..2 of bytes[1].
            if (low_byte_index == hi_byte_index)
            {
                if (low_byte_index < bytes.Length)
                {
                    int block_start_bit_index = low_byte_index * 8;

                    byte block_hi_bit_index = Convert.ToByte(hi_bit_index - block_start_bit_index);
                    byte block_lo_bit_index = Convert.ToByte(lo_bit_index - block_start_bit_index);

                    Insert(ref bytes[low_byte_index], block_hi_bit_index, block_lo_bit_index, value);

                    return;
                }
            }

            // Otherwise the field straddles two bytes. Its low part fills from lo_bit_index to the
            // top of the low byte, and the rest fills the bottom of the high byte. For lo 6, hi 9
            // and value 11, bits 7..6 of bytes[0] get 11 & 3 = 3, and bits 1..0 of bytes[1] get 11
            // >> 2 = 2. Only bytes[low_byte_index] and bytes[hi_byte_index] are written.
            int lo_byte_index_start_bit = low_byte_index * 8;
            int lo_byte_index_end_bit = lo_byte_index_start_bit + 7;

            // insert into the low byte
            byte low_mask = Convert.ToByte(Math.Pow(2, ((lo_byte_index_end_bit - lo_bit_index) + 1)) - 1);
            byte bits_to_add_to_lo_byte = Convert.ToByte(value & low_mask);
            Insert(ref bytes[low_byte_index], 7, lo_bit_index - lo_byte_index_start_bit, bits_to_add_to_lo_byte);

            // insert into the high byte
            int hi_byte_index_start_bit = hi_byte_index * 8;
            byte hi_mask = Convert.ToByte(Math.Pow(2, ((hi_bit_index - hi_byte_index_start_bit) + 1)) - 1);
            byte bits_to_add_to_hi_byte = Convert.ToByte((value >> (lo_byte_index_end_bit - lo_bit_index + 1)) & hi_mask);
            Insert(ref bytes[hi_byte_index], hi_bit_index - hi_byte_index_start_bit, 0, bits_to_add_to_hi_byte);
        }

        // parameterized extract
        public static byte Extract_Byte(ulong the_value, int hi_bit_index, int low_bit_index)
        {
            // The value is split big-endian and read back reversed, so the indexes are plain bit
            // positions of the ulong. 0xABCD with 11..4 gives 0xBC.
            return Extract_Byte(From_UInt64(the_value), hi_bit_index, low_bit_index);
        }

        public static byte Clear_Upper_Bits_Starting_At(byte value, int starting_index)
        {
            // Keeps only the bits below starting_index, so 22 with 3 keeps bits 2..0 and gives 6.
            return Convert.ToByte(value & ~Gen_Mask(7, starting_index));
        }

        public static byte Gen_Mask(int hi_bit_index, int lo_bit_index)
        {
            if (hi_bit_index < lo_bit_index)
            {
                throw new System.Exception("hi_bit_index must be > lo_bit_index");
            }

            // Builds a run of width ones and shifts it up to lo_bit_index, so Gen_Mask(5, 3) is 7
            // << 3 = 56. The byte cast drops any bits above 7.
            return (byte)((byte)(Math.Pow(2, (hi_bit_index - lo_bit_index + 1)) - 1) << lo_bit_index);
        }

        public static byte Gen_Mask(int bit_index)
        {
            return Gen_Mask(bit_index, bit_index);
        }

        public static double Decode_Q(int exponent_q, ulong value)
        {
            // Treats value as fixed point with exponent_q fraction bits, so 384 with 8 gives 1.5.
            return value / (Math.Pow(2, exponent_q));
        }

        // decodes a two's complement value held in a bit range of a single byte
        public static int Decode_Twos_Compliment(byte full_byte, int hi_bit_index, int lo_bit_index)
        {
            // a full byte is a plain signed byte
            if (hi_bit_index == 7 && lo_bit_index == 0)
            {
                // The cast reinterprets the top bit as the sign, so 0xFF gives -1.
                return (sbyte)full_byte;
            }
            else
            {
                // extract the bits as an unsigned number first
                SByte result = Convert.ToSByte(BitUtils.Extract(full_byte, hi_bit_index, lo_bit_index));

                int num_bits = hi_bit_index - lo_bit_index + 1;

                // if the hi bit is clear, them it's considered a positive value
                if (((result & BitUtils.Gen_Mask(num_bits - 1, num_bits - 1)) == 0))
                {
                    return result;
                }
                else // the bit is set, so extend the sign through the upper bits
                {
                    // Setting every bit from num_bits up to 7 sign-extends the field. Bits 4..3 of
                    // 0x18 are 11, and 3 | 0xFC read as an SByte is -1.
                    return (SByte)(result | Gen_Mask(7, num_bits));
                }
            }
        }

        // only works with up to 64 bits
        public static long Decode_Twos_Compliment(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            // Fields of up to 64 bits are accepted, and the range must also lie inside the block.
            BitUtils.Verify_Block_Bit_Indecies(bytes, 64, hi_bit_index, lo_bit_index);

            // process the 2 compliment bits
            int num_bits = (hi_bit_index - lo_bit_index) + 1;

            long sum = 0;
            // Adds the weights of all bits below the sign bit, then subtracts the sign weight when
            // the sign bit is set. For 1101 this gives 5 - 8 = -3.
            for (int i = hi_bit_index - 1; i >= lo_bit_index; i--)
            {
                if (BitUtils.Extract_From_Block(bytes, i) == 1)
                {
                    int bit_offset = i - lo_bit_index;
                    // Each bit weight is cast to long, so every weight of a 64-bit field fits.
                    sum += ((bit_offset == 0) ? 1 : (long)Math.Pow(2, bit_offset));
                }
            }
            if (BitUtils.Extract_From_Block(bytes, hi_bit_index) == 1)
            {
                return sum - (long)(Math.Pow(2, num_bits - 1));
            }
            else
            {
                return sum;
            }
        }

        // note that you have to know the number of bits to encode
        // the value in advance
        public static void Encode_Twos_Compliment(int value, byte[] to_bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(to_bytes, hi_bit_index, lo_bit_index);

            int num_bits = (hi_bit_index - lo_bit_index) + 1;

            // Only values from -2^(n-1) to 2^(n-1)-1 are written, so a 4-bit field takes -8 to 7.
            // A field of fewer than two bits rejects every value.
            if (!Can_Encode_Twos_Compliment(value, num_bits))
            {
                throw new System.Exception(StringUtils.Format("value {} can not be fit in {} bits", value, num_bits));
            }

            // regular signed int encoding will not preserve the scheme we need
            // that allows the arbitrary number of bits to be specified and have us
            // do the right thing here
            byte[] to_bytes_big_enough =
                BitUtils.Reverse(BitConverter.GetBytes(value));

            // The int is laid out big-endian in four bytes, and its low num_bits bits are copied
            // into hi..lo. Negative ints already carry the right low bits: -3 in 4 bits copies
            // 1101 from 0xFFFFFFFD.
            BitUtils.Insert(to_bytes, hi_bit_index, num_bits,
                to_bytes_big_enough, Convert.ToInt32(num_bits - 1));
        }

        public static void Encode_Twos_Compliment(int value, ref byte to_byte, int hi_bit_index, int lo_bit_index)
        {
            // Wraps the single byte in a one-element array so the block encoder can write it, then
            // copies the result back. The indexes must stay within 0..7.
            byte[] to_bytes = new byte[] { to_byte };

            Encode_Twos_Compliment(value, to_bytes, hi_bit_index, lo_bit_index);

            to_byte = to_bytes[0];
        }

        public static bool Can_Encode_Twos_Compliment(int value, int hi_bit_index, int lo_bit_index)
        {
            return Can_Encode_Twos_Compliment(value, hi_bit_index - lo_bit_index + 1);
        }

        public static bool Can_Encode_Twos_Compliment(int value, int num_bits)
        {
            // Fields under two bits are refused for every value, zero included.
            if (num_bits < 2)
            {
                return false;
            }

            if (value > 0)
            {
                return value <= Max_Twos_Compliment(num_bits);
            }
            else if (value < 0)
            {
                return value >= Min_Twos_Compliment(num_bits);
            }

            // Zero fits any field of two or more bits.
            return true;
        }

        public static int Max_Twos_Compliment(int num_bits)
        {
            // Computes 2^(n-1) - 1, which is 7 for 4 bits and 127 for 8 bits.
            return Convert.ToInt32(Math.Pow(2, num_bits - 1)) - 1;
        }

        public static int Min_Twos_Compliment(int num_bits)
        {
            // Computes -2^(n-1), which is -8 for 4 bits.
            return Convert.ToInt32(Math.Pow(2, num_bits - 1)) * -1;
        }

        public static UInt64 Max_Unsigned_Integer(int num_bits)
        {
            // For 64 bits the double 2^64 - 1 rounds to 2^64, which is not below ulong.MaxValue.
            // The constant is therefore returned instead of passing an out-of-range double to
            // Convert.ToUInt64, which would throw.
            if (Math.Pow(2, num_bits) - 1 >= ulong.MaxValue)
            {
                return ulong.MaxValue;
            }
            else
            {
                return Convert.ToUInt64(Math.Pow(2, num_bits) - 1);
            }
        }

        public static int Num_Bytes_Needed_For_UInt(UInt64 uint64)
        {
            // The number of bits needed is log2(v + 1); it is divided by 8 and rounded up. 255
            // needs 1 byte, 256 needs 2, and 0 needs 0.
            return Convert.ToInt32(Math.Ceiling((Math.Log(uint64 + 1, 2) / 8d)));
        }

        public static UInt64 Decode_Unsigned_Integer(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            // Only the block bounds are checked here; the To_UIntN callers add a width limit.
            BitUtils.Verify_Block_Bit_Indecies(bytes, hi_bit_index, lo_bit_index);

            UInt64 sum = 0;
            // Adds 2^(i - lo) for each set bit, so bits 6..4 holding 101 return 5.
            for (int i = hi_bit_index; i >= lo_bit_index; i--)
            {
                if (BitUtils.Extract_From_Block(bytes, i) == 1)
                {
                    int bit_offset = i - lo_bit_index;
                    sum += ((bit_offset == 0) ? 1 : (UInt64)Math.Pow(2, bit_offset));
                }
            }

            return sum;
        }

        public static void Encode_Unsigned_Integer(UInt64 value, byte[] to_bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(to_bytes, hi_bit_index, lo_bit_index);

            int num_bits = (hi_bit_index - lo_bit_index) + 1;

            // Rejects values wider than the field before copying, so the copy below cannot lose
            // set bits.
            if (value > Max_Unsigned_Integer(num_bits))
            {
                throw new System.Exception(StringUtils.Format("value {} can not be fit in {} bits", value, num_bits));
            }

            // regular int encoding will not preserve the scheme we need
            // that allows the universal and arbitrary encoding algorithms to work
            byte[] to_bytes_big_enough = BitUtils.Reverse(BitConverter.GetBytes(value));
            // Copies bits num_bits-1..0 of the big-endian 8-byte form into hi..lo. Encoding 5 into
            // bits 6..4 writes 101 there and leaves every other bit of to_bytes as it was.
            BitUtils.Insert(to_bytes, hi_bit_index, num_bits, to_bytes_big_enough, num_bits - 1);
        }

        public static void Encode_Unsigned_Integer(UInt64 value, byte?[] to_bytes, int hi_bit_index, int lo_bit_index)
        {
            // Same as the byte[] overload, with nullable destination bytes; the range check needs
            // only the length.
            BitUtils.Verify_Block_Bit_Indecies(to_bytes.Length, hi_bit_index, lo_bit_index);

            int num_bits = (hi_bit_index - lo_bit_index) + 1;

            if (value > Max_Unsigned_Integer(num_bits))
            {
                throw new System.Exception(StringUtils.Format("value {} can not be fit in {} bits", value, num_bits));
            }

            // regular int encoding will not preserve the scheme we need
            // that allows the universal and arbitrary encoding algorithms to work
            byte[] to_bytes_big_enough = BitUtils.Reverse(BitConverter.GetBytes(value));
            BitUtils.Insert(to_bytes, hi_bit_index, num_bits, to_bytes_big_enough, num_bits - 1);
        }

        /// <summary>
        /// Reads bits hi..lo as a sign bit plus a magnitude. The top bit of the field only decides
        /// the sign, and the bits below give the size, so bits 3..0 holding 1011 return -3.
        /// </summary>
        public static long Decode_Signed_Integer(ulong value, int hi_bit_index, int lo_bit_index)
        {
            // the input should be cast as a signed integer, but don't do that here so
            // that 64 bits are available
            byte[] value_bytes = BitUtils.From_UInt64(value);

            BitUtils.Verify_Block_Bit_Indecies(value_bytes, hi_bit_index, lo_bit_index);

            UInt64 sum = 0;
            byte sign_bit = Extract_From_Block(value_bytes, hi_bit_index);

            for (int i = hi_bit_index - 1; i >= lo_bit_index; i--)
            {
                if (BitUtils.Extract_From_Block(value_bytes, i) == 1)
                {
                    UInt64 bit_offset = (UInt64)(i - lo_bit_index);
                    sum += ((bit_offset == 0) ? 1 : (UInt64)Math.Pow(2, bit_offset));
                }
            }

            // The magnitude has at most 63 bits, so the long cast keeps its value.
            long result = (long)sum;

            // a set sign bit negates the magnitude
            if (sign_bit > 0)
            {
                result = -result;
            }

            return result;
        }

        // bytes start from hi_bit_index
        public static byte Extract_From_Block(byte[] bytes, int bit_index)
        {
            // BlockBit maps the array-wide index to an element and a bit within it. The masked bit
            // is shifted down, so 0 or 1 comes back.
            BlockBit bb = new BlockBit(bytes.Length, bit_index);
            return Convert.ToByte((bytes[bb.Block] & Gen_Mask(bb.Bit)) >> bb.Bit);
        }

        public static void Insert_Into_Block(byte[] bytes, int bit_index, byte bit)
        {
            // Any value above 1 throws before the bit position is worked out.
            if (bit > 1)
            {
                throw new Exception("must pass 0 or 1");
            }
            BlockBit bb = new BlockBit(bytes.Length, bit_index);
            Do_Insert(ref bytes[bb.Block], bit, bb.Bit, bb.Bit);
        }

        public static void Insert_Into_Block(byte?[] bytes, int bit_index, byte bit)
        {
            if (bit > 1)
            {
                throw new Exception("must pass 0 or 1");
            }
            BlockBit bb = new BlockBit(bytes.Length, bit_index);
            Do_Insert(ref bytes[bb.Block], bit, bb.Bit, bb.Bit);
        }

        public static void Insert_Into_Block(byte[] bytes, int bit_index, bool bit)
        {
            Byte byte_bit = bit ? (byte)1 : (byte)0;
            BitUtils.Insert_Into_Block(bytes, bit_index, byte_bit);
        }

        public static void Insert_Into_Block(byte[] bytes, int byte_index, int bit_index, bool bit)
        {
            // Here byte_index picks the element directly and bit_index counts from 0 to 7 within
            // it, unlike the array-wide numbering of the other overloads.
            BitUtils.Insert(ref bytes[byte_index], bit_index, bit);
        }

        // tries to parse a RAW string of hex, like 'abdDFe' or 'AD' and returns bytes
        // in the same sequence that they appear
        public static byte[] Parse_Hex_Bytes(string hex, bool empty_ok, bool null_on_error)
        {
            try
            {
                // Normalizes with pairing on, so an odd digit count gets a leading 0 and ABC reads
                // as 0A BC. Every two word characters then form one byte, so '0x1A 2b' gives 0x1A,
                // 0x2B.
                hex = Normalize_Hex(hex, true, empty_ok);

                List<byte> bytes = new List<byte>();
                // ?? pairs pass normalization but do not match this pattern, so they add no byte
                // here; Parse_Nullable_Hex_Bytes maps them to null.
                foreach (Match m in Regex.Matches(hex, "\\w{2}"))
                {
                    bytes.Add(byte.Parse(m.Value, System.Globalization.NumberStyles.HexNumber));
                }
                return bytes.ToArray();
            }
            catch(Exception ex)
            {
                // Any failure becomes null when null_on_error is set, including a null input,
                // which Regex.Replace rejects with ArgumentNullException; otherwise the exception
                // is rethrown.
                if (null_on_error)
                {
                    return null;
                }
                else
                {
                    throw ex;
                }
            }
        }

        // tries to parse a RAW string of hex, like 'abdDFe' or 'AD' and returns bytes
        // in the same sequence that they appear
        public static Nullable<byte>[] Parse_Nullable_Hex_Bytes(string hex, bool empty_ok, bool null_on_error)
        {
            try
            {
                hex = Normalize_Hex(hex, true, empty_ok);

                List<byte?> bytes = new List<byte?>();
                // Each match is either ?? or two word characters, so '1A??FF' gives 0x1A, null,
                // 0xFF.
                foreach (Match m in Regex.Matches(hex, "(\\?{2})|(\\w{2})"))
                {
                    if (m.Value == "??")
                    {
                        bytes.Add(null);
                    }
                    else
                    {
                        bytes.Add(byte.Parse(m.Value, System.Globalization.NumberStyles.HexNumber));
                    }
                }
                return bytes.ToArray();
            }
            catch(Exception ex)
            {
                if (null_on_error)
                {
                    return null;
                }
                else
                {
                    throw ex;
                }
            }
        }

        // returns empty string for empty input when empty_ok is set
        public static string Normalize_Hex(string hex, bool pair, bool empty_ok)
        {
            // The steps run in order: trim, drop 0x or x markers, drop one trailing h, then drop
            // spaces, dashes, dots and commas. '0x1A-2B h' becomes '1A2B'.
            string working_hex = hex;

            // remove spaces at front and end
            working_hex = Regex.Replace(working_hex, @"^\s*(.+?)\s*$", "$1");

            // remove hex prefixies
            working_hex = Regex.Replace(working_hex, "0?[Xx]", "");

            // remove suffixies
            working_hex = Regex.Replace(working_hex, @"\s*[hH]$", "");

            // remove space(s) in between every word. just remove all spaces
            working_hex = Regex.Replace(working_hex, @"[\s\-\.,]+", "");


            // '<empty>', the text Format_Hex returns for an empty array, also counts as empty.
            // That output therefore parses back to an empty result when empty_ok is set.
            if (working_hex == "" || working_hex == "<empty>")
            {
                if (empty_ok)
                {
                    return "";
                }
                else
                {
                    throw new HexParseException("empty hex string");
                }
            }

            // any of the characters in the group indicate an error unless all of them pass
            if (!Regex.IsMatch(working_hex, "^[\\?a-fA-F0-9]+$"))
            {
                throw new HexParseException("non-hex characters found in '" + hex + "'");
            }

            // With pair set, an odd count is padded at the front, which keeps the value, so 'ABC'
            // becomes '0ABC'.
            if ((pair == true) && ((working_hex.Length % 2) != 0))
            {
                working_hex = "0" + working_hex;
            }

            return working_hex;
        }

        public static string Normalize_Hex(string hex)
        {
            // The single-argument form neither pads nor allows empty input.
            return Normalize_Hex(hex, false, false);
        }

        public static byte Parse_Hex_Byte(string hex)
        {
            byte[] bytes = BitUtils.Parse_Hex_Bytes(hex, false, false);
            // Anything other than exactly one parsed byte throws; '0x012' pads to 0012 and gives
            // two bytes, so it fails.
            if (bytes.Length == 1)
            {
                return bytes[0];
            }
            else
            {
                throw new HexParseException("too many bytes specified; only looking for one");
            }
        }

        public static byte Parse_Binary_Byte(string binary_string)
        {
            // Every b is removed, so '0b1010' becomes '01010' and parses in base 2 as 10. A value
            // above eight bits makes Convert.ToByte throw OverflowException.
            binary_string = Regex.Replace(binary_string, "b", "");
            return Convert.ToByte(binary_string, 2);
        }

        public static byte To_Byte(string hex)
        {
            return Parse_Hex_Byte(hex);
        }

        public static string Format_Binary(UInt64 encoded, int num_bits)
        {
            TIBitArray bit_array = new TIBitArray(num_bits, encoded);

            return bit_array.ToString();
        }

        public static string Format_Binary(byte encoded)
        {
            TIBitArray bit_array = new TIBitArray(8, encoded);
            return bit_array.ToString();
        }

        public static string Format_Binary(byte encoded, byte mask, string break_at_4 = "")
        {
            TIBitArray bits_high_to_low = new TIBitArray(8, encoded);

            if (bits_high_to_low == null)
            {
                return "";
            }

            TIBitArray masks_high_to_low = new TIBitArray(8, mask);

            StringBuilder sb = new StringBuilder();

            // Walks positions from Length-1 down to 0. A position whose mask bit is false prints
            // x, and break_at_4 is inserted just before position 3.
            for (int i = bits_high_to_low.Length - 1; i >= 0; i--)
            {
                if (i == 3) { sb.Append(break_at_4); }
                if (masks_high_to_low != null && masks_high_to_low[i] == false)
                {
                    sb.Append("x");
                }
                else
                {
                    sb.Append(bits_high_to_low[i] ? "1" : "0");
                }
            }

            return sb.ToString();
        }

        public static string Format_Hex(HexFormat format, params byte[] bytes)
        {
            // A null or empty array prints as '<empty>', which Normalize_Hex accepts back as
            // empty.
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            return Format_Hex(format, bytes.Length, bytes);
        }

        public static string Format_Hex(HexFormat format, params byte?[] bytes)
        {
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            return Format_Hex(format, bytes.Length, bytes);
        }

        public static string Format_Hex(HexFormat format, int length, params byte[] bytes)
        {
            // length selects indexes 0 to length-1.
            return Format_Hex(format, 0, length - 1, bytes);
        }

        public static string Format_Hex(HexFormat format, int length, params byte?[] bytes)
        {
            return Format_Hex(format, 0, length - 1, bytes);
        }

        public static string Format_Hex(HexFormat format, int start_i, int end_i, params byte[] bytes)
        {
            // Writes bytes start_i through end_i inclusive in the chosen style. CoderUpper gives
            // 0x1A2B, DashUpper gives 1A-2B, CoderDashUpper gives 0x1A-0x2B,
            // CoderUpperCommaSeparatedList gives 0x1A,0x2B, and MultiLine puts each byte on its
            // own line after its index. end_i must be below bytes.Length, because the loop indexes
            // bytes directly.
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            TIStringBuilder sb = new TIStringBuilder();

            // CoderUpper adds one 0x before all of the digits, not one per byte.
            if (format == HexFormat.CoderUpper) { sb.Append("0x"); }

            int num_digits_for_line_numbering = 0;
            if (format == HexFormat.MultiLine)
            {
                // The width of the index column comes from the last index. end_i 255 gives 3
                // digits. An end_i of 0 is counted as 1, so it gives 1 digit.
                num_digits_for_line_numbering = 1 + Convert.ToInt32(Math.Floor(Math.Log10(Math.Max(end_i, 1))));
            }

            for (int i = start_i; i <= end_i; i++)
            {
                if (format == HexFormat.MultiLine)
                {
                    // The index pattern is built from the computed width, for example '{,3} ' when
                    // end_i is 255, and is passed to TIStringBuilder.Append with i.
                    sb.Append("{,"+num_digits_for_line_numbering+"} ", i);
                }

                if (format == HexFormat.CoderDashUpper ||
                    format == HexFormat.CoderUpperCommaSeparatedList) { sb.Append("0x"); }

                if (format == HexFormat.ASCIIDump)
                {
                    // ASCIIDump prints one character per byte, with no separators.
                    sb.Append(ASCII_Dump(bytes[i]));
                }
                else
                {
                    sb.Append(bytes[i].ToString("X2"));
                }

                if (format == HexFormat.DashUpper || format == HexFormat.CoderDashUpper)
                {
                    // Separators go only between bytes, never after the last one; the newlines
                    // below follow the same rule.
                    if (i != end_i) { sb.Append("-"); }
                }

                if (format == HexFormat.CoderUpperCommaSeparatedList)
                {
                    if (i != end_i) { sb.Append(","); }
                }

                if (format == HexFormat.MultiLine)
                {
                    if (i != end_i) { sb.Append(Environment.NewLine); }
                }
            }

            return sb.ToString();
        }

        public static string Format_Hex(HexFormat format, int start_i, int end_i, params byte?[] bytes)
        {
            // Same as the byte[] overload, except that null entries print as ??, or as - under
            // ASCIIDump; ?? is the form Parse_Nullable_Hex_Bytes reads back.
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            TIStringBuilder sb = new TIStringBuilder();

            if (format == HexFormat.CoderUpper) { sb.Append("0x"); }

            int num_digits_for_line_numbering = 0;
            if (format == HexFormat.MultiLine)
            {
                num_digits_for_line_numbering = 1 + Convert.ToInt32(Math.Floor(Math.Log10(Math.Max(end_i, 1))));
            }

            for (int i = start_i; i <= end_i; i++)
            {
                if (format == HexFormat.MultiLine)
                {
                    sb.Append("{," + num_digits_for_line_numbering + "} ", i);
                }

                if (format == HexFormat.CoderDashUpper) { sb.Append("0x"); }

                if (format == HexFormat.ASCIIDump)
                {
                    sb.Append(ASCII_Dump(bytes[i]));
                }
                else
                {
                    if (bytes[i] == null)
                    {
                        sb.Append("??");
                    }
                    else
                    {
                        sb.Append(bytes[i].Value.ToString("X2"));
                    }
                }

                if (format == HexFormat.DashUpper || format == HexFormat.CoderDashUpper)
                {
                    if (i != end_i) { sb.Append("-"); }
                }

                if (format == HexFormat.MultiLine)
                {
                    if (i != end_i) { sb.Append(Environment.NewLine); }
                }
            }

            return sb.ToString();
        }

        public static string Format_Hex(params byte[] bytes)
        {
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            // Defaults to CoderUpper, so {0x12, 0xAB} prints as 0x12AB.
            return Format_Hex(HexFormat.CoderUpper, bytes);
        }

        public static string Format_Hex(params byte?[] bytes)
        {
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            return Format_Hex(HexFormat.CoderUpper, bytes);
        }

        public static string Format_Hex(int length, params byte[] bytes)
        {
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            return Format_Hex(HexFormat.CoderUpper, length, bytes);
        }

        public static string Format_Hex(int start_i, int end_i, params byte[] bytes)
        {
            if (bytes == null || bytes.Length == 0) { return "<empty>"; }

            return Format_Hex(HexFormat.CoderUpper, start_i, end_i, bytes);
        }

        // converts the bytes param into a ulong by assuming that the
        // higher order (which you can think of right-most) bits are to the
        // right hand side of the original string representation of an <hex value>
        public static UInt64 To_UInt64(params byte[] bytes)
        {
            // Reads bytes most significant first and pads missing leading bytes with zeros, so
            // {0x12, 0x34} gives 0x1234. A null or empty array gives 0, and more than 8 bytes
            // throws.
            byte[] available_bytes = Validate_And_Reverse_For_Bitconverter(8, bytes);

            if (available_bytes == null)
            {
                return 0;
            }

            return BitConverter.ToUInt64(available_bytes, 0);
        }

        public static UInt64 To_UInt64(string hex)
        {
            // Parsing rejects empty text and rethrows on bad input, because null_on_error is off.
            return To_UInt64(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static UInt64 To_UInt64(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            // The width is capped at 64 bits, and the range must fit the block.
            BitUtils.Verify_Block_Bit_Indecies(bytes, 64, hi_bit_index, lo_bit_index);

            return BitUtils.Decode_Unsigned_Integer(bytes, hi_bit_index, lo_bit_index);
        }

        public static UInt32 To_UInt32(params byte[] bytes)
        {
            byte[] available_bytes = Validate_And_Reverse_For_Bitconverter(4, bytes);

            if (available_bytes == null) { return 0; }

            return BitConverter.ToUInt32(available_bytes, 0);
        }

        public static UInt32 To_UInt32(byte[] bytes, int start_i)
        {
            // Reads the four bytes from start_i to start_i+3 most significant first; all four must
            // lie inside the array.
            return BitUtils.To_UInt32(BitUtils.Extract(bytes, start_i, start_i + 3));
        }

        public static UInt32 To_UInt32(string hex)
        {
            return To_UInt32(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static UInt32 To_UInt32(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(bytes, 32, hi_bit_index, lo_bit_index);

            // The cast is exact because the width was capped at 32 bits.
            return (UInt32)BitUtils.Decode_Unsigned_Integer(bytes, hi_bit_index, lo_bit_index);
        }

        public static UInt16 To_UInt16(params byte[] bytes)
        {
            byte[] available_bytes = Validate_And_Reverse_For_Bitconverter(2, bytes);

            if (available_bytes == null) { return 0; }

            return BitConverter.ToUInt16(available_bytes, 0);
        }

        public static UInt16 To_UInt16(byte[] bytes, int start_i)
        {
            return BitUtils.To_UInt16(BitUtils.Extract(bytes, start_i, start_i + 1));
        }

        public static UInt16 To_UInt16(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(bytes, 16, hi_bit_index, lo_bit_index);

            return (UInt16)BitUtils.Decode_Unsigned_Integer(bytes, hi_bit_index, lo_bit_index);
        }

        public static UInt16 To_UInt16(byte hi_byte, byte lo_byte)
        {
            // The pair is built low byte first for BitConverter on a little-endian host, so 0x12,
            // 0x34 gives 0x1234.
            return BitConverter.ToUInt16(new byte[] { lo_byte, hi_byte }, 0);
        }

        public static UInt16 To_UInt16(string hex)
        {
            return To_UInt16(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static byte To_UInt8(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(bytes, 8, hi_bit_index, lo_bit_index);

            return (byte)BitUtils.Decode_Unsigned_Integer(bytes, hi_bit_index, lo_bit_index);
        }

        public static SByte To_Int8(byte a_byte)
        {
            return (SByte)a_byte;
        }

        public static SByte To_Int8(byte[] hi_lo_bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(hi_lo_bytes, 8, hi_bit_index, lo_bit_index);

            // The cap of 8 bits keeps the decoded value within SByte range.
            return (SByte)BitUtils.Decode_Twos_Compliment(hi_lo_bytes, hi_bit_index, lo_bit_index);
        }

        public static Int16 To_Int16(byte hi_byte, byte lo_byte)
        {
            // Bytes are passed high first, so 0xFF, 0xFE gives -2.
            return BitConverter.ToInt16(new byte[] { lo_byte, hi_byte }, 0);
        }

        public static Int16 To_Int16(byte[] hi_lo_bytes)
        {
            // Only the first two elements are read.
            return BitUtils.To_Int16(hi_lo_bytes[0], hi_lo_bytes[1]);
        }

        public static Int16 To_Int16(byte[] hi_lo_bytes, int start_i)
        {
            return BitUtils.To_Int16(hi_lo_bytes[start_i], hi_lo_bytes[start_i + 1]);
        }

        public static Int16 To_Int16(byte[] hi_lo_bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(hi_lo_bytes, 16, hi_bit_index, lo_bit_index);

            return (Int16)BitUtils.Decode_Twos_Compliment(hi_lo_bytes, hi_bit_index, lo_bit_index);
        }

        public static Int16 To_Int16(string hex)
        {
            return To_Int16(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static byte From_Int8(sbyte value)
        {
            return (byte)value;
        }

        public static byte[] From_Int16(Int16 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            // Swaps to most significant byte first, so 0x1234 gives {0x12, 0x34}.
            return new byte[] { bytes[1], bytes[0] };
        }

        public static byte[] From_UInt16(UInt16 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            return new byte[] { bytes[1], bytes[0] };
        }

        public static byte[] From_UInt24(UInt32 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            // Keeps the low three bytes, most significant first, and drops the top byte, so
            // 0x12345678 gives {0x34, 0x56, 0x78}.
            return new byte[] { bytes[2], bytes[1], bytes[0] };
        }

        public static byte[] From_Int32(Int32 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            return new byte[] { bytes[3], bytes[2], bytes[1], bytes[0] };
        }

        public static byte[] From_UInt32(UInt32 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            return new byte[] { bytes[3], bytes[2], bytes[1], bytes[0] };
        }

        public static byte[] From_Int64(Int64 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            return new byte[] { bytes[7], bytes[6], bytes[5], bytes[4], bytes[3], bytes[2], bytes[1], bytes[0] };
        }

        public static byte[] From_UInt64(UInt64 value)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            return new byte[] { bytes[7], bytes[6], bytes[5], bytes[4], bytes[3], bytes[2], bytes[1], bytes[0] };
        }

        public static Int32 To_Int32(string hex)
        {
            return To_Int32(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static Int32 To_Int32(byte[] hi_lo_bytes)
        {
            // Short arrays are padded with leading zeros, so {0xFF} gives 255 rather than -1. A
            // null or empty array makes the helper return null, which BitConverter rejects with
            // ArgumentNullException.
            return BitConverter.ToInt32(Validate_And_Reverse_For_Bitconverter(4, hi_lo_bytes), 0);
        }

        public static Int32 To_Int32(byte[] hi_lo_bytes, int start_i)
        {
            return BitUtils.To_Int32(BitUtils.Extract(hi_lo_bytes, start_i, start_i + 3));
        }

        public static Int32 To_Int32(byte[] hi_lo_bytes, int hi_bit_index, int lo_bit_index)
        {
            BitUtils.Verify_Block_Bit_Indecies(hi_lo_bytes, 32, hi_bit_index, lo_bit_index);

            return (Int32)BitUtils.Decode_Twos_Compliment(hi_lo_bytes, hi_bit_index, lo_bit_index);
        }

        public static Int64 To_Int64(byte[] hi_lo_bytes)
        {
            return BitConverter.ToInt64(Validate_And_Reverse_For_Bitconverter(8, hi_lo_bytes), 0);
        }

        public static Int64 To_Int64(byte[] hi_lo_bytes, int start_i)
        {
            return BitUtils.To_Int64(BitUtils.Extract(hi_lo_bytes, start_i, start_i + 7));
        }

        public static Int64 To_Int64(byte[] hi_lo_bytes, int hi_bit_index, int lo_bit_index)
        {
            // Decode_Twos_Compliment caps the width at 64 bits itself.
            return BitUtils.Decode_Twos_Compliment(hi_lo_bytes, hi_bit_index, lo_bit_index);
        }

        public static Int64 To_Int64(string hex)
        {
            return To_Int64(BitUtils.Parse_Hex_Bytes(hex, false, false));
        }

        public static float To_Float32(byte[] hi_lo_bytes)
        {
            // if we don't reverse we get some super wierd results
            return BitConverter.ToSingle(Validate_And_Reverse_For_Bitconverter(4, hi_lo_bytes), 0);
        }

        public static double To_Float64(byte[] hi_lo_bytes)
        {
            return BitConverter.ToDouble(Validate_And_Reverse_For_Bitconverter(8, hi_lo_bytes), 0);
        }

        public static byte[] From_Float32(float value)
        {
            // Reversed so the layout matches what To_Float32 and To_Float64 expect.
            return BitUtils.Reverse(BitConverter.GetBytes(value));
        }

        public static byte[] From_Float64(double value)
        {
            return BitUtils.Reverse(BitConverter.GetBytes(value));
        }

        // checks whether all bits of flag_bit are set in flags_value; the enum
        // must use a byte or int as its underlying type
        public static bool Is_Flag_Set(object flags_value, object flag_bit)
        {
            try
            {
                // Unboxing a boxed byte-based enum to byte works. An int-based one throws
                // InvalidCastException and falls through to the int attempt.
                return ((byte)flags_value & (byte)flag_bit) == (byte)flag_bit;
            }
            catch
            {
                try
                {
                    return ((int)flags_value & (int)flag_bit) == (int)flag_bit;
                }
                catch
                {
                    throw new Exception("your enum must use a byte or int as it's low-level type for this method to work");
                }
            }
        }

        public static bool Is_Flag_Set<T>(object flags_value, object flag_bit)
        {
            // T names the enum's underlying type and picks the unboxing; any other type throws.
            if (typeof(T) == typeof(int))
            {
                return ((int)flags_value & (int)flag_bit) == (int)flag_bit;
            }
            else if (typeof(T) == typeof(byte))
            {
                return ((byte)flags_value & (byte)flag_bit) == (byte)flag_bit;
            }
            else
            {
                throw new Exception("don't know how to compare type " + typeof(T).ToString());
            }
        }

        public static bool Is_Bit_Set(byte value, int bit_index)
        {
            // Bit 0 is the least significant bit. For bit_index above 7 the mask bits shift out of
            // the byte, so the result is false.
            return (value & Gen_Mask(bit_index)) > 0;
        }

        public static bool Is_Bit_Set(byte[] bytes, int bit_index)
        {
            // Indexes past the array report false instead of throwing.
            if ((bytes.Length * 8) < (bit_index + 1))
            {
                return false;
            }

            return To_Boolean(Extract_From_Block(bytes, bit_index));
        }

        public static bool Is_Bit_Set(ulong uint64, int bit_index)
        {
            return Is_Bit_Set(From_UInt64(uint64), bit_index);
        }

        // counts the number of bits set in value that are also set in the mask
        public static int Num_Bits_Set(ulong value, ulong mask)
        {
            int result = 0;

            long vv = (long)value;
            long mm = (long)mask;

            // Counts positions where both the value bit and the mask bit are set; m_bit is true
            // when the mask bit is clear. 0b1011 with mask 0b0110 counts 1. The loop runs while vv
            // is positive and stops once the remaining value bits are zero.
            while (vv > 0)
            {
                Boolean v_bit = (vv & 0x1) > 0;
                Boolean m_bit = (mm & 0x1) == 0;

                if (v_bit && !m_bit) { result++; }

                vv >>= 1;
                mm >>= 1;
            }

            return result;
        }

        // reverses elements of array (so that 4 byte arrays can be handled as they are here, for example)
        public static byte[] Reverse(byte[] bytes)
        {
            // Returns a new reversed copy and leaves the input untouched; null comes back as null.
            if (bytes == null) { return bytes; }

            byte[] new_bytes = new byte[bytes.Length];
            int j = bytes.Length;
            for (int i = 0; i < bytes.Length; i++)
            {
                new_bytes[--j] = bytes[i];
            }
            return new_bytes;
        }

        // get bytes that are NOT in orig_bytes, using start_byte on the first pass and incrementing by one for each byte
        public static byte[] Different_Bytes(byte start_byte, int num_bytes_to_return, params byte[] orig_bytes)
        {
            // Scans upward from start_byte and takes the next values missing from orig_bytes, in
            // ascending order. Starting at 0 with {0, 1, 3} and 3 values wanted gives {2, 4, 5}.
            byte[] returned_bytes = new byte[num_bytes_to_return];
            byte scan_start_byte = start_byte;
            for (int returned_i = 0; returned_i < num_bytes_to_return; returned_i++)
            {
                bool byte_found = false;
                for (int byte_i = scan_start_byte; byte_i <= 255; byte_i++)
                {
                    bool in_orig_bytes = false;
                    foreach (byte b in orig_bytes)
                    {
                        if (b == byte_i)
                        {
                            in_orig_bytes = true;
                            break;
                        }
                    }

                    if (!in_orig_bytes)
                    {
                        // Reaching 255 on any slot but the last throws, since the next scan could
                        // not start above 255.
                        if (returned_i != num_bytes_to_return - 1 && byte_i == 255)
                        {
                            throw new System.Exception("was not able to generate a differing byte array for input");
                        }
                        else
                        {
                            // The next slot's scan starts one past this pick, so results never
                            // repeat.
                            scan_start_byte = (byte)(byte_i + 1);
                            byte_found = true;
                            returned_bytes[returned_i] = Convert.ToByte(byte_i);
                            break;
                        }
                    }
                }

                // Thrown when every value from the scan start up to 255 is in orig_bytes.
                if (!byte_found)
                {
                    throw new System.Exception("was not able to generate a differing byte array for input");
                }
            }

            return returned_bytes;
        }

        /// <summary>
        /// Returns as many bytes as were passed, none of them among the passed ones.
        /// </summary>
        public static byte[] Different_Bytes(params byte[] bytes)
        {
            return Different_Bytes(0, bytes.Length, bytes);
        }

        public static UInt64 Sum_Bytes(System.Collections.Generic.IList<byte> data, int len)
        {
            UInt64 sum_ret = 0;
            // Adds the first len elements as unsigned values.
            for (int i = 0; i < len; i++)
                sum_ret = sum_ret + data[i];

            return sum_ret;
        }

        public static UInt64 Sum_Bytes(System.Collections.Generic.IList<byte> data)
        {
            return Sum_Bytes(data, data.Count);
        }

        public static byte SMBus_CRC8(System.Collections.Generic.IList<byte> data, int len)
        {
            SMBusCRC8Calculator crcCalc = new SMBusCRC8Calculator();
            crcCalc.Crc(data, 0, len);

            // Convert.ToByte throws OverflowException if the calculator's value exceeds 255.
            return Convert.ToByte(crcCalc.Value);
        }

        public static byte SMBus_CRC8(System.Collections.Generic.IList<byte> bytes)
        {
            return SMBus_CRC8(bytes, bytes.Count);
        }

        public static string ASCII_Dump(params byte[] data)
        {
            TIStringBuilder sb = new TIStringBuilder();
            for (int i = 0; i < data.Length; i++)
            {
                // Printable ASCII from 32 to 126 is shown as itself and anything else as '.', so
                // {0x41, 0x0A} gives 'A.'.
                if (data[i] >= 32 && data[i] <= 126)
                {
                    sb.Append(System.Text.Encoding.ASCII.GetString(data, i, 1));
                }
                else
                {
                    sb.Append(".");
                }
            }
            return sb.ToString();
        }

        public static string ASCII(byte data)
        {
            return System.Text.Encoding.ASCII.GetString(new byte[] { data });
        }

        public static string ASCII_Dump(params byte?[] data)
        {
            TIStringBuilder sb = new TIStringBuilder();
            for (int i = 0; i < data.Length; i++)
            {
                // Null entries print as '-' so they stay distinct from unprintable bytes.
                if (data[i].HasValue == false)
                {
                    sb.Append("-");
                }
                else if (data[i] >= 32 && data[i] <= 126)
                {
                    sb.Append(ASCII(data[i].Value));
                }
                else
                {
                    sb.Append(".");
                }
            }

            return sb.ToString();
        }

        public static byte[] Random_Block(int length)
        {
            AutoSeedRandom rando = new AutoSeedRandom();
            byte[] test_bytes = new byte[length];
            rando.NextBytes(test_bytes);
            return test_bytes;
        }

        public static byte[] To_Standard_Byte_Array(byte?[] data, byte replace_byte)
        {
            return CALTERIX.ConvertUtils.To_Standard_Array<byte>(data, replace_byte);
        }

        public static byte?[] To_Nullable_Byte_Array(byte[] data)
        {
            return CALTERIX.ConvertUtils.To_Nullable_Array<byte>(data);
        }

        public static int Num_Bytes_For_Bits(int num_bits)
        {
            // Rounds up to whole bytes, so 9 bits need 2.
            return Convert.ToInt32(Math.Ceiling(num_bits / 8d));
        }

        #region Exceptions

        private static void Verify_Byte_Extract_Args(int hi_bit_index, int lo_bit_index)
        {
            // Single-byte indexes must lie within 0..7, with hi not below lo.
            if (hi_bit_index < lo_bit_index)
            {
                throw new System.Exception("hi_bit_index must be > lo_bit_index");
            }

            if (hi_bit_index > 7 || hi_bit_index < 0)
            {
                throw new System.Exception("hi_bit_index is out of range");
            }

            if (lo_bit_index > 7 || lo_bit_index < 0)
            {
                throw new System.Exception("lo_bit_index is out of range");
            }
        }

        private static void Verify_Bytes_Extract_Args(int length, int start_byte_index, int end_byte_index)
        {
            // Indexes are inclusive, and equal start and end select one byte.
            if (start_byte_index > end_byte_index)
            {
                throw new System.Exception("start_byte_index must be > end_byte_index");
            }

            if (start_byte_index < 0 || start_byte_index >= length)
            {
                throw new System.Exception("start_byte_index is out of range");
            }

            if (end_byte_index < 0 || end_byte_index >= length)
            {
                throw new System.Exception("end_byte_index is out of range");
            }
        }

        // verifies that the bit indecies are within the bounds of the block
        private static void Verify_Block_Bit_Indecies(byte[] bytes, int hi_bit_index, int lo_bit_index)
        {
            Verify_Block_Bit_Indecies(bytes.Length, hi_bit_index, lo_bit_index);
        }

        // verifies that the bit indecies are within the bounds of the block
        private static void Verify_Block_Bit_Indecies(int block_length, int hi_bit_index, int lo_bit_index)
        {
            // block_length_bits is the last valid bit index: 15 for 2 bytes.
            int block_length_bits = (block_length * 8) - 1;

            if (hi_bit_index > block_length_bits)
            {
                throw new System.Exception("hi_bit_index can not be greater than " + block_length_bits + " for a " +
                   block_length + " byte source block");
            }

            if (lo_bit_index > hi_bit_index)
            {
                throw new System.Exception("lo_bit_index must be less than or equal to hi_bit_index");
            }
        }

        // ensures that the to and from bits that will passed to the bit
        // manipulating methods are within the range of the to type
        private static void Verify_Block_Bit_Indecies(byte[] bytes, int max_num_bits, int hi_bit_index, int lo_bit_index)
        {
            Verify_Block_Bit_Indecies(bytes.Length, max_num_bits, hi_bit_index, lo_bit_index);
        }

        private static void Verify_Block_Bit_Indecies(int block_length, int max_num_bits, int hi_bit_index, int lo_bit_index)
        {
            // Rejects ranges wider than the target type before the block bounds check, so 17..0
            // gives 18 bits and fails for a 16-bit target.
            int input_num_bits_to_operate_on = (hi_bit_index - lo_bit_index) + 1;

            if (input_num_bits_to_operate_on > max_num_bits)
            {
                throw new TIException(
                "expected {} or fewer bits to be specified for extraction from block, but hi_bit_index={} and lo_bit_index={} results in {} bits",
                max_num_bits,
                hi_bit_index,
                lo_bit_index,
                input_num_bits_to_operate_on);
            }

            Verify_Block_Bit_Indecies(block_length, hi_bit_index, lo_bit_index);
        }

        #endregion

        private static void Do_Insert(ref byte value, byte to_add, int hi_bit_index, int lo_bit_index)
        {
            // The OR forces the field's bits to 1. The AND then uses a mask that holds the new
            // value inside the field and 1 outside it, so only the field changes. For 170 with 01
            // at bits 3..2: 0b10101110 & 0b11110111 = 166. Bits of to_add beyond the field are
            // ignored.
            to_add <<= lo_bit_index;
            byte splice_mask = Gen_Mask(hi_bit_index, lo_bit_index);
            byte invert_splice_mask = Convert.ToByte(to_add | (byte)~(splice_mask));

            value = Convert.ToByte((value | splice_mask) & invert_splice_mask);
        }

        private static void Do_Insert(ref byte? value, byte to_add, int hi_bit_index, int lo_bit_index)
        {
            // Same splice, applied to a nullable byte.
            to_add <<= lo_bit_index;
            byte splice_mask = Gen_Mask(hi_bit_index, lo_bit_index);
            byte invert_splice_mask = Convert.ToByte(to_add | (byte)~(splice_mask));

            value = (byte)((value | splice_mask) & invert_splice_mask);
        }

        // reverses the input byte array from high to low so that it can be used with 
        // BitConverter methods: 4 bytes arrives as 3ABC2009 and goes out as 0920BC3A
        private static byte[] Validate_And_Reverse_For_Bitconverter(int max_num_bytes, params byte[] bytes)
        {
            // Pads short input with leading zeros to max_num_bytes, then writes those bytes
            // reversed into the front of an 8-byte array. {0x3A, 0xBC} with 4 becomes {0xBC, 0x3A,
            // 0, 0, 0, 0, 0, 0}. Null or empty input returns null, which callers either turn into
            // 0 or pass on.
            if (bytes == null || bytes.Length == 0)
            {
                return null;
            }

            if (bytes.Length > max_num_bytes)
            {
                throw new TIException("can only handle up to {} bytes; you passed {}", max_num_bytes, bytes.Length.ToString());
            }

            // pad with leading zero bytes until we reach max_num_bytes
            if (bytes.Length < max_num_bytes)
            {
                byte[] big_bytes = new byte[max_num_bytes];
                bytes.CopyTo(big_bytes, (max_num_bytes - bytes.Length));
                bytes = big_bytes;
            }

            // always return 8 bytes so that any BitConverter method can read the result
            byte[] new_bytes = new byte[8];
            int j = max_num_bytes - 1;
            for (int i = 0; i < max_num_bytes; i++)
            {
                new_bytes[j--] = bytes[i];
            }
            return new_bytes;
        }

        public static int Force_Modulo(int number, int modulo)
        {
            // Rounds number up to the next multiple of modulo, so 10 and 4 give 12; exact
            // multiples come back unchanged.
            int remainer = number % modulo;

            if (remainer == 0)
            {
                return number;
            }

            int new_number_modulo = number + modulo - remainer;

            return new_number_modulo;
        }

        // reads the field at shift from val using mask
        public static byte Decode(byte val, byte shift, int mask)
        {
            // mask is the unshifted field mask, so 0xAF with shift 4 and mask 7 gives 2.
            return (byte)((val >> shift) & mask);
        }

        // writes val into the field at shift of data using mask
        public static byte Encode(ref byte data, byte val, byte shift, int mask)
        {
            // Clears the field, then ORs in val trimmed to the mask. 0xFF with 2 at shift 4 and
            // mask 7 gives 0xAF; data is updated and also returned.
            data = (byte)(data & (byte)~(mask << shift));
            data = (byte)(data | (byte)((val & mask) << shift));
            return data;
        }

        public static UInt16 Decode(UInt16 val, byte shift, int mask)
        {
            return (UInt16)((val >> shift) & mask);
        }

        public static UInt16 Encode(ref UInt16 data, UInt16 val, byte shift, int mask)
        {
            data = (UInt16)(data & (UInt16)~(mask << shift));
            data = (UInt16)(data | (UInt16)((val & mask) << shift));
            return data;
        }

        public static UInt32 Decode(UInt32 val, byte shift, int mask)
        {
            return (UInt32)((val >> shift) & mask);
        }

        public static UInt32 Encode(ref UInt32 data, UInt32 val, byte shift, int mask)
        {
            data = data & (UInt32)~(mask << shift);
            data = data | (UInt32)((val & mask) << shift);
            return data;
        }

        /// <summary>
        /// Translates an array-wide bit index in which bit 0 is the lowest bit of the last element.
        /// In a 2-byte array, bit 9 maps to element 0, bit 1, and bit 3 maps to element 1, bit 3.
        /// An index past the array gives a negative element index.
        /// </summary>
        public class BlockBit
        {
            public int Block;
            public int Bit;
            public BlockBit(int num_bytes, int bit_index)
            {
                // there is a simple formula to get a 0-index byte from the 
                // bit index and we have the total number of bytes available
                this.Block = (num_bytes - (bit_index / 8)) - 1;

                // there is also a simple formula to translate the bit into the
                // range 0-7
                this.Bit = bit_index % 8;
            }
        }
    }
}
