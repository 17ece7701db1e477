using System;
using System.Linq;

namespace CALTERIX.SAA {
  /// <summary>
  /// Bytes of a PMBus block in the order they travel on the bus. The numeric conversions read
  /// them high byte first, as BitUtils does.
  /// </summary>
  [Serializable]
  public class PMBusBlock : IBlock {
    private byte[] _Bytes;

    public PMBusBlock () : this (new byte[0]) { }

    /// <summary>
    /// A null array is kept as an empty block.
    /// </summary>
    public PMBusBlock (byte[] bytes) {
      Bytes = bytes;
    }

    public byte[] Bytes {
      get { return _Bytes; }
      set { _Bytes = value ?? new byte[0]; }
    }

    public byte this[int index] {
      get { return _Bytes[index]; }
      set { _Bytes[index] = value; }
    }

    public int Length { get { return _Bytes.Length; } }

    public string Hex {
      get { return BitUtils.Format_Hex (_Bytes); }
      set { Bytes = BitUtils.Parse_Hex_Bytes (value, true, false); }
    }

    /// <summary>
    /// The copy keeps the runtime type, so a cloned PMBusWord is still a word.
    /// </summary>
    public IBlock Clone () {
      var clone = (PMBusBlock)MemberwiseClone ();
      clone._Bytes = (byte[])_Bytes.Clone ();
      return clone;
    }

    public bool Equals (IBlock other) {
      return other != null && BitUtils.Are_Equal (_Bytes, other.Bytes);
    }

    public byte[] Extract (int start_byte_index, int end_byte_index) {
      return BitUtils.Extract (_Bytes, start_byte_index, end_byte_index);
    }

    /// <summary>
    /// Bytes past the current end lengthen the block; a gap is filled with zeros.
    /// </summary>
    public void Insert (int destination_index, byte[] source_bytes) {
      if (destination_index + source_bytes.Length > _Bytes.Length)
        Array.Resize (ref _Bytes, destination_index + source_bytes.Length);
      BitUtils.Insert (_Bytes, destination_index, source_bytes);
    }

    public bool Is_All (byte a_byte) {
      return _Bytes.All (b => b == a_byte);
    }

    public short To_Int16 () { return (short)To_Uint16 (); }

    public int To_Int32 () { return (int)To_Uint32 (); }

    public ushort To_Uint16 () { return BitUtils.To_UInt16 (_Bytes); }

    public uint To_Uint32 () { return BitUtils.To_UInt32 (_Bytes); }

    public ulong To_Uint64 () { return BitUtils.To_UInt64 (_Bytes); }

    public override string ToString () {
      return Hex;
    }

    public string ToString (HexFormat hex_format) {
      return BitUtils.Format_Hex (hex_format, _Bytes);
    }
  }
}
