using System;
using System.Runtime.InteropServices;

namespace CALTERIX
{
  namespace SAA
  {
    //! \addtogroup SMBusAPI
    //@{

    /*! \brief Enumeration of functions that require or may require specific firmware versions to operate; 
     * those which will cause an information exception if the firmware version is not sufficient
     */
    [Serializable]
    [ComVisible(true)]
    [Guid("68012E42-7454-4d17-A011-B024473DC7D9")]
    public enum SAAFeature
    {
      /// <summary>
      /// Explicit values keep the meaning stable across COM and serialization. New features belong
      /// at the end.
      /// </summary>
      ParallelMode = 0,
      ProcessCall = 1,
      BlockWriteBlockReadProcessCall = 2,
      GroupCommand = 3,
      /// <summary>
      /// Per the type's own summary, using one of these features on firmware that lacks it causes
      /// an exception.
      /// </summary>
      SMBAlert = 4,
      PullupResistors = 5,
      GPIO = 6
    }
    //@}
  }
}
