/*
 * Serializable base settings holding two flags, inherited by MapConstructOptions.
 */
using System;

namespace CALTERIX.Memory
{
  [Serializable]
  public class MapOptions
  {
    public bool Collapse_Unions;
    public bool Small_Enums;
  }
}
