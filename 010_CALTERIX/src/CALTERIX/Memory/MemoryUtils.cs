/*
 * Converts memory-map values between typed .NET objects, strings and raw byte arrays, and builds
 * small display strings. Parse_Number turns text into a boxed number, Decode turns bytes into a
 * boxed value, and Encode turns a boxed value back into bytes. All three pick their conversion by
 * switching on a CTypesAndVariables.DataTypeID and report an unsupported type with a TIException.
 * The ID, byte-count and comment helpers hold no state and are independent of the converters.
 */
using System;
using Com.Elbetec;

namespace CALTERIX.Memory
{
    public static class MemoryUtils
    {
        /// <summary>
        /// When CompilerUtils.Is_Keyword reports the id, it is returned upper-cased; any other id
        /// comes back unchanged.
        /// </summary>
        public static string Make_Valid_ID(string id)
        {
            if (CompilerUtils.Is_Keyword(id))
                id = id.ToUpper();

            return id;
        }

        /// <summary>
        /// Returns number of bytes as a string. Pluralizes as needed.
        /// </summary>
        public static string Num_Bytes_String(uint num_bytes)
        {
            return StringUtils.Pluralize(num_bytes, "byte", true);
        }

        /// <summary>
        /// Returns number of bits as a string. Pluralizes as needed.
        /// </summary>
        public static string Num_Bits_String(int num_bits)
        {
            return StringUtils.Pluralize(num_bits, "bit", true);
        }

        /// <summary>
        /// Converts a string representing a number into an actual C# number.
        /// </summary>
        public static object Parse_Number(CTypesAndVariables.DataTypeID data_type,
            string value)
        {
            try
            {
                // Signed types are parsed as a 64-bit signed value and unsigned types as a 64-bit
                // unsigned value, then cast down to the requested width, so the text format
                // accepted is the same for every width.
                switch (data_type)
                {
                    case CTypesAndVariables.DataTypeID.Int8:
                        return (sbyte)TIUtils.Parse_Int64(value);
                    case CTypesAndVariables.DataTypeID.Int16:
                        return (Int16)TIUtils.Parse_Int64(value);
                    case CTypesAndVariables.DataTypeID.Int32:
                        return (Int32)TIUtils.Parse_Int64(value);
                    case CTypesAndVariables.DataTypeID.Int64:
                        return (Int64)TIUtils.Parse_Int64(value);
                    case CTypesAndVariables.DataTypeID.UInt8:
                        return (byte)TIUtils.Parse_UInt64(value);
                    case CTypesAndVariables.DataTypeID.UInt16:
                        return (UInt16)TIUtils.Parse_UInt64(value);
                    case CTypesAndVariables.DataTypeID.UInt32:
                        return (UInt32)TIUtils.Parse_UInt64(value);
                    case CTypesAndVariables.DataTypeID.UInt64:
                        return (UInt64)TIUtils.Parse_UInt64(value);
                    case CTypesAndVariables.DataTypeID.Float32:
                        return (Single)TIUtils.Parse_Std_Double(value);
                    case CTypesAndVariables.DataTypeID.Float64:
                        return (Double)TIUtils.Parse_Std_Double(value);
                }
            }
            catch
            {
                throw new TIException("cannot convert '{}' to {}",
                    value, data_type);
            }

            // Reached only when no case matched. Enum is among these, so text cannot be parsed to
            // an enum here, although Decode and Encode handle one.
            throw new TIException("do not know how to convert to {}", data_type);
        }

        /// <summary>
        /// Returns decoded memory as a .NET system object. Types returned conform
        /// to those defined in CTypesAndVariables.DataTypeID.
        /// </summary>
        public static object Decode(CTypesAndVariables.DataTypeID data_type_id, byte[] encoded)
        {
            // A null buffer yields null rather than an exception, which matches Encode returning
            // null for a null value.
            if (encoded == null)
                return null;

            switch (data_type_id)
            {
                case CTypesAndVariables.DataTypeID.Int8:
                    // The one-byte types read only encoded[0], so extra bytes are ignored and an
                    // empty array throws from the indexer.
                    return BitUtils.To_Int8(encoded[0]);
                case CTypesAndVariables.DataTypeID.Int16:
                    return BitUtils.To_Int16(encoded);
                case CTypesAndVariables.DataTypeID.Int32:
                    return BitUtils.To_Int32(encoded);
                case CTypesAndVariables.DataTypeID.Int64:
                    return BitUtils.To_Int64(encoded);
                case CTypesAndVariables.DataTypeID.UInt8:
                    return (Byte)encoded[0];
                case CTypesAndVariables.DataTypeID.UInt16:
                    return BitUtils.To_UInt16(encoded);
                case CTypesAndVariables.DataTypeID.UInt32:
                    return BitUtils.To_UInt32(encoded);
                case CTypesAndVariables.DataTypeID.UInt64:
                    return BitUtils.To_UInt64(encoded);
                case CTypesAndVariables.DataTypeID.Float32:
                    return BitUtils.To_Float32(encoded);
                case CTypesAndVariables.DataTypeID.Float64:
                    return BitUtils.To_Float64(encoded);
                case CTypesAndVariables.DataTypeID.Enum:
                    // Enums are stored as 32-bit unsigned values, and Encode writes them back the
                    // same way.
                    return BitUtils.To_UInt32(encoded);
                default:
                    throw new TIException("don't know how to decode a {}", data_type_id);
            }
        }

        /// <summary>
        /// decoded is converted to data_type_id and returned as bytes.
        /// </summary>
        public static byte[] Encode(CTypesAndVariables.DataTypeID data_type_id, object decoded)
        {
            // A null value is returned as a null buffer instead of being converted.
            if (decoded == null)
                return null;

            switch (data_type_id)
            {
                case CTypesAndVariables.DataTypeID.Int8:
                    return new byte[] { BitUtils.From_Int8(ConvertUtils.To<sbyte>(decoded)) };
                case CTypesAndVariables.DataTypeID.Int16:
                    return BitUtils.From_Int16(ConvertUtils.To<short>(decoded));
                case CTypesAndVariables.DataTypeID.Int32:
                    return BitUtils.From_Int32(ConvertUtils.To<int>(decoded));
                case CTypesAndVariables.DataTypeID.Int64:
                    return BitUtils.From_Int64(ConvertUtils.To<long>(decoded));
                case CTypesAndVariables.DataTypeID.UInt8:
                    return new byte[] { ConvertUtils.To<byte>(decoded) };
                case CTypesAndVariables.DataTypeID.UInt16:
                    // The unsigned 16-bit value is reinterpreted as short without an overflow
                    // check and written by From_Int16, so the bit pattern is kept: 65535 becomes
                    // -1 and produces the same bytes.
                    return BitUtils.From_Int16(unchecked((short)ConvertUtils.To<ushort>(decoded)));
                case CTypesAndVariables.DataTypeID.UInt32:
                    return BitUtils.From_UInt32(ConvertUtils.To<uint>(decoded));
                case CTypesAndVariables.DataTypeID.UInt64:
                    return BitUtils.From_UInt64(ConvertUtils.To<ulong>(decoded));
                case CTypesAndVariables.DataTypeID.Float32:
                    return BitUtils.From_Float32(ConvertUtils.To<float>(decoded));
                case CTypesAndVariables.DataTypeID.Float64:
                    return BitUtils.From_Float64(ConvertUtils.To<double>(decoded));
                case CTypesAndVariables.DataTypeID.Enum:
                    return BitUtils.From_UInt32(ConvertUtils.To<uint>(decoded));
                default:
                    throw new TIException("don't know how to encode a {}", data_type_id);
            }
        }

        /// <summary>
        /// Puts an optional comment in front of base_tos and keeps the sentence punctuation
        /// consistent. For example, the comment "Sets gain" with base_tos "Gain value" gives "Sets
        /// gain. Gain value.". With a null or empty comment, base_tos is returned exactly as given.
        /// </summary>
        internal static string ToString_With_Command(string base_tos, string comment)
        {
            TIStringBuilder sb = new TIStringBuilder();
            bool has_comment = false;

            if (!String.IsNullOrEmpty(comment))
            {
                sb.Append(comment);
                if (!comment.EndsWith("."))
                    sb.Append(".");
                sb.Append(" ");
                has_comment = true;
            }

            sb.Append(base_tos);
            // The final period is added only when a comment came first. Both operands of & are
            // evaluated, so base_tos must be non-null even when there is no comment.
            if (!base_tos.EndsWith(".") & has_comment)
                sb.Append(".");

            return sb.ToString();
        }
    }
}
