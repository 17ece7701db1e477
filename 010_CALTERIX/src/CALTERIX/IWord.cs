/*
 * Declares a COM-visible contract for a multi-byte word that is read and written as raw bytes or
 * hex text, sliced and patched by byte index, and converted to integers of several widths.
 */
using System;
using System.Runtime.InteropServices;

namespace CALTERIX
{
  namespace SAA
  {
    /*! \brief Defines interface for SMBus/I2C Test Adapter bit manipulated words
     *  \ingroup SMBusAPI
     */
    [ComVisible(true)]
    [Guid("E6825DB1-6BA9-440b-A29D-C830CB3CCEDE")]
    public interface IWord
    {
      byte[] Bytes { get; set; }

      byte[] Extract(int start_byte_index, int end_byte_index);

      string Hex { get; set; }

      void Insert(int destination_index, byte[] source_bytes);

      bool Is_All(byte a_byte);

      int Length { get; }

      short To_Int16();

      int To_Int32();

      UInt16 To_Uint16();

      uint To_Uint32();

      UInt64 To_Uint64();

      /// <summary>
      /// Redeclared so the parameterless ToString is a member of the interface itself, not only
      /// inherited from object.
      /// </summary>
      new string ToString();

      string ToString(HexFormat hex_format);

      IWord Clone();

      bool Equals(IWord other);

      byte Hi_Byte { get; set; }

      byte Lo_Byte { get; set; }
    }

  }
}
