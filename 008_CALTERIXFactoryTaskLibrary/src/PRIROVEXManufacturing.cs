/*
 * Two factory tasks run from the command line. One asks the operator for a serial number,
 * optionally of a set length, and stores it on the plugin. The other requires exactly two SMBus
 * adapters and tells them apart by the level of control pin 5. It then downloads one firmware file
 * through each adapter, switching the default adapter number before each ROM download.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using CALTERIX;
using CALTERIX.PMBus;
using CALTERIX.Misc;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.TaskAttributes;
using Core = CALTERIX.Factory.Core;


namespace CALTERIX.Factory.TaskLibrary
{
    class PRIROVEXManufacturing
    {
        [TaskAttribute(Core.TaskAttribute.TaskType.CommandLine, "1.0.0", "")]
        public static RunStatus Set_Serial_Number2([DefaultValue(true)] bool specify_length, [Core.ConditionalParameterVisibilityAttribute("Set_Serial_Number2_length", "specify_length=true")] int length)
        {
            // Null passes no length limit to Get_String, so any entered length is ignored when
            // specify_length is false.
            int? optional_length = null;
            if (specify_length) optional_length = length;

            var getStringResult = Plugin.Get_String("Enter serial number of EVM.", "Device serial number", optional_length);
            // Cancelling the prompt throws instead of returning a status, so the serial number is
            // never set.
            if (getStringResult.Cancelled)
                throw new FactoryScriptCancelledException("User cancelled on entering serial number");

            string serial_number = getStringResult.Value;

            Plugin.Log("Serial number: " + serial_number);
            Plugin.Serial_Number = serial_number;

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Named in the visibility attribute on the length parameter and returns the flag
        /// unchanged.
        /// </summary>
        static public bool Set_Serial_Number2_length(bool specify_length)
        {
            return specify_length;
        }

        [TaskAttribute(TaskAttribute.TaskType.CommandLine, "1.0.0", "download two firmwares to different SAA")]
        public static RunStatus Dual_SAA_Adapter([FileParameterAttribute("Firmware(*.*)|*.*", "Firmware File")] string File_Name, [FileParameterAttribute("Firmware(*.*)|*.*", "Firmware File")] string File_Name2)
        {
            SAA.SMBusAdapter.Discover();

            List<SAA.SMBusAdapter> adapters = SAA.SMBusAdapter.Adapters;
            Int32? low = null;
            Int32? high = null;

            // One adapter, or three, fails here before any pin is read.
            if (adapters.Count != 2)
            {
                throw new FactoryScriptErrorException("Expected two adapters.");
            }

            Plugin.Log("Found two adapters!");

            foreach (var adapter in adapters)
            {
                int index = 5;
                if (adapter.Get_Control(index).Level == SAA.LogicLevel.Low)
                {
                    // If both adapters read low, the second overwrites the first and high stays
                    // null, so the check below throws.
                    low = adapter.Number;
                    Plugin.Log("Found one with control pin 5 low");
                }
                else
                {
                    if (!high.HasValue)
                    {
                        high = adapter.Number;
                        Plugin.Log("Found one with control pin 5 high");
                    }
                    else
                    {
                        // A second high adapter means neither reads low; this throws the cancelled
                        // exception, not the error one.
                        throw new FactoryScriptCancelledException("Adapter High has already been assigned.  No adapters appear to have a control line 5 with value low.");
                    }
                }
            }

            if (!low.HasValue || !high.HasValue)
            {
                throw new FactoryScriptErrorException("Expected one adapter with control pin 5 low and one with control pin 5 high.");
            }

            // The download call names no adapter, so this default picks its target: File_Name2
            // goes to the high-pin adapter.
            SAA.SMBusAdapter.Default_Adapter_Num = high.Value;

            Manufacturing.Firmware_Download_via_Rom(File_Name2, true, Manufacturing.DataFlashOptions.Download, false, false, -1, false, ProgramFlashBlockSelection.FirmwareDefault, ProgramFlashChecksumCalculation.ChecksumUpdatedAfterMassErase, ProgramChecksumMode.Auto, false, 0, false, false, 0, 0, 0, 63);

            // File_Name then goes to the low-pin adapter, which stays the default after the task
            // returns.
            SAA.SMBusAdapter.Default_Adapter_Num = low.Value;

            Manufacturing.Firmware_Download_via_Rom(File_Name, true, Manufacturing.DataFlashOptions.Download, false, false, -1, false, ProgramFlashBlockSelection.FirmwareDefault, ProgramFlashChecksumCalculation.ChecksumUpdatedAfterMassErase, ProgramChecksumMode.Auto, false, 0, false, false, 0, 0, 0, 63);

            return new RunStatus(RunStatus.Result.Pass, "great!");
        }
    }
}
