using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// Result of a read byte or receive byte request. Data and its Byte are fields, so a request
  /// can fill them through out and ref.
  /// </summary>
  [Serializable]
  public class ByteEncodedResult : AdapterResult, IReadByteResult, IReceiveByteResult {
    public PMBusByte Data = new PMBusByte ();

    /// <summary>
    /// Not run yet: the status is None until the request sets it.
    /// </summary>
    public ByteEncodedResult () : base (SAAStatus.None) { }

    public ByteEncodedResult (byte data) : base (SAAStatus.Success) {
      Data.Byte = data;
    }

    public byte Byte { get { return Data.Byte; } }

    public override string ToString () {
      return SAA_Status_String + " 0x" + Byte.ToString ("X2");
    }
  }
}
