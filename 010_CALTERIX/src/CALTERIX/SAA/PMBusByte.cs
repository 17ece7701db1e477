using System;

namespace CALTERIX.SAA {
  /// <summary>
  /// One data byte. Byte is a field so requests can fill it through out and ref.
  /// </summary>
  [Serializable]
  public class PMBusByte {
    public byte Byte;
  }
}
