using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// Status of one adapter request. The read results add the data they carry.
  /// </summary>
  [Serializable]
  public class AdapterResult : IAdapterResult {
    public AdapterResult (SAAStatus status) {
      SAA_Status = status;
    }

    public SAAStatus SAA_Status { get; set; }

    public string SAA_Status_String { get { return SAA.Status (SAA_Status); } }

    public bool Success { get { return SAA_Status == SAAStatus.Success; } }

    public override string ToString () {
      return SAA_Status_String;
    }
  }
}
