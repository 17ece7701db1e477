using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// A two-byte PMBus word: Bytes[0] is the high byte and Bytes[1] the low byte.
  /// </summary>
  [Serializable]
  public class PMBusWord : PMBusBlock, IWord {
    public PMBusWord (byte[] bytes) : base (bytes) { }

    public PMBusWord (byte hi_byte, byte lo_byte) : base (new byte[] { hi_byte, lo_byte }) { }

    public byte Hi_Byte {
      get { return this[0]; }
      set { this[0] = value; }
    }

    public byte Lo_Byte {
      get { return this[1]; }
      set { this[1] = value; }
    }

    IWord IWord.Clone () {
      return (IWord)Clone ();
    }

    public bool Equals (IWord other) {
      return other != null && BitUtils.Are_Equal (Bytes, other.Bytes);
    }
  }
}
