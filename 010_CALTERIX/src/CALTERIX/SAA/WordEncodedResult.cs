using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// Result of a read word or process call request. Data.Bytes holds the high byte at index 0
  /// and the low byte at index 1.
  /// </summary>
  [Serializable]
  public class WordEncodedResult : AdapterResult, IReadWordResult {
    public PMBusWord Data;

    /// <summary>
    /// With create_word, Data is a zero word whose two bytes a request fills through out.
    /// </summary>
    public WordEncodedResult (bool create_word) : base (SAAStatus.None) {
      if (create_word) Data = new PMBusWord (0, 0);
    }

    public WordEncodedResult (byte hi_byte, byte lo_byte) : base (SAAStatus.Success) {
      Data = new PMBusWord (hi_byte, lo_byte);
    }

    public byte[] Bytes { get { return Data == null ? null : Data.Bytes; } }

    public IWord Word { get { return Data; } }

    public override string ToString () {
      return SAA_Status_String + " " + (Data == null ? "" : Data.ToString ());
    }
  }
}
