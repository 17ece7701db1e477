/*
 * Provides static tasks that a factory script runs to set up a power-management device over
 * PMBus/SMBus. The tasks cover input power, firmware download, project configuration import and
 * validation, serial number and date, raw bus transactions, and security. Almost every task works
 * on the single current device from Plugin.Device, also exposed as Current_Factory_Device, and
 * returns a RunStatus; hard errors and operator cancellation are thrown as exceptions instead.
 * Heavier work goes to a helper class, so many tasks only map their parameters onto that call.
 * Static state persists between task calls: the running serial number, the saved ROM password and
 * the command-code override dictionary that Override_MFR_Commands clears and refills. The boolean
 * *_Visibility methods are named in ConditionalParameterVisibility attributes to decide which task
 * parameters are shown.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.TaskLibrary.Utils;
using CALTERIX.PMBus;
using CALTERIX.PMBus.Commands;
using CALTERIX.PMBus.ImportExport;
using CALTERIX.PMBus.ParameterControl.Base;
using CALTERIX.PMBus.Parts.UCD3000;
using CALTERIX.PMBus.Parts.UCD9XXX;
using CALTERIX.SAA;

namespace CALTERIX.Factory.TaskLibrary {
    using CALTERIX.Factory.Core.TaskAttributes;
    using CALTERIX.Factory.CustomerTypes;

    /// <summary>
    /// A basic set of tasks for developing a factory manufacturing script.
    /// </summary>
    public class Manufacturing {
        #region Overrides
        /// <summary>
        /// Task-facing choice for data flash handling during firmware tasks.
        /// DataFlashOptions_To_DataFlashMode converts it to the ROM-layer mode, where Partial
        /// becomes Continuous_Data_Pages. Only Partial makes the begin and final page parameters
        /// visible, through Firmware_Download_via_Rom_Data_Flash_Partial_Visibility.
        /// </summary>
        [Serializable]
        public enum DataFlashOptions { Download, Erase, Skip, Partial };

        /// <summary>
        /// Baseline command codes that Override_MFR_Commands compares each supplied code against. A
        /// code equal to its baseline is never stored as an override, so these constants decide
        /// which requests count as changes.
        /// </summary>
        private const byte DEVICE_ID_HEX = 0xFD;
        private const byte ENABLE_ROM_MODE_HEX = 0xD9;
        private const byte ENABLE_ROM_MODE_2_HEX = 0xF9;
        private const byte PARM_INFO_HEX = 0xE2;
        private const byte PARM_VALUE_HEX = 0xE3;

        /// <summary>
        /// Baseline codes for the remaining overridable commands. They play the same role as the
        /// group above: each is passed as the default_value argument of
        /// Apply_Override_If_Requested.
        /// </summary>
        private const byte CMDS_DCDC_PAGED_HEX = 0xE4;
        private const byte CMDS_DCDC_NONPAGED_HEX = 0xE5;
        private const byte CMDS_PFC_HEX = 0xE6;
        private const byte SETUP_ID_HEX = 0xE7;
        private const byte CONFIGURE_MODE_SWITCHING_HEX = 0xD1;
        private const byte LIGHT_LOAD_CONFIGURATION_HEX = 0xD2;
        private const byte FILTER_7_HEX = 0xD3;
        private const byte FILTER_SELECT_HEX = 0xD5;
        private const byte DEADBAND_CONFIG_HEX = 0xEA;
        private const byte CONSTANT_POWER_CONSTANT_CURRENT_HEX = 0xF4;
        private const byte CURRENT_SHARE_HEX = 0xF7;
        private const byte SR_ON_HEX = 0xFC;

        /// <summary>Erases the Data Flash.</summary>
        /// <remarks>NOTE: It is probably best to perform a Firmware_Update or Firmware_Download_via_Rom
        /// or further prevention of unintended writes may be desired.([Past] This will affect the PFlash
        /// checksum)</remarks>
        /// <param name="write_pflash_checksum">calculates and stores where the data flash checksum
        /// would normally go.</param>
        /// <param name="write_aa_pattern">Write an Pattern AA to the end of the each data flash page.
        /// This protects against data flash erases wiping out data.</param>
        /// <returns>status</returns>
        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Erase_Data_Flash([DefaultValue(true)] bool write_pflash_checksum, [DefaultValue(false)] bool write_aa_pattern) {
            // Passes the two task flags through and adds two fixed trailing arguments (true,
            // false) that the task user cannot change. The task reports Pass whenever the call
            // returns; any failure reaches the script only as an exception from the device layer.
            Plugin.Device.Erase_Data_Flash(write_pflash_checksum, write_aa_pattern, true, false);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>Sends all PMBus devices on the SMBus connection to program mode</summary>
        [
            Task(TaskAttribute.TaskType.Initialization, "1.0.0", "", Dependencies = "This would be put in an INITIALIZATION activity.")
        ]
        public static RunStatus Send_All_To_Program_Mode() {
            // Static call that is not tied to Plugin.Device, so it does not need a current device
            // to exist yet. Pass is returned unless the call throws.
            PMBusDevice.Send_All_To_Program_Mode();
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Takes seventeen flag/code pairs: all the flags first, then all the codes in the same
        /// order. A code takes effect only when its flag is true and it differs from the matching
        /// baseline constant. Every call rebuilds the override set from scratch, so it cannot be
        /// used to add one override on top of an earlier call.
        /// </summary>
        public static RunStatus Override_MFR_Commands(
             [DefaultValue(false)]
             bool device_id_override,

            [DefaultValue(false)]
            bool enable_rom_mode_override,

            [DefaultValue(false)]
            bool enable_rom_mode_2_override,

            [DefaultValue(false)]
            bool parm_info_override,

            [DefaultValue(false)]
            bool parm_value_override,

            [DefaultValue(false)]
            bool cmds_dcdc_paged_override,

            [DefaultValue(false)]
            bool cmds_dcdc_nonpaged_override,

            [DefaultValue(false)]
            bool cmds_pfc_override,

            [DefaultValue(false)]
            bool setup_id_override,

            [DefaultValue(false)]
            bool configure_mode_switching_override,

            [DefaultValue(false)]
            bool light_load_configuration_override,

            [DefaultValue(false)]
            bool filter_7_override,

            [DefaultValue(false)]
            bool filter_select_override,

            [DefaultValue(false)]
            bool deadband_config_override,

            [DefaultValue(false)]
            bool constant_power_constant_current_override,

            [DefaultValue(false)]
            bool current_share_override,

            [DefaultValue(false)]
            bool sr_on_override,

            byte device_id,
            byte enable_rom_mode,
            byte enable_rom_mode2,
            byte parm_info,
            byte parm_value,
            byte cmds_dcdc_paged,
            byte cmds_dcdc_nonpaged,
            byte cmds_pfc,
            byte setup_id,
            byte configure_mode_switching,
            byte light_load_configuration,
            byte filter_7,
            byte filter_select,
            byte deadband_config,
            byte constant_power_constant_current,
            byte current_share,
            byte sr_on
           ) {
            // Clearing first means overrides from any earlier call are dropped. A call with every
            // flag false leaves the dictionary empty.
            PMBusAPI.Override_Command_Dictionary.Clear();
            // Worked case: device_id_override = true with device_id = 0xFD equals DEVICE_ID_HEX,
            // so nothing is stored. With device_id = 0xFE the entry for CommandID.DEVICE_ID is set
            // to 0xFE and a log line is written.
            Apply_Override_If_Requested(device_id_override, device_id, DEVICE_ID_HEX, CommandID.DEVICE_ID);
            Apply_Override_If_Requested(enable_rom_mode_override, enable_rom_mode, ENABLE_ROM_MODE_HEX, CommandID.ENABLE_ROM_MODE);
            Apply_Override_If_Requested(enable_rom_mode_2_override, enable_rom_mode2, ENABLE_ROM_MODE_2_HEX, CommandID.ENABLE_ROM_MODE_2);
            Apply_Override_If_Requested(parm_info_override, parm_info, PARM_INFO_HEX, CommandID.PARM_INFO);
            Apply_Override_If_Requested(parm_value_override, parm_value, PARM_VALUE_HEX, CommandID.PARM_VALUE);
            // The nonpaged entry is applied before the paged one, unlike the parameter order. Each
            // call writes a different dictionary key, so the order of these lines does not change
            // the result.
            Apply_Override_If_Requested(cmds_dcdc_nonpaged_override, cmds_dcdc_nonpaged, CMDS_DCDC_NONPAGED_HEX, CommandID.CMDS_DCDC_NONPAGED);
            Apply_Override_If_Requested(cmds_dcdc_paged_override, cmds_dcdc_paged, CMDS_DCDC_PAGED_HEX, CommandID.CMDS_DCDC_PAGED);
            Apply_Override_If_Requested(cmds_pfc_override, cmds_pfc, CMDS_PFC_HEX, CommandID.CMDS_PFC);
            Apply_Override_If_Requested(setup_id_override, setup_id, SETUP_ID_HEX, CommandID.SETUP_ID);
            Apply_Override_If_Requested(configure_mode_switching_override, configure_mode_switching, CONFIGURE_MODE_SWITCHING_HEX, CommandID.CONFIGURE_MODE_SWITCHING);
            Apply_Override_If_Requested(light_load_configuration_override, light_load_configuration, LIGHT_LOAD_CONFIGURATION_HEX, CommandID.LIGHT_LOAD_CONFIGURATION);
            Apply_Override_If_Requested(filter_7_override, filter_7, FILTER_7_HEX, CommandID.FILTER_7);
            Apply_Override_If_Requested(filter_select_override, filter_select, FILTER_SELECT_HEX, CommandID.FILTER_SELECT);
            Apply_Override_If_Requested(deadband_config_override, deadband_config, DEADBAND_CONFIG_HEX, CommandID.DEADBAND_CONFIG);
            Apply_Override_If_Requested(constant_power_constant_current_override, constant_power_constant_current, CONSTANT_POWER_CONSTANT_CURRENT_HEX, CommandID.CONSTANT_POWER_CONSTANT_CURRENT);
            Apply_Override_If_Requested(current_share_override, current_share, CURRENT_SHARE_HEX, CommandID.CURRENT_SHARE);
            Apply_Override_If_Requested(sr_on_override, sr_on, SR_ON_HEX, CommandID.SR_ON);

            // Runs after every override is in the dictionary, so the rebuilt discovery device is
            // created with the complete set. Moving this above the Apply calls would rebuild it
            // with an empty or partial set.
            PMBusDevice.Recreate_Discovery_Device();

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Both conditions must hold. A requested override whose code equals the baseline is
        /// dropped without a log line, so the dictionary only ever holds codes that differ from the
        /// constants. The log prints the code in uppercase hex with no zero padding: 0x0A appears
        /// as "0xA".
        /// </summary>
        private static void Apply_Override_If_Requested(bool is_override_requested, byte code_for_command, byte default_value, CommandID id) {
            if ((code_for_command != default_value) && (is_override_requested)) {
                Plugin.Log("Overriding " + id + " with: 0x" + code_for_command.ToString("X"));
                // The indexer assignment replaces any existing entry for the same id rather than
                // throwing as Dictionary.Add would.
                PMBusAPI.Override_Command_Dictionary[id] = code_for_command;
            }
        }

        /// <summary>
        /// Re-reads Plugin.Device on every access, so it always returns whatever device the plugin
        /// currently holds, including one rebuilt by a recreate call. The file uses this name and
        /// Plugin.Device interchangeably.
        /// </summary>
        public static PMBusDevice Current_Factory_Device { get { return Plugin.Device; } }

        #endregion

        #region Tasks

        /// <summary>
        /// NaN marks that no serial number has been assigned yet in this process. Because the field
        /// is static, successive Set_Serial_Number calls share it and produce consecutive values
        /// across units.
        /// </summary>
        static double Serial_Number = double.NaN;

        /// <summary>
        /// Holds the last password given to Save_Password_For_Program_To_ROM_Mode. That task also
        /// copies the value into PMBusUtils.ROM_Password.
        /// </summary>
        private static string Saved_Password_Program_To_Rom_Mode = null;

        /// <summary>
        /// Sets the serial number in the device to one that you specify.
        /// </summary>
        /// <param name="Automated">true=the hardware is doing this not the script so no pop-ups need to occur</param>
        /// <param name="Starting_Value">If automated, this value will set the serial number</param>
        /// <param name="Increment">If automated, this will set the serial number to Starting_Value +/- Increment</param>
        /// <returns></returns>
        /// <remarks>NOTE: This command should occur before the STORE_DEFAULT_ALL.</remarks>

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Serial_Number([DefaultValue(false)] bool Automated, [DefaultValue(5000)] double Starting_Value, [DefaultValue(1)] double Increment) {
            // A null command object means the device has no MFR_SERIAL support. The check runs
            // before the static counter is touched, so an unsupported device does not advance the
            // sequence.
            if (Current_Factory_Device.Commands.MFR_SERIAL() == null) {
                throw new Exception("this device does not support the MFR_SERIAL command; Set_Serial_Number task not supported");
            }

            // Uses Equals rather than ==. NaN == NaN is false in C#, but double.Equals treats NaN
            // as equal to NaN, so this is what detects the first call. Trace with Starting_Value
            // 5000 and Increment 1: the first call gives 5000, the second 5001 and the third 5002.
            // A negative Increment counts down.
            if (Serial_Number.Equals(double.NaN)) {
                Serial_Number = Starting_Value;
            }
            else {
                Serial_Number = Serial_Number + Increment;
            }

            // In manual mode the dialog is pre-filled with the computed value. Whatever the
            // operator enters replaces it and becomes the base for the next increment. For
            // example, computed 5001, entered 7000, next call proposes 7001.
            if (!Automated) {
                Plugin.GetDoubleResult result = Plugin.Get_Double("Enter serial number of EVM.\n\nNOTE:Disregard any initial letters.  Enter the numbers only.", "Device serial number", "", null, null, Serial_Number);

                if (result.Cancelled) {
                    throw new FactoryScriptCancelledException("User cancelled on entering serial number");
                }

                Serial_Number = result.Value;
            }

            Plugin.Log("Serial number: " + Serial_Number);
            // The double is written as its string form, so 5000 becomes "5000". The value read
            // back from the device, not the local double, is what goes into Plugin.Serial_Number.
            Current_Factory_Device.Commands.MFR_SERIAL().Write_Force(Serial_Number.ToString());
            Plugin.Serial_Number = Current_Factory_Device.Commands.MFR_SERIAL().Latest; //For project file name to append.

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Sets the manufacturing date in the device.
        /// </summary>
        /// <param name="date_format">Provides the ability to customize the output format of the date. Defaults to yyMMdd.</param>
        /// <returns>status</returns>
        /// <remarks>NOTE: This command should occur before the STORE_DEFAULT_ALL.</remarks>
        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Manufacturing_Date([DefaultValue("yyMMdd")] string date_format) {
            // An empty or whitespace-only format falls back to yyMMdd, which yields six digits:
            // two-digit year, month and day. Any other text is used directly as a DateTime format
            // string, so an invalid pattern throws FormatException before anything is written.
            string date_string = string.Empty;

            if (date_format.Trim().Equals(string.Empty)) {
                date_string = DateTime.Now.ToString("yyMMdd");
            }
            else {
                date_string = DateTime.Now.ToString(date_format);
            }

            Plugin.Log("Manufacturing date: " + date_string);
            Current_Factory_Device.Commands.MFR_DATE().Write_Force(date_string);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Sets up the power supply's DC output voltage and current limit settings and enables output.
        /// </summary>
        /// <param name="Input_Voltage_V">exact DC source output voltage</param>
        /// <param name="Current_Limit_A">Maximum DC source output current</param>
        /// <param name="instrumented">for manual mode, choose false</param>
        /// <returns>status</returns>
        [
            Task(TaskAttribute.TaskType.Instrumented, "1.0.1", "In addition to this task you will need to follow it up with a Turn_DCSource_Output_On task as this function only configures what voltage/current the DCSource should be on.  The other task indicates when to turn it on(or in manual to connect it to the input).", Dependencies = "If instrumented, this task will need a DCSource connected.  Add source to Instrumented item.")
        ]
        public static RunStatus Power_Supply_Setting([DefaultValue(10.0)] double Input_Voltage_V, [DefaultValue(30.0)] double Current_Limit_A, [DefaultValue(true)] bool instrumented) {
            // Only passes the voltage, current limit and a fallback operator message to the
            // instrument layer; nothing here turns the source output on. When instrumented is
            // false, the message text lists the two values the operator must set by hand.
            Plugin.Instruments.Set_Input_Power(Input_Voltage_V, Current_Limit_A, instrumented, new NonInstrumentedMessage("1) Set input voltage to: " + Input_Voltage_V + " V.\n2) Set the current limit to: " + Current_Limit_A + " A.\n3) Press OK when finished.", "Power set up"));
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>
        /// Configures the ability to sequence UCD91xx the way you need to before the regular startup.
        /// </summary>
        /// <returns>passed == 0 / fail</returns>
        [Obsolete("We don't need this anymore, basically useless just provides a pop up to indicate to the user to make sure the board is in good shape.", true)]
        public static RunStatus UCD91XX_Start_Up() {
            // Obsolete with error set to true, so any code that references this method fails to
            // compile. The body only forwards the current device.
            return UCD9XXX.UCD91XX_Turn_On_Device(Current_Factory_Device);
        }

        /// <summary>Turns off the input power</summary>
        /// <param name="input_voltage_V">Input voltage to set (this is a very dumb value(tries to avoid issues with last time)</param>
        /// <param name="current_limit_A">current limit to set(this is a very dumb value(tries to avoid issues with last time))</param>
        /// <param name="instrumented">Choose false for manual</param>
        /// <param name="time_to_keep_off_ms">Period of time you want it to remain off</param>
        /// <returns>Status</returns>

        [
            Task(TaskAttribute.TaskType.Instrumented, "1.0.1", "Instead of setting the voltage=0 and the current limit=0 we are now toggling the DCSources output by giving some time in between.", Dependencies = "If instrumented requires Driver_Instrumentation task and Power_Supply initializer task for the power supply.")
        ]
        public static RunStatus Cycle_Input_Power([DefaultValue(10)] double input_voltage_V, [DefaultValue(30)] double current_limit_A, [DefaultValue(true)] bool instrumented, [DefaultValue(1000)] int time_to_keep_off_ms) {
            // The order is off, wait, program the new voltage and current limit, then on. The
            // source therefore comes back up at the new settings. The wait reuses the Pause task
            // in this class, with a default of 1000 ms.
            Plugin.Instruments.Turn_Input_Power_Off(instrumented);
            Pause(time_to_keep_off_ms);
            Plugin.Instruments.Set_Input_Power(input_voltage_V, current_limit_A, instrumented, new NonInstrumentedMessage("Turn off the power.  Turn it back on with Vin = " + input_voltage_V + " V and current limit = " + current_limit_A + " A.  Press OK when completed.", "Cycle input power"));

            Plugin.Instruments.Turn_Input_Power_On(instrumented);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>Turns device's DC input power supply on</summary>
        /// <returns>Task status</returns>
        [Task(TaskAttribute.TaskType.Instrumented, "1.0.0", "Need to turn input on in addition to setting the power")
        ]
        public static RunStatus Turn_DCSource_Output_On(bool instrumented) {
            // Only switches the source on. The voltage and current limit must already have been
            // set, for example by Power_Supply_Setting.
            Plugin.Instruments.Turn_Input_Power_On(instrumented);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>Turns device's DC input power supply off</summary>
        /// <returns>Task status</returns>
        /// <remarks>This task still exists for folks that created more advanced scripts.  Instead of using this use the Turn_off_input_power.</remarks>
        [Task(TaskAttribute.TaskType.Instrumented, "1.0.0", "Turns the output off instead of setting voltage/currentlimit to 0.")
        ]
        public static RunStatus Turn_DCSource_Output_Off(bool instrumented) {
            // Switches the source off without changing its voltage or current settings. A later
            // Turn_DCSource_Output_On therefore restores the same settings.
            Plugin.Instruments.Turn_Input_Power_Off(instrumented);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        /// <summary>Manual version of a stop conversion, basically does stop conversion to all rails and sleeps X seconds.</summary>
        /// <returns>Task passed/fail.</returns>
        [Task(TaskAttribute.TaskType.Action)]
        public static RunStatus Stop_Conversion([DefaultValue(2000)] int sleep_msecs) {
            // The stop itself and the sleep are both handled by the helper; this task only
            // supplies sleep_msecs (default 2000).
            UCD9XXX.UCD9XXX_Stop_Conversion(sleep_msecs);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [Task(TaskAttribute.TaskType.Action)]
        public static RunStatus Start_Conversion(int rail_number) {
            // rail_number is 1-based for the script and the device index is 0-based. Rail 1 maps
            // to index 0 and rail 3 to index 2. A rail_number of 0 would pass -1.
            Plugin.Device.Start_Conversion(rail_number - 1);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [Task(TaskAttribute.TaskType.Action)]
        public static RunStatus Start_Conversion_All_Rails() {
            // Walks indices 0 to Num_Outputs - 1: a four-output device gets indices 0, 1, 2 and 3.
            // With zero outputs the loop does nothing and the task still passes.
            for (int rail = 0; rail < Plugin.Device.Num_Outputs; rail++) {
                Plugin.Device.Start_Conversion(rail);
            }

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Configure_and_Validate(
            [FileParameter("ProjectFile (*.xml)|*.xml", "Project File")]
            string file_location,

            [DefaultValue(true)]
            bool store_to_flash,

            [CustomTaskPropertyType(typeof(CALTERIX.Factory.CustomerTypes.ConfigValueEditor))]
            CALTERIX.Factory.CustomerTypes.ConfigValue device_choice,

            [DefaultValue(false)]
            bool force_write_of_all
           ) {
            // Maps the single config option to three lookup inputs. Any_Address_MatchAll_Part_IDs
            // gives part match on, address match off and address -1. Matching_Address_Only gives
            // both matches on with Specific_Address. Any other option gives both off with
            // Specific_Address, which makes Load_Device_Data look up by address alone.
            bool match_part_id = ((device_choice.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Any_Address_MatchAll_Part_IDs) || (device_choice.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Matching_Address_Only));
            bool match_address = device_choice.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Matching_Address_Only;
            int specified_address = device_choice.Specific_Address;

            if (device_choice.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Any_Address_MatchAll_Part_IDs) {
                // In Load_Device_Data, -1 is outside the accepted 0..128 range, so a part-only
                // match finds the project entry by part ID regardless of address.
                specified_address = -1;
            }
            return UCD9XXX.UCD9XXX_Configuration_and_Validate(Current_Factory_Device, file_location, store_to_flash, match_part_id, match_address, specified_address, force_write_of_all);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Import_Config_and_Validate(PMBusDevice device, [DefaultValue(null)] ProjectData project_data, [DefaultValue(true)] bool store_to_flash, [DefaultValue(true)] bool force_write_of_all) {
            // The device argument is used only for these guards. All reading and writing below
            // goes to Current_Factory_Device, so the argument must equal it in both part ID and
            // address or the task throws.
            if (device == null) {
                throw new Exception(StringUtils.Format("device is null"));
            }
            if ((device.Part_ID != Current_Factory_Device.Part_ID) || (device.Address != Current_Factory_Device.Address)) {
                throw new Exception(StringUtils.Format("Incorrect device ID and address. Should be {}", Current_Factory_Device.ToString()));
            }
            Plugin.Log("Validate_Writes_With_Readback=" + Current_Factory_Device.Validate_Writes_With_Readback + " on " + Current_Factory_Device);

            Plugin.Log("Import_Config_and_Validate");
            // Fixed flags: with both matches on, Load_Device_Data finds the entry by the current
            // device's part ID and address. specified_address is not used on that path.
            bool match_part_id = true;
            bool match_address = true;
            int specified_address = -1;

            ProjectData.DeviceData device_data = Manufacturing.Load_Device_Data(Current_Factory_Device, match_part_id, match_address, specified_address, project_data); //1.31

            // A missing project entry is reported as Fail rather than thrown, so the script sees a
            // normal task failure.
            if (device_data == null) {
                return new RunStatus(RunStatus.Result.Fail, "The project data did not have an entry for device: " + Current_Factory_Device);
            }
            ProjectDataParameterImport.ValidateResult validation_result = ProjectDataParameterImport.Validate(device_data, Current_Factory_Device);

            if (validation_result == null) {
                return new RunStatus(RunStatus.Result.Fail, "Validate_Result error, couldn't find this device in the project data");
            }

            // With nothing valid to import, the task passes without writing and without the device
            // refresh at the end of the method.
            if (validation_result.Valid_Rows.Count == 0) {
                Plugin.Log("The project data did not contain any valid PMBus parameter records to import", FactoryLogger.LoggerSeverity.None, FactoryLogger.LoggerType.File);
                return new RunStatus(RunStatus.Result.Pass, null);
            }

            Plugin.Log(validation_result.Valid_Rows.Count + " valid PMBus parameters in project file, " + validation_result.Valid_Rows.Num_To_Import + " differ from device.", FactoryLogger.LoggerSeverity.None, FactoryLogger.LoggerType.File, "Summary");

            // Forcing marks every valid row for import. The import count is read again after this
            // loop and therefore reflects it. For example, with 120 valid rows of which 7 differ,
            // 7 are written normally and 120 when forced.
            if (force_write_of_all) {
                foreach (ProjectDataParameterImport.ParameterImportRow import_row in validation_result.Valid_Rows) {
                    import_row.Import = true;
                }
                Plugin.Log("Force update is true, therefore all parameters will be written to the device.");
            }

            Plugin.Log(validation_result.Valid_Rows.Num_To_Import + " parameters will be imported.");

            // Writing is skipped entirely when no row is marked, but the method still reaches the
            // device refresh and passes.
            if (validation_result.Valid_Rows.Num_To_Import > 0) {
                Plugin.Log("Writing ...", FactoryLogger.LoggerSeverity.None, FactoryLogger.LoggerType.File);

                ProjectDataParameterImport.WriteOptions options = new ProjectDataParameterImport.WriteOptions();
                options.Device = Current_Factory_Device;//Important to do this before setting the Import_Rows option as that expects Device to exist already.
                // The page count comes from the project entry's output count, not from the device.
                options.Num_Pages_In_Import = device_data.Num_Outputs;
                options.Import_Rows = validation_result.Valid_Rows;
                options.Store_To_Flash_On_Success = store_to_flash;
                options.Write_Mode = ProjectDataParameterImport.WriteMode.Current_Configuration_Not_in_ROM;
                // The device is notified with the store_to_flash choice before the write is
                // issued.
                options.Device.OnConfigImported(null, store_to_flash, null);

                // Only these two part families get special options. For them OPERATION is skipped
                // and configuration-snapshot restore is turned off. The device reset is suppressed
                // only for the first family at firmware 5.7.0 or lower, so 5.7.0 suppresses it and
                // 5.8.0 does not. Other parts keep the WriteOptions defaults.
                if (Current_Factory_Device.Part.Is_UCD92XX || Current_Factory_Device.Part.Is_UCD90XX) {
                    // Operation set to immediate in project file, results in RAM break
                    options.Skip_OPERATION = true;
                    // results in RAM checksum fail
                    options.Dont_Perform_Device_Reset = (Current_Factory_Device.Part.Is_UCD92XX && (Current_Factory_Device.Firmware.Version <= new Version(5, 7, 0)));
                    options.Restore_Configuration_Snapshot = false;
                }

                // The stats object is the only source of the result. Written and to-write counts
                // are logged but not compared, and only Num_Errors decides failure.
                ProjectDataParameterImport.WriteStats stats = Current_Factory_Device.Write(options);

                Plugin.Log("Finished: wrote " + stats.Num_Written + " of " + stats.Num_To_Write + " parameters successfully with " + stats.Num_Errors + " errors", FactoryLogger.LoggerSeverity.None, FactoryLogger.LoggerType.File, "Summary");

                // A failure returns here, before the device refresh further down, so the refresh
                // runs only on paths that reach the final Pass.
                if (stats.Num_Errors > 0) {

                    return new RunStatus(RunStatus.Result.Fail, stats.Num_Errors.ToString() + " error(s) occured while writing");
                }
            }

            // 1.31: Refresh
            Plugin.Recreate_Device_If_Necessary(); ;

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Validation)
        ]
        public static RunStatus Validate_Configuration(
            [FileParameter("Project File (*.xml)|*.xml", "Project File")]
            string file_location,

            [CustomTaskPropertyType(typeof(CALTERIX.Factory.CustomerTypes.ConfigValueEditor))]
            CALTERIX.Factory.CustomerTypes.ConfigValue config_value
           ) {

            // Part matching is on for either of two options. Any other option turns off both part
            // and address matching, which leaves Load_Device_Data to search by address alone.
            bool match_part_id = ((config_value.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Any_Address_MatchAll_Part_IDs) || (config_value.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Matching_Address_Only));
            // As in Configure_and_Validate, address matching here is turned on by the
            // Matching_Address_Only option.
            bool match_address = config_value.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Matching_Address_Only;
            int specified_address = config_value.Specific_Address;

            // As in Configure_and_Validate, -1 pushes the lookup onto the part-only branch of
            // Load_Device_Data.
            if (config_value.Config_Option == CALTERIX.Factory.CustomerTypes.ConfigValue.ConfigOption.Any_Address_MatchAll_Part_IDs) {
                specified_address = -1;
            }

            // Validation only: unlike Configure_and_Validate, there is no store flag and no
            // force-write option, so nothing is written to the device.
            return UCD9XXX.UCD9XXX_Validate_Configuration(Current_Factory_Device, file_location, match_part_id, match_address, specified_address);
        }

        /// <summary>
        /// TaskRenamedFrom lets scripts that name Firmware_Download resolve to this method. Each
        /// ConditionalParameterVisibility attribute names a static predicate further down by
        /// string, so renaming a predicate means updating these strings too.
        /// </summary>
        [
            TaskRenamedFrom("Firmware_Download", "CALTERIX.Factory.TaskLibrary", "Manufacturing", "CALTERIX.Factory.TaskLibrary", "This task has been renamed since there are now two firmware downloads. One for updating a board with firmware and one for downloading to a blank board. This one maps closer to Firmware_Update."),
            Task(TaskAttribute.TaskType.Action, "1.0.8", "Added data flash option for partial download.  user then specifies begin and end page.  Assumes one data flash or applies to the first data flash.[Past]1.0.7: Added option to allow the user to supply their own bootflash checksums to validate against what the GUI and ROM calculate.Data flash download is now the default.")
        ]
        public static RunStatus Firmware_Update(
            // This task has been renamed since there are now two firmware downloads. One for updating a board with firmware and one for downloading to a blank board. This one maps closer to Firmware_Update.
            [FileParameter("File (*.*)|*.*", "Select firmware file to flash")]
            string FileLocation,

            // 1.0.1
            [DefaultValue(UCD9XXX.ConditionForFlash.DeviceVersionIsLower)]
            UCD9XXX.ConditionForFlash Condition_For_Flash,

            [ConditionalParameterVisibility("Firmware_Update_VersionNumber_Visibility", "If Condition_For_Flash is set to DeviceVersionDiffers or DeviceVersionIsLower")]
            [DefaultValue("N/A")]
            string Version_Number,

            [DefaultValue(true)]
            bool Verify_Device_Has_Been_Trimmed,

            [DefaultValue(DataFlashOptions.Download)]
            DataFlashOptions Data_Flash_Option,

            [DefaultValue(false)]
            bool Restore_Current_Config,

            [DefaultValue(false)] // 1.0.4
            bool Display_PFLASH_Checkum_After_Download,

            // 1.0.2
            [DefaultValue(false)]
            bool Boot_Needed,

            [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(-1)]
            int Boot_Size,

            [DefaultValue(false)]
            bool Multi_Flash,

            [ConditionalParameterVisibility("Firmware_Update_Flash_Block_Visibility", "If device supports multi-flash")]
            [DefaultValue(ProgramFlashBlockSelection.ACTIVE)]
            ProgramFlashBlockSelection PFlash_Block,

            [ConditionalParameterVisibility("Firmware_Update_Pflash_Checkum_Includes_Boot_Visibility", "If boot flash is needed")]
            [DefaultValue(ProgramFlashChecksumCalculation.ONLY_APPLICATION_FLASH)]
            ProgramFlashChecksumCalculation PFlash_Checksum_From,

            [ConditionalParameterVisibility("Firmware_Update_Checksum_Mode_Visibility", "If multi flash")]
            [DefaultValue(ProgramChecksumMode.ONE_BUNDLE)]
            ProgramChecksumMode Checksum_Mode,

            // 1.0.7 Added: 
            // Option to allow the user to supply their own checksum
            [DefaultValue(false)]
            bool Validate_PFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_PFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Above_2K_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_2K_BFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_Above_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_Above_2K_BFlash_Checksum,

            // 1.0.8 Added: Partial dataflash option
            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Data_Flash_Partial_Visibility", "If Data_Flash_Option=Partial")]
            [DefaultValue(0)]
            UInt32 Data_Flash_Option_Begin_Page,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Data_Flash_Partial_Visibility", "If Data_Flash_Option=Partial")]
            [DefaultValue(63)]
            UInt32 Data_Flash_Option_Final_Page
           ) {
            // Forwards all twenty-two task parameters after the device. Version_Number comes
            // before Condition_For_Flash in the helper call, which is the reverse of their order
            // in this method's signature, so keep that swap when editing. The page range is passed
            // even when Data_Flash_Option is not Partial.
            return UCD9XXX.UCD9XXX_Firmware_Update(Current_Factory_Device,
              FileLocation,
              Version_Number,
              Condition_For_Flash,
              Verify_Device_Has_Been_Trimmed,
              Data_Flash_Option,
              Restore_Current_Config,
              Display_PFLASH_Checkum_After_Download,
              Boot_Needed,
              Boot_Size,
              Multi_Flash,
              PFlash_Block,
              PFlash_Checksum_From,
              Checksum_Mode,
              Validate_PFlash_Checksum_With_User_Checksum,
              User_PFlash_Checksum,
              Validate_2K_BFlash_Checksum_With_User_Checksum,
              User_2K_BFlash_Checksum,
              Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
              User_Above_2K_BFlash_Checksum,
              Data_Flash_Option_Begin_Page,
              Data_Flash_Option_Final_Page);
        }

        /// <summary>
        /// Overload without the page-range parameters. It is marked Obsolete without the error
        /// flag, so callers only get warnings. It pins pages 0 and 63, the same values as the newer
        /// overload's defaults.
        /// </summary>
        [Obsolete("No longer available - for backward compatibility before partial dataflash")]
        [Task(TaskAttribute.TaskType.Action, "1.0.7", "Deprecated")]
        public static RunStatus Firmware_Update(
                    // This task has been renamed since there are now two firmware downloads. One for updating a board with firmware and one for downloading to a blank board. This one maps closer to Firmware_Update.
                    [FileParameter("File (*.*)|*.*", "Select firmware file to flash")]
            string FileLocation,

                    // 1.0.1
                    [DefaultValue(UCD9XXX.ConditionForFlash.DeviceVersionIsLower)]
            UCD9XXX.ConditionForFlash Condition_For_Flash,

                    [ConditionalParameterVisibility("Firmware_Update_VersionNumber_Visibility", "If Condition_For_Flash is set to DeviceVersionDiffers or DeviceVersionIsLower")]
                    [DefaultValue("N/A")]
            string Version_Number,

                    [DefaultValue(true)]
            bool Verify_Device_Has_Been_Trimmed,

                    [DefaultValue(DataFlashOptions.Download)]
                    DataFlashOptions Data_Flash_Option,

                    [DefaultValue(false)]
            bool Restore_Current_Config,

                    [DefaultValue(false)] // 1.0.4
            bool Display_PFLASH_Checkum_After_Download,

                    // 1.0.2
                    [DefaultValue(false)]
            bool Boot_Needed,

                    [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
                    [DefaultValue(-1)]
            int Boot_Size,

                    [DefaultValue(false)]
            bool Multi_Flash,

                    [ConditionalParameterVisibility("Firmware_Update_Flash_Block_Visibility", "If device supports multi-flash")]
                    [DefaultValue(ProgramFlashBlockSelection.ACTIVE)]
            ProgramFlashBlockSelection PFlash_Block,

                    [ConditionalParameterVisibility("Firmware_Update_Pflash_Checkum_Includes_Boot_Visibility", "If boot flash is needed")]
                    [DefaultValue(ProgramFlashChecksumCalculation.ONLY_APPLICATION_FLASH)]
            ProgramFlashChecksumCalculation PFlash_Checksum_From,

                    [ConditionalParameterVisibility("Firmware_Update_Checksum_Mode_Visibility", "If multi flash")]
                    [DefaultValue(ProgramChecksumMode.ONE_BUNDLE)]
            ProgramChecksumMode Checksum_Mode,

                    // 1.0.7 Added: 
                    // Option to allow the user to supply their own checksum
                    [DefaultValue(false)]
            bool Validate_PFlash_Checksum_With_User_Checksum,

                    [ConditionalParameterVisibility("Firmware_Update_User_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
                    [DefaultValue(0)]
            UInt64 User_PFlash_Checksum,

                    [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
                    [DefaultValue(false)]
            bool Validate_2K_BFlash_Checksum_With_User_Checksum,

                    [ConditionalParameterVisibility("Firmware_Update_Above_2K_Boot_Size_Visibility", "If boot is needed")]
                    [DefaultValue(false)]
            bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,

                    [ConditionalParameterVisibility("Firmware_Update_User_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
                    [DefaultValue(0)]
                    UInt64 User_2K_BFlash_Checksum,

                    [ConditionalParameterVisibility("Firmware_Update_User_Above_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
                    [DefaultValue(0)]
                    UInt64 User_Above_2K_BFlash_Checksum
                    ) {
            // Identical forwarding to the newer overload, except that the last two arguments are
            // fixed at 0 and 63.
            return UCD9XXX.UCD9XXX_Firmware_Update(Current_Factory_Device,
              FileLocation,
              Version_Number,
              Condition_For_Flash,
              Verify_Device_Has_Been_Trimmed,
              Data_Flash_Option,
              Restore_Current_Config,
              Display_PFLASH_Checkum_After_Download,
              Boot_Needed,
              Boot_Size,
              Multi_Flash,
              PFlash_Block,
              PFlash_Checksum_From,
              Checksum_Mode,
              Validate_PFlash_Checksum_With_User_Checksum,
              User_PFlash_Checksum,
              Validate_2K_BFlash_Checksum_With_User_Checksum,
              User_2K_BFlash_Checksum,
              Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
              User_Above_2K_BFlash_Checksum,
              0,
              63);
        }

        /// <summary>
        /// Each visibility predicate takes the value of its controlling task parameter and returns
        /// true when the dependent parameter should be shown. This one simply mirrors Boot_Needed.
        /// </summary>
        public static bool Firmware_Download_via_Rom_Pflash_Checkum_Includes_Boot_Visibility(bool Boot_Needed) {
            return Boot_Needed;
        }

        /// <summary>
        /// Inverse mapping: the skip option is shown only when program_mode is false, which is the
        /// only case where the read tasks check for a ROM device.
        /// </summary>
        public static bool Read_Skip_If_Read_Failed_For_Rom_Mode_Visibility(bool program_mode) {
            return !program_mode;
        }

        public static bool Firmware_Download_via_Rom_Flash_Block_Visibility(bool Multi_Flash) {
            return Multi_Flash;
        }

        public static bool Firmware_Download_via_Rom_User_Checksum_Visibility(bool Validate_PFlash_Checksum_With_User_Checksum) {
            return Validate_PFlash_Checksum_With_User_Checksum;
        }

        // 1.0.8
        public static bool Firmware_Download_via_Rom_Data_Flash_Partial_Visibility(DataFlashOptions Data_Flash_Option) {
            // Only Partial shows the begin and final page parameters. Download, Erase and Skip
            // hide them.
            return Data_Flash_Option == DataFlashOptions.Partial;
        }

        public static bool Firmware_Update_User_Checksum_Visibility(bool Validate_PFlash_Checksum_With_User_Checksum) {
            return Validate_PFlash_Checksum_With_User_Checksum;
        }

        public static bool Firmware_Update_User_Above_2K_Boot_Checksum_Visibility(bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum, bool Boot_Needed, int Boot_Size) {
            // All three conditions are required. With both flags true, a Boot_Size of 2 hides the
            // checksum field, 4 shows it, and the default -1 hides it.
            return Validate_Above_2K_BFlash_Checksum_With_User_Checksum && Boot_Needed && Boot_Size > 2;
        }

        public static bool Firmware_Update_User_2K_Boot_Checksum_Visibility(bool Validate_2K_BFlash_Checksum_With_User_Checksum, bool Boot_Needed, int Boot_Size) {
            // Combines the two flags with a non-short-circuit &, which gives the same result as &&
            // for bools. Boot_Size is not consulted here, unlike the above-2K predicate.
            return Validate_2K_BFlash_Checksum_With_User_Checksum & Boot_Needed;
        }

        public static bool Firmware_Update_Above_2K_Boot_Size_Visibility(bool Boot_Needed, int Boot_Size) {
            // Shows the above-2K checkbox only when boot is needed and Boot_Size is greater than
            // 2. The default Boot_Size of -1 keeps it hidden.
            return Boot_Needed && Boot_Size > 2;
        }

        /// <summary>
        /// The multi-flash predicates for both firmware tasks return Multi_Flash unchanged. The
        /// block and checksum-mode parameters therefore appear together.
        /// </summary>
        public static bool Firmware_Download_via_Rom_Checksum_Mode_Visibility(bool Multi_Flash) {
            return Multi_Flash;
        }

        public static bool Firmware_Download_via_Rom_Boot_Size_Visibility(bool Boot_Needed) {
            return Boot_Needed;
        }

        public static bool Firmware_Update_Pflash_Checkum_Includes_Boot_Visibility(bool Boot_Needed) {
            return Boot_Needed;
        }

        public static bool Firmware_Update_Flash_Block_Visibility(bool Multi_Flash) {
            return Multi_Flash;
        }

        public static bool Firmware_Update_Checksum_Mode_Visibility(bool Multi_Flash) {
            return Multi_Flash;
        }

        public static bool Firmware_Update_Boot_Size_Visibility(bool Boot_Needed) {
            return Boot_Needed;
        }

        public static bool Firmware_Update_VersionNumber_Visibility(UCD9XXX.ConditionForFlash Condition_For_Flash) {
            // The version field is shown for every flash condition except AllowAlways.
            return (Condition_For_Flash) != UCD9XXX.ConditionForFlash.AllowAlways;
        }

        [Task(TaskAttribute.TaskType.Action)]
        public static RunStatus Send_Any_Device_To_ROM(PartID part_id, int address, [DefaultValue(true)] bool pass_if_specified_device_not_present) {
            // Wraps the single address into an include-only list. The (byte) cast truncates
            // out-of-range values, so 300 becomes 44 and -1 becomes 255.
            return Send_Any_Device_To_ROM2(part_id, new AddressesToIncludeOrExclude(AddressesToIncludeOrExclude.AddressMode.Only_Send_These_Addresses, new byte[] { (byte)address }), pass_if_specified_device_not_present);
        }

        [Task(TaskAttribute.TaskType.Action)]
        public static RunStatus Send_Any_Device_To_ROM2(
            [DefaultValue(PartID.None)] PartID part_id,
            [CustomTaskPropertyType(typeof(AddressesToIncludeOrExcludeEditor))] AddressesToIncludeOrExclude address_to_include_or_exclude,
            [DefaultValue(true)] bool pass_if_no_devices_sent_to_rom) {
            // The adapter is attached before discovery so that the scan below has a bus to use.
            UCD9XXX.Attach_SMBus_Adapter_If_None();
            if (address_to_include_or_exclude.Addresses == null) address_to_include_or_exclude.Addresses = new byte[] { }; // prevent nulls because params cant default to empty arrays
            // An include-only list must name at least one address. An exclude list may be empty,
            // which means every discovered device is a candidate.
            if ((address_to_include_or_exclude.Address_Mode == AddressesToIncludeOrExclude.AddressMode.Only_Send_These_Addresses)
             && (address_to_include_or_exclude.Addresses.Length == 0)) {
                throw new TIArgumentException("In Only_Send_These_Addresses mode, you must specify at least one device (PMBus) address; but the address list is empty");
            }

            string address_list_as_string = StringUtils.Pluralize(address_to_include_or_exclude.Addresses.Length, "address") + " " + StringUtils.Join(",", address_to_include_or_exclude.Addresses);

            // Discovery is limited to the include list or told to skip the exclude list. It is
            // asked not to send devices to program mode, so scanning leaves device modes
            // unchanged.
            PMBusDevice.DiscoverOptions discover_options = new PMBusDevice.DiscoverOptions();
            Plugin.Log("Scanning for program mode devices that can be sent to ROM ...");
            if (address_to_include_or_exclude.Address_Mode == AddressesToIncludeOrExclude.AddressMode.Only_Send_These_Addresses) {
                Plugin.Log("   Only devices at " + address_list_as_string + " will be sent to ROM");
                discover_options.Addresses_To_Scan = address_to_include_or_exclude.Addresses;
            }
            else {
                Plugin.Log("   All devices EXCEPT for devices at " + address_list_as_string + " will be sent to ROM");
                discover_options.Addresses_To_Skip = address_to_include_or_exclude.Addresses;
            }
            if (part_id == PartID.None) {
                Plugin.Log("   Will match any ROM-capable device (any part ID)");
            }
            else {
                Plugin.Log("   Only devices that are a " + part_id + " will be sent to ROM");
            }
            discover_options.Send_Devices_To_Program_Mode = false;
            PMBusDevice.Discover(discover_options);

            // The loop below walks PMBusDevice.Devices after Discover, testing each device in
            // turn: part filter, then firmware-download support, then the address rule.
            Plugin.Log("Found " + StringUtils.Pluralize(PMBusDevice.Devices.Count, "device", true) + " devices that Fusion supports");

            int sent_count = 0;
            foreach (PMBusDevice device in PMBusDevice.Devices) {
                // With a part filter set, a device is skipped when its part differs and the
                // filter is an actual part, so a filter that names a real part skips devices of
                // other parts here.
                if ((part_id != PartID.None) && (device.Part_ID != part_id) && (Part.Is_Actual_Part(part_id))) {
                    Plugin.Log("SKIPPED " + device.ToString(DeviceFormat.Medium) + ": is not a " + part_id);
                }
                else if (!device.Part.IC.Has_Firmware_Download) {
                    Plugin.Log("SKIPPED " + device.ToString(DeviceFormat.Medium) + ": device does not support ROM mode");
                }
                else {
                    // The address rule is applied again even though discovery was already limited.
                    // For example, with exclude-mode list {0x58}, a device at 0x58 is skipped and
                    // one at 0x59 is sent.
                    bool is_match_in_address_list = Array.IndexOf(address_to_include_or_exclude.Addresses, device.Address) >= 0;
                    if ((is_match_in_address_list && (address_to_include_or_exclude.Address_Mode == AddressesToIncludeOrExclude.AddressMode.Only_Send_These_Addresses))
                     || (!is_match_in_address_list && (address_to_include_or_exclude.Address_Mode == AddressesToIncludeOrExclude.AddressMode.Send_All_Except_These_Addresses))) {
                        Plugin.Log("MATCH: " + device.ToString(DeviceFormat.Medium));
                        // A failure on any one device wraps the error and stops the loop. Devices
                        // already sent earlier in the loop are not reverted.
                        try {
                            RomApi rom_api = RomApi.Create(device);
                            rom_api.Send_To_ROM_Mode(device);
                            Plugin.Log("Sent device to ROM mode");
                            sent_count++;
                        }
                        catch (Exception e) {
                            throw new TIException(e, "found {}, but could not send to ROM Mode", device);
                        }
                    }
                    else {
                        Plugin.Log("SKIPPED " + device.ToString(DeviceFormat.Medium) + ": does not match address criteria");
                    }

                }
            }
            // Any successful send gives Pass with a count. With none sent,
            // pass_if_no_devices_sent_to_rom decides between Pass with the message and a thrown
            // exception.
            if (sent_count > 0) {
                return new RunStatus(RunStatus.Result.Pass, "Sent " + StringUtils.Pluralize(sent_count, "device", true) + " to ROM mode");
            }
            else {
                string error_message = "No devices found matching criteria to send to ROM mode";
                if (pass_if_no_devices_sent_to_rom) {
                    return new RunStatus(RunStatus.Result.Pass, error_message);
                }
                else {
                    throw new Exception(error_message);
                }
            }
        }

        /// <summary>
        /// Unlike Firmware_Update, no device is passed to the helper, and there is no flash
        /// condition, version or restore-config parameter. Some parameters borrow the
        /// Firmware_Update_* visibility predicates.
        /// </summary>
        [
            Task(TaskAttribute.TaskType.Action, "1.0.8", "Added option for partial data flash download.  If selected need to specify start and final page.[Past]1.0.7 Added option to allow the user to supply their own bootflash checksums to validate against what the GUI and ROM calculate.Data flash download is now the default.", Dependencies = "Should be placed in an INITIALIZATION activity.")
        ]
        public static RunStatus Firmware_Download_via_Rom(
            [FileParameter("Firmware(*.*)|*.*", "Firmware File")]
            string File_Name,

            // 1.0.4
            [DefaultValue(true)]
            bool Verify_Device_Has_Been_Trimmed,

            [DefaultValue(DataFlashOptions.Download)]
            DataFlashOptions Data_Flash_Option,

            [DefaultValue(false)] // 1.0.4
            bool Display_PFLASH_Checkum_After_Download,

            // 1.0.2
            [DefaultValue(false)]
            bool Boot_Needed,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(-1)]
            int Boot_Size,

            [DefaultValue(false)]
            bool Multi_Flash,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Flash_Block_Visibility", "If device supports multi-flash")]
            [DefaultValue(ProgramFlashBlockSelection.ACTIVE)]
            ProgramFlashBlockSelection PFlash_Block,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Pflash_Checkum_Includes_Boot_Visibility", "If boot flash is needed")]
            [DefaultValue(ProgramFlashChecksumCalculation.ONLY_APPLICATION_FLASH)]
            ProgramFlashChecksumCalculation PFlash_Checksum_From,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Checksum_Mode_Visibility", "If multi flash")]
            [DefaultValue(ProgramChecksumMode.ONE_BUNDLE)]
            ProgramChecksumMode Checksum_Mode,

            // 1.0.7 Added: 
            // Option to allow the user to supply their own checksum
            [DefaultValue(false)]
            bool Validate_PFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_User_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_PFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Above_2K_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_2K_BFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_Above_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_Above_2K_BFlash_Checksum,

            // 1.0.8, option to partial download data flash
            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Data_Flash_Partial_Visibility", "If Data_Flash_Option=Partial")]
            [DefaultValue(0)]
            UInt32 Data_Flash_Option_Begin_Page,
            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Data_Flash_Partial_Visibility", "If Data_Flash_Option=Partial")]
            [DefaultValue(63)]
            UInt32 Data_Flash_Option_Final_Page
            ) {
            // Passes seventeen parameters in signature order. The page range is passed whatever
            // Data_Flash_Option is.
            return UCD9XXX.UCD9XXX_Firmware_Download_via_Rom(File_Name,
              Verify_Device_Has_Been_Trimmed,
              Data_Flash_Option,
              Display_PFLASH_Checkum_After_Download,
              Boot_Needed,
              Boot_Size,
              Multi_Flash,
              PFlash_Block,
              PFlash_Checksum_From,
              Checksum_Mode,
              Validate_PFlash_Checksum_With_User_Checksum,
              User_PFlash_Checksum,
              Validate_2K_BFlash_Checksum_With_User_Checksum,
              User_2K_BFlash_Checksum,
              Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
              User_Above_2K_BFlash_Checksum,
              Data_Flash_Option_Begin_Page,
              Data_Flash_Option_Final_Page);
        }

        /// <summary>
        /// Obsolete overload with warnings only. It forwards the same values and pins the page
        /// range to 0 and 63.
        /// </summary>
        [Obsolete("No longer used - for backward compatibility")]
        [Task(TaskAttribute.TaskType.Action, "1.0.7", "Deprecated")]
        public static RunStatus Firmware_Download_via_Rom(
            [FileParameter("Firmware(*.*)|*.*", "Firmware File")]
            string File_Name,

            // 1.0.4
            [DefaultValue(true)]
            bool Verify_Device_Has_Been_Trimmed,

            [DefaultValue(DataFlashOptions.Download)]
            DataFlashOptions Data_Flash_Option,

            [DefaultValue(false)] // 1.0.4
            bool Display_PFLASH_Checkum_After_Download,

            // 1.0.2
            [DefaultValue(false)]
            bool Boot_Needed,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(-1)]
            int Boot_Size,

            [DefaultValue(false)]
            bool Multi_Flash,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Flash_Block_Visibility", "If device supports multi-flash")]
            [DefaultValue(ProgramFlashBlockSelection.ACTIVE)]
            ProgramFlashBlockSelection PFlash_Block,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Pflash_Checkum_Includes_Boot_Visibility", "If boot flash is needed")]
            [DefaultValue(ProgramFlashChecksumCalculation.ONLY_APPLICATION_FLASH)]
            ProgramFlashChecksumCalculation PFlash_Checksum_From,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_Checksum_Mode_Visibility", "If multi flash")]
            [DefaultValue(ProgramChecksumMode.ONE_BUNDLE)]
            ProgramChecksumMode Checksum_Mode,

            // 1.0.7 Added: 
            // Option to allow the user to supply their own checksum
            [DefaultValue(false)]
            bool Validate_PFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Download_via_Rom_User_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_PFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_Above_2K_Boot_Size_Visibility", "If boot is needed")]
            [DefaultValue(false)]
            bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_2K_BFlash_Checksum,

            [ConditionalParameterVisibility("Firmware_Update_User_Above_2K_Boot_Checksum_Visibility", "If Validate_Checksum_With_User_Checksum=true")]
            [DefaultValue(0)]
            UInt64 User_Above_2K_BFlash_Checksum
            ) {
            return UCD9XXX.UCD9XXX_Firmware_Download_via_Rom(File_Name,
              Verify_Device_Has_Been_Trimmed,
              Data_Flash_Option,
              Display_PFLASH_Checkum_After_Download,
              Boot_Needed,
              Boot_Size,
              Multi_Flash,
              PFlash_Block,
              PFlash_Checksum_From,
              Checksum_Mode,
              Validate_PFlash_Checksum_With_User_Checksum,
              User_PFlash_Checksum,
              Validate_2K_BFlash_Checksum_With_User_Checksum,
              User_2K_BFlash_Checksum,
              Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
              User_Above_2K_BFlash_Checksum,
              0,
              63);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "sends command byte", Dependencies = "")
        ]
        public static RunStatus Send_Byte(byte cmd_byte, [DefaultValue(true)] bool program_mode) {
            // Each raw-bus wrapper targets the current device's address when program_mode is true
            // and the fixed address 0x0B otherwise. It then delegates to the matching *_General
            // task.
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);

            return Send_Byte_General(cmd_byte, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "sends command byte to address over SAA", Dependencies = "")
        ]
        public static RunStatus Send_Byte_General(byte cmd_byte, byte address) {
            // Pass is reported unless the adapter call throws; its return value is not inspected
            // here.
            SMBusAdapter.Adapter.Send_Byte(address, cmd_byte);
            // Hex is unpadded: address 0x58 with command 0x03 is reported as "SendByte( 0x58,
            // 0x3)".
            return new RunStatus(RunStatus.Result.Pass, "SendByte( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ")");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a byte", Dependencies = "")
        ]
        public static RunStatus Write_Byte(byte cmd_byte, byte data, [DefaultValue(true)] bool program_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);

            return Write_Byte_General(cmd_byte, data, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a byte to the address specified", Dependencies = "")
        ]
        public static RunStatus Write_Byte_General(byte cmd_byte, byte data, byte address) {
            // As with Send_Byte_General, only an exception from the adapter stops the Pass result.
            SMBusAdapter.Adapter.Write_Byte(address, cmd_byte, data);

            return new RunStatus(RunStatus.Result.Pass, "WriteByte( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ", 0x" + data.ToString("X") + ")");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a block", Dependencies = "Assumes SAA Adapter.")
        ]
        public static RunStatus Write_Block(byte cmd_byte, string hex_data, [DefaultValue(true)] bool program_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);

            return Write_Block_General(cmd_byte, hex_data, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a block to the address specified", Dependencies = "Assumes SAA Adapter.")
        ]
        public static RunStatus Write_Block_General(byte cmd_byte, string hex_data, byte address) {
            // hex_data is handed to the adapter as text, so parsing and length handling happen in
            // the adapter, not here.
            SMBusAdapter.Adapter.Write_Block(address, cmd_byte, hex_data);

            return new RunStatus(RunStatus.Result.Pass, "WriteByte( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ", " + hex_data + "(hex))");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a word", Dependencies = "Assumes SAA Adapter.")
        ]
        public static RunStatus Write_Word(byte cmd_byte, string hex_data, [DefaultValue(true)] bool program_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);

            return Write_Word_General(cmd_byte, hex_data, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "writes a block to the address specified", Dependencies = "Assumes SAA Adapter.")
        ]
        public static RunStatus Write_Word_General(byte cmd_byte, string hex_data, byte address) {
            // The word data also goes to the adapter as text, so the byte order of hex_data
            // follows the adapter's parsing.
            SMBusAdapter.Adapter.Write_Word(address, cmd_byte, hex_data);

            return new RunStatus(RunStatus.Result.Pass, "WriteByte( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ", " + hex_data + "(hex))");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "If program mode is false, meaning ROM mode you have the option to skip if the task is run and the device was in Program mode", Dependencies = "")
        ]
        public static RunStatus Read_Byte(byte cmd_byte, byte expected_value, bool program_mode, [ConditionalParameterVisibility("Read_Skip_If_Read_Failed_For_Rom_Mode_Visibility", "If program_mode is false")][DefaultValue(false)] bool skip_if_device_not_in_rom_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);
            // The ROM check runs only when program_mode is false. If no ROM device is detected,
            // the task returns Skipped when the skip option is set and throws otherwise. In
            // program mode no detection is attempted.
            if (!program_mode && Get_ROM_API() == null) { // return if not able to detect ROM device
                if (skip_if_device_not_in_rom_mode) {
                    return new RunStatus(RunStatus.Result.Skipped, "ROM could not be detected - continuing without error since skip_if_read_failed_for_rom_mode =true");
                }
                else {
                    throw new FactoryScriptErrorException("ROM could not be detected.");
                }
            }
            return Read_Byte_General(cmd_byte, expected_value, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "", Dependencies = "")
        ]
        public static RunStatus Read_Byte_General(byte cmd_byte, byte expected_value, byte address) {
            byte data;

            // A successful read must match exactly. A mismatch throws rather than returning Fail,
            // so the script treats it as an error and not an ordinary failed check.
            if (SMBusAdapter.Adapter.Read_Byte(address, cmd_byte, out data) == SAAStatus.Success) {
                if (expected_value == data) {

                    return new RunStatus(RunStatus.Result.Pass, "Read_Byte value equals expected value of: 0x" + data.ToString("X"));
                }
                else {
                    throw new FactoryScriptErrorException("Read_Byte value of: 0x" + data.ToString("X") + " does not equal expected_value: 0x" + expected_value.ToString("X"));
                }
            }
            else {
                throw new FactoryScriptErrorException("Unable to read byte from device.");
            }
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "I2CWrites to the address specified", Dependencies = "Assumes SAA Adapter.")
        ]
        public static RunStatus Write_I2C_General(byte cmd_byte, string hex_data, byte address) {
            // Parsing errors become a Fail status with the original message instead of an
            // exception. Input that parses to no bytes also fails, so the adapter is only called
            // with at least one byte.
            byte[] data = null;
            try {
                data = BitUtils.Parse_Hex_Bytes(hex_data, false, false);
            }
            catch (Exception e) {
                return new RunStatus(RunStatus.Result.Fail, e.Message + ": I2CWrite( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ", " + hex_data + "(hex))");
            }

            if (data == null || data.Length == 0) {
                return new RunStatus(RunStatus.Result.Fail, "Invalid hex data");
            }

            SMBusAdapter.Adapter.I2C_Write(address, cmd_byte, data);

            return new RunStatus(RunStatus.Result.Pass, "I2CWrite( 0x" + address.ToString("X") + ", 0x" + cmd_byte.ToString("X") + ", " + hex_data + "(hex))");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "", Dependencies = "")
        ]
        public static RunStatus Read_I2C_General(byte cmd_byte, int number_of_bytes, string expected_hex_value, byte address) {
            // A null result or a bus failure throws. An empty expected value, or one that parses
            // to no bytes, means no comparison and Pass. Otherwise length and content must both
            // match: expected "0102" against three read bytes fails on length alone.
            BlockEncodedResult result = SMBusAdapter.Adapter.I2C_Read(address, cmd_byte, number_of_bytes);

            if ((result != null) && (result.SAA_Status == SAAStatus.Success)) {
                if (!string.IsNullOrEmpty(expected_hex_value)) {
                    byte[] expected_data;
                    // Unlike Write_I2C_General, this parse is not wrapped, so a malformed expected
                    // value throws.
                    expected_data = BitUtils.Parse_Hex_Bytes(expected_hex_value, false, false);

                    if (expected_data != null && expected_data.Length != 0) {
                        if (result.Bytes != null) {
                            bool compare = false;
                            if (result.Bytes.Length == expected_data.Length) {
                                compare = result.Bytes.SequenceEqual(expected_data);
                            }
                            if (compare) {
                                return new RunStatus(RunStatus.Result.Pass, "I2CRead value equals expected value of: " + expected_hex_value);
                            }
                            else {
                                return new RunStatus(RunStatus.Result.Fail, StringUtils.Format("I2CRead value ({}) is not equals expected value of: {}", BitUtils.Format_Hex(result.Bytes), expected_hex_value));
                            }
                        }
                        else {
                            return new RunStatus(RunStatus.Result.Fail, StringUtils.Format("I2CRead value is null and is not equals expected value of: {}", expected_hex_value));
                        }
                    }
                }
                return new RunStatus(RunStatus.Result.Pass, "");
            }
            else {
                throw new FactoryScriptErrorException("Unable to perform I2CRead from device.");
            }
        }

        /// <summary>
        /// Creates a RomApi without a device to see whether a ROM-mode device responds. A null
        /// return is logged under the Firmware category and passed back for the caller to handle.
        /// </summary>
        private static RomApi Get_ROM_API() {
            RomApi ret = RomApi.Create();
            if (ret == null) {
                Plugin.Log("ROM could not be detected.", "Firmware");
            }
            return ret;
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "If program mode is false, meaning ROM mode you have the option to skip if the task is run and the device was in Program mode", Dependencies = "")
        ]
        public static RunStatus Read_Block(byte cmd_byte, string expected_hex_value, bool program_mode, [ConditionalParameterVisibility("Read_Skip_If_Read_Failed_For_Rom_Mode_Visibility", "If program_mode is false")][DefaultValue(false)] bool skip_if_device_not_in_rom_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);
            if (!program_mode && Get_ROM_API() == null) { // return if not able to detect ROM device
                if (skip_if_device_not_in_rom_mode) {
                    return new RunStatus(RunStatus.Result.Skipped, "ROM could not be detected - continuing without error since skip_if_read_failed_for_rom_mode =true");
                }
                else {
                    throw new FactoryScriptErrorException("ROM could not be detected.");
                }
            }
            return Read_Block_General(cmd_byte, expected_hex_value, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "", Dependencies = "")
        ]
        public static RunStatus Read_Block_General(byte cmd_byte, string expected_hex_value, byte address) {
            byte[] data;

            if (SMBusAdapter.Adapter.Read_Block(address, cmd_byte, out data) == SAAStatus.Success) {
                // Both sides go through the same formatter and then lose every leading '0' and 'x'
                // character. Leading zero digits therefore do not affect the comparison: formatted
                // values "0x0012" and "0x12" both become "12". A mismatch throws.
                string expectedString = BitUtils.Format_Hex(BitUtils.Parse_Hex_Bytes(expected_hex_value, false, false)).TrimStart('0', 'x');
                string actualString = BitUtils.Format_Hex(data).TrimStart('0', 'x');

                if (expectedString == actualString) {
                    return new RunStatus(RunStatus.Result.Pass, "Read_Block value equals expected value of: " + actualString);
                }
                else {
                    throw new FactoryScriptErrorException("Read_Block value of: " + actualString + " does not equal expected_value: " + expectedString);
                }
            }
            else {
                throw new FactoryScriptErrorException("Unable to read block from device.");
            }
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "If program mode is false, meaning ROM mode you have the option to skip if the task is run and the device was in Program mode", Dependencies = "")
        ]
        public static RunStatus Read_Word(byte cmd_byte, string expected_hex_value, bool program_mode, [ConditionalParameterVisibility("Read_Skip_If_Read_Failed_For_Rom_Mode_Visibility", "If program_mode is false")][DefaultValue(false)] bool skip_if_device_not_in_rom_mode) {
            byte address = ((program_mode) ? Plugin.Device.Address : (byte)0x0B);
            if (!program_mode && Get_ROM_API() == null) { // return if not able to detect ROM device
                if (skip_if_device_not_in_rom_mode) {
                    return new RunStatus(RunStatus.Result.Skipped, "ROM could not be detected - continuing without error since skip_if_read_failed_for_rom_mode =true");
                }
                else {
                    throw new FactoryScriptErrorException("ROM could not be detected.");
                }
            }
            return Read_Word_General(cmd_byte, expected_hex_value, address);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "", Dependencies = "")
        ]
        public static RunStatus Read_Word_General(byte cmd_byte, string expected_hex_value, byte address) {
            byte lsb;
            byte msb;

            if (SMBusAdapter.Adapter.Read_Word(address, cmd_byte, out msb, out lsb) == SAAStatus.Success) {
                string expectedString = BitUtils.Format_Hex(BitUtils.Parse_Hex_Bytes(expected_hex_value, false, false)).TrimStart('0', 'x');
                // The word is rebuilt low byte first, so the expected hex must be written that
                // way. A read giving msb 0x12 and lsb 0x34 compares as bytes 34 then 12.
                string actualString = BitUtils.Format_Hex(new byte[] { lsb, msb }).TrimStart('0', 'x');

                if (expectedString == actualString) {
                    return new RunStatus(RunStatus.Result.Pass, "Read_Word value equals expected value of: " + actualString);
                }
                else {
                    throw new FactoryScriptErrorException("Read_Word value of: " + actualString + " does not equal expected_value: " + expectedString);
                }
            }
            else {
                throw new FactoryScriptErrorException("Unable to read word from device.");
            }
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.0", "Support custom mode in the MFR GUI.", Dependencies = "Should be placed in an INITIALIZATION Activity.")
        ]
        public static RunStatus Enable_Custom_Mode(string password) {
            // A None result means the password was not recognized. The task fails and the
            // discovery device is not rebuilt. On success the rebuild runs so the new mode is in
            // effect for later discovery.
            CustomerFeatureMode result = PMBusAPI.Enable_Customer_Feature_Mode(password);

            if (result == CustomerFeatureMode.None) {
                return new RunStatus(RunStatus.Result.Fail, "Invalid password as it was not recognized.");
            }

            PMBusDevice.Recreate_Discovery_Device();
            return new RunStatus(RunStatus.Result.Pass, "Custom mode set to: " + result);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "renamed task to indicate Program mode to ROM mode and updated description of parameter.", Dependencies = "Should be used with tasks that cause the device to go to ROM mode from Program mode.."),
            TaskRenamedFrom("Save_Password_For_ROM_To_Program_Mode", "name of task was inaccurate should say from Program to ROM mode")
        ]
        public static RunStatus Save_Password_For_Program_To_ROM_Mode(string Password) {
            // Sets both the local static field and PMBusUtils.ROM_Password. The value persists for
            // later ROM transitions until another call replaces it.
            Saved_Password_Program_To_Rom_Mode = Password;
            PMBusUtils.ROM_Password = Saved_Password_Program_To_Rom_Mode;
            return new RunStatus(RunStatus.Result.Pass, "Password saved and will be used to go to ROM mode when needed.");
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "Added option to display_PFLASH_checksum")
        ]
        public static RunStatus Confirm_Device([DefaultValue(true)] bool display_device_id, [DefaultValue(true)] bool display_mfr_id, [DefaultValue(true)] bool display_mfr_model, [DefaultValue(true)] bool display_mfr_revision, [DefaultValue(true)] bool display_mfr_location, [DefaultValue(true)] bool display_PFLASH_checksum) {
            // Builds an HTML table for the dialog. Each optional row appears only when its flag is
            // set and the device supports that command (the command accessor is non-null), so
            // unsupported rows are left out without an error.
            TIStringBuilder message = new TIStringBuilder();
            message.Append("<style type='text/css'>BODY{" +

              "         font-family: Tahoma;" +
              "           font-size: 12pt;" +
              "           padding-bottom: 5pt;" +
              "}" +
              "TABLE {" +
              "           font-family: Tahoma;" +
              "            font-size: 12pt; " +
              "}" +
              "TD{vertical-align: top;" +
              "          padding-bottom: 10pt;" +
              "           padding-right: 10pt;" +

              "   }" +
              "</style>");
            message.Append("<Body><Strong>Confirm Device:</strong><br></body><center><table>");
            // The address row is always shown and is printed in decimal.
            message.Append("<tr><td><strong>Address: </td><td>" + Plugin.Device.Address + "</td></tr>");

            if (display_device_id) {
                if (Plugin.Device.Commands.DEVICE_ID() != null) {
                    message.Append("<tr><td><strong>DEVICE_ID: </td><td>" + Plugin.Device.Commands.DEVICE_ID().Latest + "</td></tr>");
                }
            }
            if (display_mfr_id) {
                if (Plugin.Device.Commands.MFR_ID() != null) {
                    message.Append("<tr><td><strong>MFR_ID: </td><td>" + Plugin.Device.Commands.MFR_ID().Latest + "</td></tr>");
                }
            }
            if (display_mfr_model) {
                if (Plugin.Device.Commands.MFR_MODEL() != null) {
                    message.Append("<tr><td><strong>MFR_MODEL: </td><td>" + Plugin.Device.Commands.MFR_MODEL().Latest + "</td></tr>");
                }
            }
            if (display_mfr_revision) {
                if (Plugin.Device.Commands.MFR_REVISION() != null) {
                    message.Append("<tr><td><strong>MFR_REVISION: </td><td>" + Plugin.Device.Commands.MFR_REVISION().Latest + "</td></tr>");
                }
            }
            if (display_mfr_location) {
                if (Plugin.Device.Commands.MFR_LOCATION() != null) {
                    message.Append("<tr><td><strong>MFR_LOCATION: </td><td>" + Plugin.Device.Commands.MFR_LOCATION().Latest + "</td></tr>");
                }
            }
            // The checksum row applies only when the current device is a UCD3000PMBusDevice; other
            // device types skip it without a message. For that type, a missing PARM_INFO or
            // PARM_VALUE command throws with text naming whichever is absent.
            if (display_PFLASH_checksum) {
                UCD3000PMBusDevice device = Plugin.Device as UCD3000PMBusDevice;
                if (device != null) {
                    if ((device.Commands.PARM_INFO() != null) && (device.Commands.PARM_VALUE() != null)) {
                        UInt64 pflash_checksum = device.Read_Program_Flash_Checksum(ProgramFlashBlockSelection.ACTIVE);
                        // X8 pads to at least eight uppercase hex digits: 0x1A2B prints as
                        // "00001A2B", and larger values print more digits.
                        message.Append("<tr><td><strong>PFLASH checksum: </td><td>" + pflash_checksum.ToString("X8") + "</td></tr>");
                    }
                    else {
                        bool is_parm_info_command_supported = (device.Commands.PARM_INFO() != null);
                        bool is_parm_value_command_supported = (device.Commands.PARM_VALUE() != null);
                        throw new FactoryScriptErrorException(
                                (!is_parm_info_command_supported ? "Parm Info is not supported on this device." : "") + " " +
                                (!is_parm_value_command_supported ? "Parm Value is not supported on this device." : "")
                        );
                    }
                }
            }
            message.Append("</table>");

            // Any result other than OK is treated as cancellation and thrown, which stops the
            // script instead of just failing this task.
            if (Plugin.Message("Confirm Device", message.ToString(), PluginTypes.MessageBoxType.OKCancel, PluginTypes.MessageBoxIconType.Question).Ok) {
                return new RunStatus(RunStatus.Result.Pass, "The device was confirmed to be correct.");
            }
            else {
                throw new FactoryScriptCancelledException("User cancelled on confirmation dialog to confirm the device displayed.");
            }
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Store_Default() {
            // Result and any failure status come straight from the helper's store operation on the
            // current device.
            return UCD9XXX.UCD9XXX_StoreAll(Current_Factory_Device);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Device_Reset() {
            // Reset_And_Wait is called with true. The task passes as soon as it returns.
            Plugin.Device.Reset_And_Wait(true);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        public static RunStatus Debug_task() {
            throw new ApplicationException("weird");
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Clear_Faults() {
            // Only an exception from the helper stops the Pass result.
            UCD9XXX.UCD9XXX_Clear_Faults(Current_Factory_Device);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            TaskRenamedFrom("API_Validate_Writes_With_ReadBacks_Never", "CALTERIX.Factory.TaskLibrary", "Manufacturing", "CALTERIX.Factory.TaskLibrary", "This task has now been included as the default behaviour so it no longer needs to be specified.  To change readback to another behaviour use this task."),
            Task(TaskAttribute.TaskType.Initialization)
        ]
        public static RunStatus API_Validate_Writes_With_ReadBacks(
            [DefaultValue(ValidateWrites.Always)]
            ValidateWrites validate_writes_setting
           ) {
            // The setting lives on the current device, so it governs later writes through that
            // device object. Import_Config_and_Validate logs the same property before writing. The
            // before and after log lines show the change.
            Plugin.Log("Before: read back status: " + Plugin.Device.Validate_Writes_With_Readback);
            Plugin.Device.Validate_Writes_With_Readback = validate_writes_setting;
            Plugin.Log("After: read back status: " + Plugin.Device.Validate_Writes_With_Readback);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
          Task(TaskAttribute.TaskType.Initialization)
        ]
        public static RunStatus Message_With_Image(string title, string message, [FileParameter("*.*", "image")] string image_location) {
          // Only an explicit cancel aborts the script; any other dialog result passes.
          Plugin.GetResultBase result = Plugin.Message(title, message, image_location, PluginTypes.MessageBoxType.OKCancel, PluginTypes.MessageBoxIconType.Information);

          if (result.Cancelled) {
            throw new FactoryScriptCancelledException("User cancelled on Message With Image dialog.");
          }

          return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Initialization)
        ]
        public static RunStatus Message(string title, string message) {
            // Same as Message_With_Image but with no image, passing null for the image location.
            Plugin.GetResultBase result = Plugin.Message(title, message, null, PluginTypes.MessageBoxType.OKCancel, PluginTypes.MessageBoxIconType.Information);
            
            if (result.Cancelled) {
                throw new FactoryScriptCancelledException("User cancelled on task=Message dialog");
            }
            
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Initialization),
            AbortTaskImmediatelyOnCancel
        ]
        public static RunStatus Pause(int pause_time_msec) {
            // Besides being a task, this is called directly by Cycle_Input_Power as its off-time
            // delay.
            PMBusUtils.Pause(pause_time_msec);

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action),
        ]
        public static RunStatus Set_Control(LogicLevel level) {
            // The requested level is passed straight to the adapter's control line; nothing is
            // read back.
            SMBusAdapter.Adapter.Set_Control(level);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action, "1.0.1", "operation_byte is now displayed in hex")
        ]
        public static RunStatus Set_Operation(int rail_number, byte operation_byte) {
            // 1-based rail as in Start_Conversion: rail 2 writes page index 1. The byte is written
            // as the encoded value, with no unit conversion.
            Plugin.Device.Commands.OPERATION(rail_number - 1).Write_Encoded(operation_byte);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Operation_All_Rails(byte operation_byte) {
            // Writes each rail separately, one command per index. The Via_Page_FF variant below
            // leaves the multi-rail write to a single device method.
            for (int rail = 0; rail < Plugin.Device.Num_Outputs; rail++) {
                Plugin.Device.Commands.OPERATION(rail).Write_Encoded(operation_byte);
            }

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Operation_All_Rails_Via_Page_FF(byte operation_byte) {
            Plugin.Device.Set_Operation_Via_Page_FF(operation_byte);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        // 1.0.3: Added VOUT Command test tasks

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Vout_Command(int rail_number, double setpoint) {
            // 1-based rail; the setpoint is a physical value passed to Write, unlike the raw byte
            // used for OPERATION.
            Plugin.Device.Commands.VOUT_COMMAND(rail_number - 1).Write(setpoint);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Vout_Command_All_Rails(double setpoint) {
            // Writes every rail index from 0 to Num_Outputs - 1. A device with no outputs gets no
            // writes and still passes.
            for (int rail = 0; rail < Plugin.Device.Num_Outputs; rail++) {
                Plugin.Device.Commands.VOUT_COMMAND(rail).Write(setpoint);
            }
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Set_Vout_Command_All_Rails_Via_Page_FF(double setpoint) {
            Plugin.Device.Set_Vout_Command_Via_Page_FF(setpoint);
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        // 1.0.3 End Vout Command

        [
            Task(TaskAttribute.TaskType.Validation)
        ]
        public static RunStatus Scan_For_Devices() {
            // A static setting: it stays false after this task returns and so affects later bus
            // operations as well.
            PMBusDevice.Exceptions_On_SAA_Error = false;
            PMBusScanner pmbus_scanner = new PMBusScanner();
            // The handler is removed in finally, even if Scan throws. Removing with a new delegate
            // instance works because delegates compare equal by target and method.
            pmbus_scanner.ScanMessage += new EventHandler<PMBusScanner.ScanMessageEventArgs>(Scanner_ScanMessage);
            try {
                pmbus_scanner.Scan_For_DEVICE_ID = true;
                pmbus_scanner.Execute_Program_11 = true;
                PMBusScanner.FoundList orig_found_list = pmbus_scanner.Scan();
                Plugin.Log("Number of devices found: " + orig_found_list.Count);
            }
            finally {
                pmbus_scanner.ScanMessage -= new EventHandler<PMBusScanner.ScanMessageEventArgs>(Scanner_ScanMessage);
            }

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        public static void Scanner_ScanMessage(object sender, PMBusScanner.ScanMessageEventArgs e) {
            // Forwards each scanner progress message to the plugin log unchanged.
            Plugin.Log(e.Message);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Clear_Logged_Faults() {
            // One device call clears the logs; the log line afterwards is not a read-back check.
            Plugin.Device.Clear_Data_Flash_Logs();
            Plugin.Log("Faults & logged faults have been cleared.");
            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action),
            TaskRenamedFrom("Create_Project_File", "Made more sense to call it export project file")
        ]
        public static RunStatus Export_Project_File() {
            // The default name is the part ID plus the decimal address: a device at 88 gives
            // "<part>_Address_88". Serial and timestamp are always appended when present, and the
            // file goes to the run directory.
            return Export_Project_File_At_Location(Plugin.Run_Directory, Current_Factory_Device.Part_ID.ToString() + "_Address_" + Current_Factory_Device.Address, true, true);
        }

        [
            STAThread,
            Task(TaskAttribute.TaskType.Action, "1.0.1", "Description mentioned a variable called output_format which wasn't available."),
            TaskRenamedFrom("Create_Project_File_At_Location", "Made more sense to call it export project file at location")
        ]
        public static RunStatus Export_Project_File_At_Location(
            [FileDirectory("Select directory to store project file", true)]
            string create_project_file_in_folder,

            string project_file_name,

            [DefaultValue(true)]
            bool append_time_stamp,

            [DefaultValue(true)]
            bool append_serial
           ) {
            ProjectData project = new ProjectData();
            // Parameters are cleared before the device is added to the new project.
            Current_Factory_Device.Clear_Parameters();
            project.Add(Current_Factory_Device);

            String time_stamp = Plugin.Timestamp_For_Filename();
            String device_serial_number = Get_Serial_Number();

            // Path layout: folder, separator, name, then "_" plus the serial if requested and
            // non-empty, then "_" plus the timestamp if requested, then ".xml". For example
            // "board" with serial "1234" gives "board_1234_<timestamp>.xml". The serial is empty
            // when MFR_SERIAL is unsupported.
            string save_file_path = create_project_file_in_folder + Path.DirectorySeparatorChar + project_file_name + ((append_serial && (device_serial_number != "")) ? "_" + device_serial_number : "")
                                                                  + (append_time_stamp ? "_" + time_stamp : "") + ".xml";

            project.Save(save_file_path);
            Plugin.Log("Project file has been saved to: " + save_file_path);

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action),
            STAThread]
        public static RunStatus Export_To_Text_File(
        [FileDirectory("Select directory to store project file", true)]
            string create_text_file_in_folder,

        string text_file_name,

        [DefaultValue(true)]
            bool append_time_stamp,

        [DefaultValue(true)]
            bool append_serial,

        [DefaultValue(LineOutputFormat.Tabular)] // added in 1.30
            LineOutputFormat output_format) {

            DeviceExporter exporter = new DeviceExporter(Plugin.Device);

            DeviceExporter.TextPrefs prefs = new DeviceExporter.TextPrefs();
            prefs.Format = output_format;

            String time_stamp = Plugin.Timestamp_For_Filename();
            String device_serial_number = Get_Serial_Number();

            // Same naming rule as the project export, but the extension follows the format:
            // Tabular writes .csv and any other format writes .txt.
            exporter.Export_Text(prefs,
            create_text_file_in_folder +
                                 Path.DirectorySeparatorChar +
                                 text_file_name +
                                 ((append_serial && (device_serial_number != "")) ? "_" + device_serial_number : "") +
                                                                  (append_time_stamp ? "_" + time_stamp : "") +
                                                                 (output_format == LineOutputFormat.Tabular ? ".csv" : ".txt"));

            return new RunStatus(RunStatus.Result.Pass, null);
        }

        [
            Task(TaskAttribute.TaskType.Action),
            STAThread
        ]
        public static RunStatus Recreate_Program_Flash_Checksum(
                  [DefaultValue(PMBusDevice.RecreateChecksumMode.StoreAllAndTrimIfRequired)]
            PMBusDevice.RecreateChecksumMode mode
                ) {
            // Only the active flash block is used. A checksum that was written passes; otherwise
            // the task reports Skipped rather than failing.
            PMBusDevice.RecreateChecksumResult result = Plugin.Device.Recreate_Program_Flash_Checksum(mode, ProgramFlashBlockSelection.ACTIVE);

            if (result.Checksum_Was_Written) {
                return new RunStatus(RunStatus.Result.Pass);
            }
            else {
                return new RunStatus(RunStatus.Result.Skipped, "Checksum did not need to be recreated");
            }
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Security_Disable([DefaultValue(false)] bool write_disable_security_password, [DefaultValue("")] string security_password = "") {
            // Checks run in order. No security support passes. Already disabled passes before the
            // password is even checked. A password that is not exactly six characters fails. Then
            // deactivate is used when requested, or login when the state is Enabled. In any other
            // state no call is made, ret stays true and the task passes.
            if (Plugin.Device.Security == null) {
                Plugin.Log(StringUtils.Format("Device {} does not support Security!", Plugin.Device.Part_Name));
                return new RunStatus(RunStatus.Result.Pass);
            }
            if (Plugin.Device.Security.State == SecurityState.Disabled) {
                Plugin.Log(StringUtils.Format("Security is already disabled! No action required"));
                return new RunStatus(RunStatus.Result.Pass);
            }

            if (security_password.Length != 6) {
                Plugin.Log(StringUtils.Format("Invalid security password. Password must be 6 characters length"));
                return new RunStatus(RunStatus.Result.Fail);
            }
            bool ret = true;
            if (write_disable_security_password) {
                Plugin.Log(StringUtils.Format("Disabling Security with password set to [0xFF FF FF FF FF FF]... Issue STORE_DEFAULT_ALL command in the next step to permanently disable security"));
                ret = Plugin.Device.Security.Deactivate(security_password);
            }
            else if (Plugin.Device.Security.State == SecurityState.Enabled) {
                Plugin.Log(StringUtils.Format("Disabling Security temporary..."));
                ret = Plugin.Device.Security.Login(security_password);
            }
            if (ret != true) {
                return new RunStatus(RunStatus.Result.Fail);
            }
            return new RunStatus(RunStatus.Result.Pass);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Security_Enable(string security_password) {
            // Setup runs only when security is currently Disabled. In any other state nothing is
            // called and the task passes, provided the password length check succeeded.
            if (Plugin.Device.Security == null) {
                Plugin.Log(StringUtils.Format("Device {} does not support Security!", Plugin.Device.Part_Name));
                return new RunStatus(RunStatus.Result.Pass);
            }
            if (security_password.Length != 6) {
                Plugin.Log(StringUtils.Format("Invalid security password. Password must be 6 characters length"));
                return new RunStatus(RunStatus.Result.Fail);
            }
            bool ret = true;
            if (Plugin.Device.Security.State == SecurityState.Disabled) {
                Plugin.Log(StringUtils.Format("Enabling Security..."));
                ret = Plugin.Device.Security.Setup(security_password);
            }
            if (ret != true) {
                return new RunStatus(RunStatus.Result.Fail);
            }
            return new RunStatus(RunStatus.Result.Pass);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Security_Change_Password(string new_security_password, string current_security_password = "") {
            // When security is Disabled, the new password is set up and the current password is
            // ignored, including its length. Otherwise the current password must also be six
            // characters before the change call is made.
            if (Plugin.Device.Security == null) {
                Plugin.Log(StringUtils.Format("Device {} does not support Security!", Plugin.Device.Part_Name));
                return new RunStatus(RunStatus.Result.Pass);
            }
            if (new_security_password.Length != 6) {
                Plugin.Log(StringUtils.Format("Invalid new security password. Password must be 6 characters length"));
                return new RunStatus(RunStatus.Result.Fail);
            }
            bool ret = true;
            if (Plugin.Device.Security.State == SecurityState.Disabled) {
                Plugin.Log(StringUtils.Format("Enabling Security..."));
                ret = Plugin.Device.Security.Setup(new_security_password);
            }
            else {
                if (current_security_password.Length != 6) {
                    Plugin.Log(StringUtils.Format("Invalid login security password. Password must be 6 characters length"));
                    return new RunStatus(RunStatus.Result.Fail);
                }
                Plugin.Log(StringUtils.Format("Changing security password..."));
                ret = Plugin.Device.Security.Change_Passwd(current_security_password, new_security_password);
            }
            if (ret != true) {
                return new RunStatus(RunStatus.Result.Fail);
            }
            return new RunStatus(RunStatus.Result.Pass);
        }

        [
            Task(TaskAttribute.TaskType.Action)
        ]
        public static RunStatus Security_Bit_Mask([DefaultValue((byte)0)] byte byte_0, [DefaultValue((byte)0)] byte byte_1, [DefaultValue((byte)0)] byte byte_2, [DefaultValue((byte)0)] byte byte_3, [DefaultValue((byte)0)] byte byte_4,
             [DefaultValue((byte)0)] byte byte_5, [DefaultValue((byte)0)] byte byte_6, [DefaultValue((byte)0)] byte byte_7, [DefaultValue((byte)0)] byte byte_8, [DefaultValue((byte)0)] byte byte_9,
             [DefaultValue((byte)0)] byte byte_10, [DefaultValue((byte)0)] byte byte_11, [DefaultValue((byte)0)] byte byte_12, [DefaultValue((byte)0)] byte byte_13, [DefaultValue((byte)0)] byte byte_14,
             [DefaultValue((byte)0)] byte byte_15, [DefaultValue((byte)0)] byte byte_16, [DefaultValue((byte)0)] byte byte_17, [DefaultValue((byte)0)] byte byte_18, [DefaultValue((byte)0)] byte byte_19,
             [DefaultValue((byte)0)] byte byte_20, [DefaultValue((byte)0)] byte byte_21, [DefaultValue((byte)0)] byte byte_22, [DefaultValue((byte)0)] byte byte_23, [DefaultValue((byte)0)] byte byte_24,
             [DefaultValue((byte)0)] byte byte_25, [DefaultValue((byte)0)] byte byte_26, [DefaultValue((byte)0)] byte byte_27, [DefaultValue((byte)0)] byte byte_28, [DefaultValue((byte)0)] byte byte_29,
             [DefaultValue((byte)0)] byte byte_30, [DefaultValue((byte)0)] byte byte_31
             ) {
            // Two different unsupported cases both pass with a log line: no security support, or
            // no SECURITY_BIT_MASK command.
            if (Plugin.Device.Security == null) {
                Plugin.Log(StringUtils.Format("Device {} does not support Security!", Plugin.Device.Part_Name));
                return new RunStatus(RunStatus.Result.Pass);
            }
            if (Plugin.Device.Commands.SECURITY_BIT_MASK() == null) {
                Plugin.Log(StringUtils.Format("Device {} does not support SECURITY_BIT_MASK!", Plugin.Device.Part_Name));
                return new RunStatus(RunStatus.Result.Pass);
            }
            // The thirty-two parameters become one block in parameter order, byte_0 first.
            byte[] bytes = new byte[] { byte_0, byte_1, byte_2, byte_3, byte_4, byte_5, byte_6, byte_7, byte_8, byte_9,
                                        byte_10, byte_11, byte_12, byte_13, byte_14, byte_15, byte_16, byte_17, byte_18, byte_19,
                                        byte_20, byte_21, byte_22, byte_23, byte_24, byte_25, byte_26, byte_27, byte_28, byte_29,
                                        byte_30, byte_31
                                      };
            PMBusBlock block_encode_data = new PMBusBlock(bytes);
            String data_string = StringUtils.Format("0x");
            // Builds the log text as "0x" followed by two uppercase hex digits per byte. With
            // byte_0 = 0x01 and the rest zero, this gives "0x01" followed by 62 zeros.
            for (int i = 0; i < bytes.Length; i++) {
                data_string += StringUtils.Format("{:X2}", bytes[i]);
            }
            Plugin.Log(StringUtils.Format("Writing SECURITY_BIT_MASK {}...", data_string));
            if (Plugin.Device.Commands.SECURITY_BIT_MASK().Write_Encoded_Force(block_encode_data) != true) {
                return new RunStatus(RunStatus.Result.Fail);
            }
            return new RunStatus(RunStatus.Result.Pass);
        }

        #endregion

        private static void Importer_Message(object sender, DeviceImporter.MessageEventArgs e) {
            // Routes importer events to the error log or the normal log according to Is_Error.
            if (e.Is_Error)
                Plugin.LogError(e.Message);
            else
                Plugin.Log(e.Message);
        }

        public static RomApi.DataFlashMode DataFlashOptions_To_DataFlashMode(DataFlashOptions doption) {
            // Each of the four task options has one ROM-layer mode. A value outside the enum
            // reaches the default branch and throws.
            switch (doption) {
                case DataFlashOptions.Download:
                    return RomApi.DataFlashMode.Download;
                case DataFlashOptions.Erase:
                    return RomApi.DataFlashMode.Erase;
                case DataFlashOptions.Skip:
                    return RomApi.DataFlashMode.Skip_Download;
                case DataFlashOptions.Partial: // 1.0.8
                    return RomApi.DataFlashMode.Continuous_Data_Pages;
                default:
                    throw new FactoryScriptErrorException("DataFlashOption didn't have an equivalent RomApi.DataFlashMode");
            }
        }

        public static string Get_Serial_Number() {
            // Returns empty text for devices without MFR_SERIAL. Both export tasks use that empty
            // value to leave the serial suffix off the file name.
            if (Current_Factory_Device.Commands.MFR_SERIAL() == null) {
                return "";
            }
            return Current_Factory_Device.Commands.MFR_SERIAL().Latest.Trim();
        }

        /// <summary>
        /// Chooses the project lookup from the two flags. Part and address together find by both.
        /// Part alone finds by part plus specified_address when it is within 0..128, or by part
        /// only otherwise. Address alone finds by the device's address. With neither flag, the
        /// lookup uses specified_address alone, even when it is -1.
        /// </summary>
        public static ProjectData.DeviceData Load_Device_Data(PMBusDevice current_device, bool is_same_partID, bool is_same_address, int specified_address, ProjectData proj_data) {
            ProjectData.DeviceData device_data;

            // Check for options which enable writing the same data to a set of devices
            if (is_same_partID) {
                if (!is_same_address) {
                    // Both bounds are inclusive, so 0 and 128 are used as addresses while -1 or
                    // 129 fall back to the part-only lookup.
                    if ((specified_address >= 0) && (specified_address <= 128)) {
                        device_data = proj_data.Find(current_device.Part_ID, specified_address);
                    }
                    else {
                        device_data = proj_data.Find(current_device.Part_ID);
                    }
                }
                else {
                    device_data = proj_data.Find(current_device.Part_ID, current_device.Address);
                }
            }
            else if (is_same_address) {
                device_data = proj_data.Find(current_device.Address);
            }
            else {
                Plugin.Log("Looking for device at address @ " + specified_address);
                device_data = proj_data.Find(specified_address);
            }
            return device_data;
        }
    }
}
