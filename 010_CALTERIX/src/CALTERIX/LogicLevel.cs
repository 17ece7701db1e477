using System;
using System.Runtime.InteropServices;

namespace CALTERIX
{
  namespace SAA
  {
    //! \addtogroup SMBusAPI
    //@{

    //! \brief Enumeration of possible logic levels
    [Serializable]
    [ComVisible(true)]
    [Guid("7E2B1D69-494E-4E76-8E9F-A63611954C7C")]
    public enum LogicLevel
    {
      /// <summary>
      /// Explicit values keep Low at 0 and High at 1, so a default LogicLevel reads as Low.
      /// </summary>
      Low = 0,
      High = 1
    }
    //@}
  }
}
