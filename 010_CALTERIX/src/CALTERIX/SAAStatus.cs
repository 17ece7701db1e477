using System;
using System.Linq;
using CALTERIX.SAA;
using System.Runtime.InteropServices;

namespace CALTERIX
{
  namespace SAA
  {
    //for external documentation
    //! \defgroup SMBusAPI SAA API
    //! \ingroup Library

    //! \addtogroup SMBusAPI
    //@{

    /*! \brief SMBus/I2C Test Adapter Status Codes
     *  Status Codes that can be reported from an SMBus/I2C Adapter
     */
    [Serializable]
    [ComVisible(true)]
    [Guid("530BFFDE-43E1-424D-9E0E-CFF4F0E07115")]
    public enum SAAStatus
    {
      //common status values
      Success = 0,
      /// <summary>
      /// Values are explicit because they cross COM and serialization. Renumbering an existing
      /// member changes what stored or remote values mean.
      /// </summary>
      InvalidResponse = 1,
      InvalidPEC = 2,
      GeneralFailure = 3,
      InvalidAddress = 4,
      InvalidLength = 5,
      InvalidArgument = 6,
      DriverError = 7,
      /// <summary>
      /// Values 8 and 9 report firmware that lacks a feature, and they line up with entries in
      /// SAAFeature.
      /// </summary>
      SAAFirmwareDoesNotSupportParallelMode = 8,
      SAAFirmwareDoesNotSupportProcessCall = 9,
      AdapterDetached = 10,
      UnsupportedFeature = 11,
      SimulatedError = 12,
      /// <summary>
      /// Values 13 and 16 to 26 are Skipped variants, which report that nothing was sent rather
      /// than that the bus failed.
      /// </summary>
      Skipped = 13,
      BadEncoding = 14,
      Undefined = 15,
      SkippedDueToTestMode = 16,
      SkippedDueToAdvancedFeatureMode = 17,
      /// <summary>
      /// Values 18 and 19 report a write whose read-back was NACKed or did not match.
      /// </summary>
      WriteReadBackNACKed = 18,
      WriteReadBackMismatch = 19,
      Timeout = 20,
      SkippedDueToTLOBitNotSet = 21,
      SkippedDueToBeingSlaveChannel = 22,
      SkippedDueToBeingBlocked = 23,
      SkippedDueToWriteProtected = 24,
      SkippedDueToPageWriteProtected = 25,
      SkippedDueToPhaseWriteProtected = 26,
      /// <summary>
      /// None is the last value, not zero. Zero is Success, so a default SAAStatus means success.
      /// </summary>
      None = 27
    }
    //@}
  }
}
