/*
 * Serializable holder of optional numeric limits, step and resolution; null means unset.
 */
using System;

namespace CALTERIX.Memory
{
  [Serializable]
  public class FieldHints
  {
    public double?  Minimum;
    public double?  Maximum;
    public double?  Step;
    public double?  Resolution;
  }
}
