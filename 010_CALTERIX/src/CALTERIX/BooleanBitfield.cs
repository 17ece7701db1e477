using System;
using System.Reflection;

namespace CALTERIX {
  /// <summary>
  /// Represents a Bool Bitfield, which encodes a collection of fields, each
  /// representing a single bit. To use simply derive the class and mark each
  /// field with the <c>BooleanBitfield.BitAttribute</c> attribute.
  /// <seealso cref="BooleanBitfield.BitAttribute"/>
  /// </summary>
  public class BooleanBitfield {

    /// <summary>
    /// Mark up an existing boolean subfield with a bit position.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class BitAttribute: Attribute {
      public int Bit_Number;
      public BitAttribute(int bit_number) {
        Bit_Number = bit_number;
      }
    }

    public BooleanBitfield() {
    }

    /// <summary>
    /// Only public bool fields marked with BitAttribute count, and each true one sets its bit. For
    /// example, true fields at bits 0 and 3 give 1 | 8 = 9.
    /// </summary>
    public byte Encode() {
      Type t = this.GetType();

      int b = 0;
      // enumerate all Boolean fields.
      foreach(FieldInfo fi in t.GetFields())
        if (fi.FieldType == typeof(Boolean)) {
          // see if field has the required attribute
          object [] objs = fi.GetCustomAttributes(typeof(BitAttribute), false);
          if (objs.Length > 0) {
            BitAttribute a = (BitAttribute) objs[0];
            // If field is true, set the approriate bit.
            if ((Boolean)t.InvokeMember(fi.Name, BindingFlags.GetField | BindingFlags.GetProperty, null, this, new object[]{})) {
              b |= (1 << a.Bit_Number);
            }
          }
        }
      // The cast keeps only bits 0 to 7, so a field with bit number 8 or higher never shows in the
      // result.
      return (byte)b;
    }
  }
}
