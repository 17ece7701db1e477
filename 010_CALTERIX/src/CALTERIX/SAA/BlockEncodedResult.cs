using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// Result of a block read, block process call or I2C read. Data is never null unless a caller
  /// sets it so.
  /// </summary>
  [Serializable]
  public class BlockEncodedResult : AdapterResult, IReadBlockResult {
    public PMBusBlock Data = new PMBusBlock ();

    public BlockEncodedResult () : base (SAAStatus.None) { }

    public BlockEncodedResult (SAAStatus status, byte[] data) : base (status) {
      Data = new PMBusBlock (data);
    }

    public byte[] Bytes { get { return Data == null ? null : Data.Bytes; } }

    public int Length { get { return Data == null ? 0 : Data.Length; } }

    public IBlock Block { get { return Data; } }

    public override string ToString () {
      return SAA_Status_String + " " + (Data == null ? "" : Data.ToString ());
    }
  }
}
