using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// Result of reading a control line or SMBALERT#. Level is meaningful only when Success is true.
  /// </summary>
  [Serializable]
  public class LogicLevelResult : AdapterResult, ILogicLevelResult {
    public LogicLevelResult () : base (SAAStatus.None) { }

    public LogicLevel Level { get; set; }

    /// <summary>
    /// Setting false turns a successful status into GeneralFailure and keeps any other failure.
    /// </summary>
    public new bool Success {
      get { return base.Success; }
      set {
        if (value) SAA_Status = SAAStatus.Success;
        else if (base.Success) SAA_Status = SAAStatus.GeneralFailure;
      }
    }

    public override string ToString () {
      return SAA_Status_String + " " + Level;
    }
  }
}
