/*
 * Turns an SAA status code into the fixed upper-case text shown to users. The one static method
 * maps null to a placeholder and gives each listed code a set phrase. Any other code falls back to
 * its own enum name. TIBusAdapters.Status_String forwards here.
 */
using System;
using CALTERIX.Misc;

namespace CALTERIX.SAA
{
    public static class SAA
    {
        /// <summary>
        /// Takes a nullable code, so a caller holding an optional status gets text back rather than
        /// having to test for null first.
        /// </summary>
        public static string Status(SAAStatus? status)
        {
            if (status == null)
            {
                return "UNKNOWN";
            }

            // The case labels are SAAStatus members, and C# matches a nullable value against them
            // by its underlying value. The Skipped* cases each name a different reason a command
            // was not carried out. Plain Skipped reports an unmet dependency.
            switch (status)
            {
                case SAAStatus.Success:
                    return "ACK";

                case SAAStatus.InvalidResponse:
                    return "NACK";

                case SAAStatus.Skipped:
                    return "SKIPPED, DEPENDENCY NOT MET";

                case SAAStatus.InvalidLength:
                    return "BAD DATA LENGTH";

                case SAAStatus.AdapterDetached:
                    return "SAA DETACHED";

                case SAAStatus.DriverError:
                    return "USB/SAA ERROR";

                case SAAStatus.GeneralFailure:
                    return "OTHER ERROR";

                case SAAStatus.InvalidAddress:
                    return "BAD SMBUS ADDRESS";

                case SAAStatus.SimulatedError:
                    return "SIMULATED ERROR";

                case SAAStatus.BadEncoding:
                    return "DECODE ERROR";

                case SAAStatus.WriteReadBackMismatch:
                    return "WRITE VERIFICATION READ BACK MISMATCH";

                case SAAStatus.WriteReadBackNACKed:
                    return "WRITE VERIFICATION READ BACK FAILED";

                case SAAStatus.SkippedDueToAdvancedFeatureMode:
                    return "SKIPPED: COMMAND ONLY AVAILABLE IN ADV. FEATURE MODE";

                case SAAStatus.SkippedDueToTestMode:
                    return "SKIPPED: COMMAND ONLY AVAILABLE IN TEST MODE";

                case SAAStatus.SkippedDueToTLOBitNotSet:
                    return "SKIPPED: COMMAND ONLY AVAILABLE IF TLO BIT IS SET";

                case SAAStatus.SkippedDueToBeingSlaveChannel:
                    return "SKIPPED: COMMAND ONLY AVAILABLE IF CHANNEL IS MASTER";

                case SAAStatus.SkippedDueToBeingBlocked:
                    return "SKIPPED: COMMAND CAN NOT BE ACCESSED";

                case SAAStatus.SkippedDueToWriteProtected:
                    return "SKIPPED: COMMAND CAN NOT BE ACCESSED due to write-protected";

                case SAAStatus.SkippedDueToPageWriteProtected:
                    return "SKIPPED: COMMAND CAN NOT BE ACCESSED due to PAGE command is write-protected";

                case SAAStatus.SkippedDueToPhaseWriteProtected:
                    return "SKIPPED: COMMAND CAN NOT BE ACCESSED due to PHASE command is write-protected";

                // Any code without a phrase of its own prints as its enum member name in upper
                // case. A number with no named member prints as its digits, because enum ToString
                // returns the numeric value in that case.
                default:
                    return status.ToString().ToUpper();
            }
        }
    }
}
