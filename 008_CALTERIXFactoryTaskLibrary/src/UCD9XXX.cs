/*
 * Factory-line tasks for a family of PMBus power controllers. They turn output rails on and off,
 * load and compare configuration from project files, and calibrate output voltage, output current,
 * temperature and input voltage against meter or operator readings. They also check status
 * registers, test a fan and download firmware through the device ROM. Most tasks act on the
 * plugin's current device (Me.Device) and its per-page command objects. Calibration tasks snapshot
 * the output fault and warn limits, widen them, adjust cal registers in a retry loop, then restore
 * the limits in a finally block. The static Check_Sum field holds the program-flash checksum that
 * the ROM message handler captures and the firmware tasks report.
 */
using CALTERIX.Factory.Core;
using Me = CALTERIX.Factory.Core.Plugin;
using System;
using System.ComponentModel;
using System.Text.RegularExpressions;
using CALTERIX.PMBus;
using CALTERIX.PMBus.ImportExport;
using CALTERIX.PMBus.Standard;
using CALTERIX.PMBus.Standard.Commands;
using CALTERIX.PMBus.Parts;
using CALTERIX.PMBus.Parts.UCD91XX.Commands;
using CALTERIX.PMBus.Commands;

namespace CALTERIX.Factory.TaskLibrary
{
    /// <summary>
    /// Stateless task container: every member is static, so the only shared state is the sleep
    /// times and Check_Sum. Tasks marked with TaskAttribute are exposed to the factory script
    /// runner, with their DefaultValue parameters. The other public methods take their device and
    /// settings directly from the caller.
    /// </summary>
    public class UCD9XXX
    {
        /// <summary>
        /// Chosen by UCD9XXX_Firmware_Update. AllowAlways flashes without comparing versions.
        /// DeviceVersionDiffers returns Aborted only when the device version equals the requested
        /// one. DeviceVersionIsLower flashes only when the device version compares lower; same or
        /// newer returns Aborted.
        /// </summary>
        public enum ConditionForFlash
        {
            AllowAlways,
            DeviceVersionDiffers,
            DeviceVersionIsLower
        }

        /// <summary>
        /// Tells the low/high current calibration how to turn the operator's entry into amps. With
        /// Ammeter the entry is already amps. With SeriesCurrentSenseResistor the entry is a
        /// voltage drop divided by the resistor value, e.g. 0.025 V over 0.005 Ω gives 5 A.
        /// </summary>
        [Serializable]
        public enum MeasurementMethod
        {
            Ammeter,
            SeriesCurrentSenseResistor
        }
        
        /// <summary>
        /// Pause in milliseconds used by the parameterless UCD9XXX_Stop_Conversion between stopping
        /// every rail and checking that none still regulates.
        /// </summary>
        private static int SLEEP_TIME_OFF = 2000;
        /// <summary>
        /// Default pause in milliseconds after starting a rail, used by the two-argument
        /// UCD9XXX_start_conversion overload; internal so other classes in the assembly can read or
        /// change it.
        /// </summary>
        internal static int SLEEP_TIME_ON = 2000;
        /// <summary>
        /// Last program-flash checksum text captured by Rom_API_Message. It is static and never
        /// cleared here, so a download that emits no matching message leaves the previous value in
        /// place for the return status and the checksum dialog.
        /// </summary>
        private static string Check_Sum;

        /// <summary>
        /// The static constructor runs once, before the first use of this class, so the three
        /// import events are subscribed exactly once per class load and are never unsubscribed.
        /// This routes every project-import status, success and error message into the factory log.
        /// </summary>
        static UCD9XXX()
        {
            ProjectDataParameterImport.OtherStatus += ProjectDataParameterImport_OtherStatus;
            ProjectDataParameterImport.WriteSuccess += ProjectDataParameterImport_WriteSuccess;
            ProjectDataParameterImport.WriteError += ProjectDataParameterImport_WriteError;
        }

        /// <summary>
        /// Stops conversion on all rails, clears faults and logs the status registers, then waits
        /// for the operator to confirm the board LEDs. The only outcomes are Passed or an exception
        /// from the stop check or the cancel button.
        /// </summary>
        public static RunStatus UCD91XX_Turn_On_Device(PMBusDevice current_device)
        {
            // Throws FactoryScriptErrorException if any rail is still configured to regulate after
            // the SLEEP_TIME_OFF pause, so the LED prompt is only shown with every rail verified
            // off.
            UCD9XXX_Stop_Conversion();

            UCD9XXX_Clear_Faults(current_device);

            // Cancel is turned into an exception rather than a failed status, so the whole script
            // stops instead of continuing with the next task.
            if (Me.Message("Observe LEDs", "There are three LEDs on the EVM board. After the input power is applied,\n\n" +
                                           "1) Set load current to 0 A.\n" +
                                           "2) Input power LED should be green\n" +
                                           "3) USB power should be green \n" +
                                           "4) Alert red LED is off\n\n" +
                                           "If the three LEDs behave differently, press cancel and trouble shoot.",
                            PluginTypes.MessageBoxType.OkCancel).Cancelled)
            {
                throw new FactoryScriptCancelledException("User cancelled on \"Observe LED message\".");
            }

            return new RunStatus(RunStatus.Result.Passed);
        }
        
        /// <summary>
        /// Logs the status register summary, sends CLEAR_FAULTS and logs the summary again, so the
        /// log shows which bits the clear removed. It returns true on every path that reaches the
        /// end; errors from the command layer propagate as exceptions.
        /// </summary>
        public static bool UCD9XXX_Clear_Faults(PMBusDevice Current_Factory_Device)
        {
            Me.Log("Before: " + Current_Factory_Device.Status_Register_Summary(true));
            Current_Factory_Device.Commands.CLEAR_FAULTS().Execute();
            Me.Log("After: " + Current_Factory_Device.Status_Register_Summary(true));

            return true;
        }

        /// <summary>
        /// Compares the device with its entry in a project file without writing anything. It passes
        /// when the file has no valid rows or when no valid row is flagged as differing. Otherwise
        /// it throws, listing the ID of every differing row.
        /// </summary>
        public static RunStatus UCD9XXX_Validate_Configuration(PMBusDevice current_device, string config_file_name, bool is_same_partID, bool is_same_address, int specified_address)
        {
            Me.Log("Validating against configuration file: " + config_file_name);

            ProjectData configuration_file = null;
            configuration_file = ProjectData.Restore(config_file_name);

            // The three flags and specified_address choose how the entry is looked up (part ID,
            // address or both; see Load_Device_Data). A null result means no matching entry and
            // ends the task with an error.
            ProjectData.DeviceData data = Load_Device_Data(current_device, is_same_partID, is_same_address, specified_address, configuration_file);
            if (data == null)
            {
                throw new FactoryScriptErrorException("The project file did not have an entry for a device with part ID " + current_device.Part_ID);
            }

            ProjectDataParameterImport.ValidateResult validation_result = current_device.Validate(data);
            // An entry with zero valid rows counts as a pass, logged at Info severity, rather than
            // as a mismatch.
            if (validation_result.Valid_Rows.Count == 0)
            {
                Me.Log("The project file did not contain any valid PMBus parameter records to import", FactoryLogger.LoggerSeverity.Info);
                return new RunStatus(RunStatus.Result.Passed);
            }

            // Warnings are only logged; they never fail the validation.
            if (validation_result.Warnings.Count > 0)
            {
                Me.Log("Project file warnings:", FactoryLogger.LoggerSeverity.Warning);
                foreach (string message_on_warning in validation_result.Warnings)
                {
                    Me.Log("     " + message_on_warning, FactoryLogger.LoggerSeverity.Warning);
                }
            }

            // Num_To_Import is the number of valid rows flagged Import by Validate, i.e. rows
            // whose device value differs from the file; zero means every valid row matches.
            if (validation_result.Valid_Rows.Num_To_Import == 0)
            {
                Me.Log("Values on device match configuration file.");
                return new RunStatus(RunStatus.Result.Passed);
            }

            else
            {
                // Collects the ID of each row flagged Import into a comma-separated list with a
                // trailing comma, e.g. rows A and B give "A,B,", and puts it in the thrown message
                // after the count.
                string params_differ = "";
                foreach (ProjectDataParameterImport.ParameterImportRow import_row in validation_result.Valid_Rows)
                {
                    if (import_row.Import)
                    {
                        params_differ += import_row.ID + ",";
                    }
                }
                throw new FactoryScriptErrorException(validation_result.Valid_Rows.Num_To_Import + " parameters differed: " + params_differ);
            }
        }

        /// <summary>
        /// Logs the regulating state of every configured page, then calibrates each configured page
        /// in index order through UCD91XX_Calibrate_Vout_Page. Pages that are not configured are
        /// skipped in both passes.
        /// </summary>
        public static RunStatus UCD91XX_Calibrate_Vout(PMBusDevice device, double vout_set_point, double trim_range, double scale_range, double trim_tolerance, double scale_tolerance)
        {
            int rails_amount = device.Num_Outputs;
            Me.Log("number of rails(pages): " + rails_amount);

            // First pass only logs; nothing is changed on the device until the second loop.
            foreach (PageInfo current_rail in device.Pages)
            {
                if (current_rail.Is_Configured)
                {
                    Me.Log("the device's rail# " + (current_rail.Index + 1) + " is currently on: " + device.Is_Configured_To_Regulate(current_rail.Index));
                }
            }
            foreach (PageInfo current_rail in device.Pages)
            {
                if (current_rail.Is_Configured)
                {
                    Me.Log("Vout calibration of rail# " + (current_rail.Index + 1));

                    var run_status = UCD91XX_Calibrate_Vout_Page(device, current_rail, vout_set_point, trim_range, scale_range, trim_tolerance, scale_tolerance);
                    // The first page whose status is not Passed ends the task at once and later
                    // rails are not calibrated. UCD91XX_Calibrate_Vout_Page as shown returns
                    // Passed or throws, so most failures arrive here as exceptions.
                    if (!run_status.End_Result.Equals(RunStatus.Result.Passed))
                    {
                        return run_status;
                    }
                }
            }
            Console.Read();

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Clears faults, starts conversion on one page and verifies it is configured to regulate,
        /// throwing TIException if not. It then logs and pauses sleep_time_msec so the output can
        /// settle before the caller reads it. All work goes through Me.Device.
        /// </summary>
        public static void UCD9XXX_start_conversion(PMBusDevice device, int page_index, int sleep_time_msec)
        {
            // Page index 255 starts every output through the all-rails helper, with the same pause.
            if (page_index == 255)
            {
                Start_Conversion_With_Clear_Faults();
                PMBusUtils.Pause(sleep_time_msec);
                return;
            }

            // Faults are cleared immediately before the start, so a latched fault from an earlier
            // step cannot keep the rail from coming up.
            Start_Conversion_With_Clear_Faults(page_index);

            // The check runs before the pause, so a rail that failed to turn on fails fast without
            // waiting out the settle time.
            Verify_Rail_Is_Configured_On(page_index);

            Me.Log("started conversion on rail # " + (page_index + 1));

            PMBusUtils.Pause(sleep_time_msec);
        }

        /// <summary>
        /// Same as the three-argument overload with the SLEEP_TIME_ON pause (2000 ms unless
        /// changed).
        /// </summary>
        public static void UCD9XXX_start_conversion(PMBusDevice device, int page_index)
        {
            UCD9XXX_start_conversion(device, page_index, UCD9XXX.SLEEP_TIME_ON);
        }

        /// <summary>
        /// Loads the device's entry from a project file, validates it, and writes the rows that
        /// differ, or every valid row when force_write_of_all is set. It can store the result to
        /// flash. Any write error throws, listing the individual messages. The readback mode
        /// defaults to ReadAfterWrite.
        /// </summary>
        public static RunStatus UCD9XXX_Configuration_and_Validate(PMBusDevice current_device, string project_file, bool store_to_device, bool is_same_partID, bool is_same_address, int specified_address, bool force_write_of_all, ProjectDataParameterImport.WriteReadBackMode validate_write_with_readback = ProjectDataParameterImport.WriteReadBackMode.ReadAfterWrite)
        {
            // Logs the device's own readback setting for reference; the write below uses the
            // validate_write_with_readback argument instead.
            Me.Log("Validate_Writes_With_Readback=" + current_device.Validate_Writes_With_Readback + " on " + current_device);
            
            Me.Log("Configuring with configuration file: " + project_file);
            // 1.Restore the device's config data with project file

            ProjectData configuration_file = ProjectData.Restore(project_file);
            ProjectData.DeviceData data = Load_Device_Data(current_device, is_same_partID, is_same_address, specified_address, configuration_file);

            // Exception(1): when ProjectData.DeviceData data would be null
            if (data == null)
            {
                // A missing entry is an error here, unlike an entry with no valid rows, which
                // passes further down.
                throw new FactoryScriptErrorException("The project file did not have an entry for device: " + current_device);
            }

            // 2.validate parameters
            ProjectDataParameterImport.ValidateResult validation_result = current_device.Validate(data);

            // Exception(2): When the Result of validation would be null 
            if (validation_result == null)
            {
                throw new FactoryScriptErrorException("Validate_Result error, couldn't find this device in the project file");
            }

            // Exception(3): Project file didn't contain any valid parameter-records
            if (validation_result.Valid_Rows.Count == 0)
            {
                Me.Log("The project file did not contain any valid PMBus parameter records to import", FactoryLogger.LoggerSeverity.Info);
                return new RunStatus(RunStatus.Result.Passed);
            }

            if (validation_result.Warnings.Count > 0)
            {
                Me.Log("Project file warnings:", FactoryLogger.LoggerSeverity.Warning);
                foreach (string message_on_warning in validation_result.Warnings)
                {
                    Me.Log("     " + message_on_warning, FactoryLogger.LoggerSeverity.Warning);
                }
            }

            // if "differ", then parameter's "import" is true
            Me.Log(validation_result.Valid_Rows.Count
                   + " valid PMBus parameters in project file, "
                   + validation_result.Valid_Rows.Num_To_Import
                   + " differ from device.", FactoryLogger.LoggerSeverity.Info, default(FactoryLogger.LoggerType), "Summary");

            // Just write them ALL, ignore check if it's different
            if (force_write_of_all)
            {
                // Forcing flags every valid row for import, so the count logged next and
                // Num_To_Import both cover all valid rows, and the write mode below becomes
                // WriteAll.
                foreach (ProjectDataParameterImport.ParameterImportRow row in validation_result.Valid_Rows)
                {
                    row.Import = true;
                }

                Me.Log("Force update is true, therefore all parameters will be written to the device.");
            }

            Me.Log(validation_result.Valid_Rows.Num_To_Import + " parameters will be imported.");

            // 3.Execute the Write task
            if (validation_result.Valid_Rows.Num_To_Import > 0)
            {
                Me.Log("Writing ...", FactoryLogger.LoggerSeverity.Info);

                ProjectDataParameterImport.WriteOptions write_options = new ProjectDataParameterImport.WriteOptions();
                write_options.Device = current_device;
                // The page count comes from the project file's entry, not from the device being
                // written.
                write_options.Num_Pages_In_Import = data.Num_Outputs;
                write_options.Import_Rows = validation_result.Valid_Rows;
                write_options.Store_To_Flash_On_Success = store_to_device;
                write_options.Write_Mode = force_write_of_all
                                           ? ProjectDataParameterImport.WriteMode.WriteAll
                                           : ProjectDataParameterImport.WriteMode.WriteDifferences;
                write_options.Validate_Writes_With_Readback = validate_write_with_readback;

                // OnConfigImported is called before the write starts, with a null first argument
                // and the same store flag the write uses.
                write_options.Device.OnConfigImported(null, store_to_device);

                // For both part families OPERATION is skipped and no configuration snapshot is
                // restored. The device reset is suppressed only for 92XX firmware at or below
                // 5.7.0: a 92XX on 5.7.0 gets true, one on 5.8.0 gets false, and a 90XX always
                // gets false.
                if (current_device.Part.Is_UCD92XX || current_device.Part.Is_UCD90XX)
                {
                    write_options.Skip_OPERATION = true;
                    write_options.Dont_Perform_Device_Reset = (current_device.Part.Is_UCD92XX && (current_device.Firmware.Version <= new Version(5, 7, 0)));
                    write_options.Restore_Configuration_Snapshot = false;
                }

                ProjectDataParameterImport.WriteStats stats = current_device.Write(write_options);
                Me.Log("Finished: wrote " + stats.Num_Written + " of " + stats.Num_To_Write + " parameters successfully with " + stats.Num_Errors + " errors", FactoryLogger.LoggerSeverity.Info, default(FactoryLogger.LoggerType), "Summary");
                if (stats.Num_Errors > 0)
                {
                    // StringUtils.Format fills the {} placeholder with the error count, e.g. 2
                    // errors give "2 error(s) occured while writing.". Each collected error
                    // message is then appended on its own line.
                    string exept_message = StringUtils.Format("{} error(s) occured while writing.", stats.Num_Errors);
                    if (stats.Error_Messages.Count > 0)
                    {
                        for (int count = 0; count < stats.Error_Messages.Count; count++)
                        {
                            exept_message += "\n" + stats.Error_Messages[count];
                        }

                    }
                    throw new FactoryScriptErrorException(exept_message);
                }
            }

            // Runs after every successful path that wrote or tried to write, so the plugin's
            // device object matches the device after a configuration that may have reset it.
            Me.Recreate_Device_If_Necessary();

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Runs the temperature calibration on every page of the current device, configured or not.
        /// The rail method itself returns without change on pages that are not configured. Any
        /// exception from one rail stops the loop and the later rails are not calibrated.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "Requires an instrumented theremometer if instrumented is selected for true.  However instrumentation isn't working so clicking instrumented will always return temperature readings of 25 degrees celcius.")]
        public static RunStatus UCD92XX_Calibrate_Temp_All_Rails([DefaultValue(12)]int num_of_pmbus_reads, 
                                                                 [DefaultValue(1)]int num_of_meter_reads, 
                                                                 [DefaultValue(10000)]int wait_after_page_calibration_ms, 
                                                                 [DefaultValue(false)]bool Instrumented,
                                                                 [DefaultValue(3)]int max_calibration_tries,
                                                                 [DefaultValue(5)] double percent_pass,
                                                                 [DefaultValue(10)] double percent_quit,
                                                                 [DefaultValue(false)]bool highest_accuracy_in_max_tries)
        {
            foreach (PageInfo current_rail in Me.Device.Pages)
            {
                // Rail numbers are passed 1-based. This method's own defaults apply here:
                // percent_quit 10 rather than the rail task's 20, and
                // wait_after_page_calibration_ms feeds the per-write pause.
                UCD92XX_Calibrate_Temp_Rail(current_rail.Index + 1, 
                                            num_of_pmbus_reads,
                                            num_of_meter_reads, 
                                            max_calibration_tries, 
                                            highest_accuracy_in_max_tries, 
                                            wait_after_page_calibration_ms,
                                            Instrumented,
                                            percent_quit,
                                            percent_pass);
            }
            
            return new RunStatus(RunStatus.Result.Passed);
        }

        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "", 
            Dependencies = "If instrumented then needs an instrumented temperature meter and the corresponding instrumentation initialization task for a temperature meter." +
                           "Note instrumentation isn't working. If you pick instrumented true then all measurements made will show 25 degrees celcius.")]
        public static RunStatus UCD92XX_Calibrate_Temp_Rail(int rail_num,
                                                            [DefaultValue(12)] int num_of_pmbus_reads,
                                                            [DefaultValue(1)] int num_of_meter_reads, 
                                                            [DefaultValue(3)] int max_calibration_tries,
                                                            [DefaultValue(false)] bool highest_accuracy_in_max_tries,
                                                            [DefaultValue(10000)] int Wait_After_write_ms, 
                                                            [DefaultValue(false)] bool Instrumented,
                                                            [DefaultValue(20)] double percent_quit,
                                                            [DefaultValue(10)] double percent_pass)
        {
            // Only the upper bound is checked against Num_Outputs; the 1-based rail number is then
            // turned into a 0-based page index.
            Validate_Rail_Num(rail_num);
            int rail_i = rail_num - 1;

            PMBusDevice device = Me.Device;

            Me.Log("percent_pass = " + percent_pass + " % percent_quit = " + percent_quit + " % exhaust max tries to get highest accuracy: "
                   + (highest_accuracy_in_max_tries ? "yes" : "no") + ".");

            PageInfo page = device.Pages[rail_i];

            // When Instrumented is false, Measure_Temperature shows the supplied dialog so the
            // operator types the reading instead.
            IFactoryInstrumentation instrumentation = Me.Instruments;
            // get meter temperature 
            double[] meter_temp_values = new double[num_of_meter_reads];
            for (int i = 0; i < num_of_meter_reads; i++)
            {
                meter_temp_values[i] = instrumentation.Measure_Temperature(rail_i + 1, 0, Instrumented,
                                                                            new NonInstrumentedGetDoubleDialog(
                                                                                 "[Rail# " + (rail_i + 1) + "] Enter measured ambient temperature: (A temperature sensor at the rail would be best)",
                                                                                 "Temperature reading", "°C"));
            }
            // Averages the meter readings; the flag passed to Average is true only when three or
            // more readings were taken.
            double meter_temperature_average = Me.Math.Average(num_of_meter_reads >= 3, meter_temp_values);
            Me.Log("Measured meter temperature is:  " + meter_temperature_average);

            // get device temperature 
            double[] device_temp_values = new double[num_of_pmbus_reads];

            // Pages that are not configured are left untouched and the task still returns Passed.
            if (page.Is_Configured)
            {
                // Each phase of the page gets its own retry loop; num_of_pmbus_reads readings of
                // READ_TEMPERATURE_2 for that page and phase are averaged per try.
                for (int phase = 0; phase < page.Num_Phases; phase++)
                {
                    for (int iteration = 0; iteration < max_calibration_tries; iteration++)
                    {
                        for (int device_temp_iteration = 0; device_temp_iteration < num_of_pmbus_reads; device_temp_iteration++)
                        {
                            device_temp_values[device_temp_iteration] = device.Commands.READ_TEMPERATURE_2(page.Index, (byte)phase).Immediate.Value;
                        }

                        double average_temp = Me.Math.Average(num_of_pmbus_reads >= 3, device_temp_values);
                        Me.Log("[Rail# " + (page.Index + 1) + " Phase# " + (phase + 1) + "] " + "Average for temperature: " + average_temp + "°C ",
                              "Summary");

                        // Read the original offset
                        double original_offset = device.Commands.TEMPERATURE_CAL_OFFSET(page.Index, (byte)phase).Latest.Value;
                        Me.Log("Original temperature cal offset for page index: " + page.Index + " and phase: " + phase + " is: " + original_offset);

                        // Example: device average 27 °C and meter 25 °C give a difference of 2, a
                        // new offset of original minus 2, and 8 % difference. With percent_pass 10
                        // that passes. Device 30 °C gives 20 %, which with percent_quit 20 throws
                        // because the quit test uses >=.
                        double difference = average_temp - meter_temperature_average;
                        double new_offset = original_offset - difference;
                        double percent_of_difference = Math.Abs(((average_temp - meter_temperature_average) / meter_temperature_average) * 100);

                        Me.Log("[Rail# " + (rail_i + 1) + " Phase# " + (phase + 1) + "] difference between pmbus temperature and meter temperature is: " + percent_of_difference + " %", "Summary");

                        // The quit check comes first, so a value beyond percent_quit throws even
                        // on the first try. Values between pass and quit fall through to the
                        // offset write and the next try.
                        if (percent_of_difference >= percent_quit)
                        {
                            throw new FactoryScriptErrorException("[Rail# " + (rail_i + 1) + " Phase# " + (phase + 1) + "] temperature percent difference of: " + percent_of_difference
                                + " is greater than percent_quit: " + percent_quit + " %");
                        }
                        else if (percent_of_difference <= percent_pass)
                        {
                            Me.Log("[Rail# " + (rail_i + 1) + " Phase# " + (phase + 1) + "] temperature is calibrated within percent_pass (" + percent_pass + " %).", "Summary");

                            // With highest_accuracy_in_max_tries set, a passing try still writes a
                            // new offset and pauses, and the loop goes on until
                            // max_calibration_tries is used up.
                            if (!highest_accuracy_in_max_tries)
                            {
                                break;
                            }
                        }

                        // The offset is always written from the offset read in this try, so each
                        // try corrects by the latest residual error. If no try reaches
                        // percent_pass the loop simply ends and the method still returns Passed.
                        device.Commands.TEMPERATURE_CAL_OFFSET(page.Index, (byte)phase).Write_Force(new_offset);

                        Me.Log("[Rail# " + (page.Index + 1) + " Phase# " + (phase + 1) + "] "
                               + "Old temperature_cal_offset: " + original_offset + " new_temperature_cal_offset: "
                               + new_offset + " and difference: " + (original_offset - new_offset), "Summary");

                        // Gives the sensor time to reflect the new offset before the next try's
                        // readings.
                        PMBusUtils.Pause(Wait_After_write_ms);
                    }
                }
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumentation requires a Driver_Instrumentation task and the necessary instrumented devices intialized with the appropriate tasks.")]
        public static RunStatus UCD92XX_Calibrate_Vout_All_Rails([DefaultValue(3)] double percent_pass,
                                                                 [DefaultValue(8)] double percent_quit, 
                                                                 [DefaultValue(3)] int max_calibration_tries, 
                                                                 [DefaultValue(true)] bool instrumented, 
                                                                 [DefaultValue(12)] int pmbus_reads, 
                                                                 [DefaultValue(12)] int measure_reads, 
                                                                 [DefaultValue(false)] bool highest_accuracy_in_max_tries,
                                                                 [DefaultValue(10)] double push_OV_UV_fault_limits_percent,
                                                                 [DefaultValue(5)] double push_OV_UV_warn_limits_percent, 
                                                                 [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            // For every output, the margin-high value becomes set point 1, margin-low becomes set
            // point 2 and VOUT_COMMAND becomes the nominal voltage. All three are read before that
            // rail's calibration starts. The first rail that throws stops the loop.
            for (int rail_i = 0; rail_i < Me.Device.Num_Outputs; rail_i++)
            {
                UCD92XX_Calibrate_Vout_Rail(rail_i + 1,
                                             Me.Device.Commands.VOUT_MARGIN_HIGH(rail_i).Latest.Value, 
                                             Me.Device.Commands.VOUT_MARGIN_LOW(rail_i).Latest.Value,
                                             Me.Device.Commands.VOUT_COMMAND(rail_i).Latest.Value,
                                             percent_pass, 
                                             percent_quit, 
                                             max_calibration_tries, 
                                             instrumented, 
                                             pmbus_reads, 
                                             measure_reads,
                                             highest_accuracy_in_max_tries,
                                             push_OV_UV_fault_limits_percent, 
                                             push_OV_UV_warn_limits_percent, 
                                             turn_other_rails_off_during_calibration);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumentation requires a Driver_Instrumentation task.")]
        public static RunStatus UCD92XX_Calibrate_Vout_Rail_Margins(int rail_number,
                                                                    [DefaultValue(3)] double percent_pass, 
                                                                    [DefaultValue(8)] double percent_quit, 
                                                                    [DefaultValue(3)] int max_calibration_tries, 
                                                                    [DefaultValue(true)] bool instrumented, 
                                                                    [DefaultValue(12)] int pmbus_reads, 
                                                                    [DefaultValue(12)] int measure_reads, 
                                                                    [DefaultValue(false)] bool highest_accuracy_in_max_tries,
                                                                    [DefaultValue(10)] double push_OV_UV_fault_limits_percent,
                                                                    [DefaultValue(5)] double push_OV_UV_warn_limits_percent, 
                                                                    [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            // Single-rail variant of the all-rails task: rail_number is 1-based, so the page index
            // for the three register reads is rail_number - 1.
            return UCD92XX_Calibrate_Vout_Rail(rail_number,
                                               Me.Device.Commands.VOUT_MARGIN_HIGH(rail_number - 1).Latest.Value,
                                               Me.Device.Commands.VOUT_MARGIN_LOW(rail_number - 1).Latest.Value,
                                               Me.Device.Commands.VOUT_COMMAND(rail_number - 1).Latest.Value,
                                               percent_pass, 
                                               percent_quit, 
                                               max_calibration_tries, 
                                               instrumented,
                                               pmbus_reads, 
                                               measure_reads, 
                                               highest_accuracy_in_max_tries,
                                               push_OV_UV_fault_limits_percent, 
                                               push_OV_UV_warn_limits_percent, 
                                               turn_other_rails_off_during_calibration);
        }

        /// <summary>
        /// Two-point calibration of one rail. Readings at two set points give new VOUT_SCALE_LOOP
        /// and VOUT_SCALE_MONITOR; readings at nominal give new VOUT_CAL_OFFSET and
        /// VOUT_CAL_MONITOR. A verification at nominal decides pass, retry or quit. The finally
        /// block restores VID mode, the four limits and VOUT_COMMAND whatever happens.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumentation requires a Driver_Instrumentation task.")]
        public static RunStatus UCD92XX_Calibrate_Vout_Rail(int rail_number,
                                                            double set_point_1_V,
                                                            double set_point_2_V, 
                                                            double nominal_V,
                                                            [DefaultValue(3)] double percent_pass, 
                                                            [DefaultValue(8)] double percent_quit,
                                                            [DefaultValue(3)] int max_calibration_tries, 
                                                            [DefaultValue(true)] bool instrumented, 
                                                            [DefaultValue(12)] int pmbus_reads, 
                                                            [DefaultValue(12)] int measure_reads, 
                                                            [DefaultValue(false)] bool highest_accuracy_in_max_tries,
                                                            [DefaultValue(10)] double push_OV_UV_fault_limits_percent,
                                                            [DefaultValue(5)] double push_OV_UV_warn_limits_percent, 
                                                            [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            Validate_Rail_Num(rail_number);
            int rail_i = rail_number - 1; // switch rail_number to rail_i

            // Set once the first passing attempt is seen and never cleared, so later attempts in
            // highest-accuracy mode cannot undo a pass.
            bool calibrated = false;
            var current_report_logger_type = "Summary";

            PMBusDevice device = Me.Device;
            try
            {
                // With this option every rail is stopped first (throwing if any keeps regulating),
                // so only the rail started below is running during calibration.
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion();
                    Me.Log("Turn off all rails. The device's rail: " + (rail_i + 1) + " is currently on: " + device.Is_Configured_To_Regulate(rail_i));
                }

                device.Default_Page_Selection = DefaultPageSelect.Specific_Page(rail_i);

                // VID mode stays disabled for the whole calibration; the finally block restores it
                // even when a later step throws.
                device.Disable_VID_Mode(rail_i);

                // Uses the SLEEP_TIME_ON pause and throws if the rail did not come on, before any
                // limit is changed.
                UCD9XXX_start_conversion(device, rail_i);

                /* Save the original register */
                device.Commands.VOUT_OV_FAULT_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_OV_WARN_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_UV_FAULT_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_UV_WARN_LIMIT(rail_i).Take_Snapshot();

                // Widens the limits around the highest and lowest target voltages so stepping
                // VOUT_COMMAND between set points does not trip them. Example: set points 1.1 and
                // 0.9 V, nominal 1.0 V, 10 % and 5 % give OV fault 1.21 V, OV warn 1.155 V, UV
                // fault 0.81 V and UV warn 0.855 V.
                alter_vout_limit_high(rail_i, Me.Math.Max(set_point_1_V, set_point_2_V, nominal_V),
                    push_OV_UV_fault_limits_percent, push_OV_UV_warn_limits_percent);

                alter_vout_limit_low(rail_i, Me.Math.Min(set_point_1_V, set_point_2_V, nominal_V),
                    push_OV_UV_fault_limits_percent, push_OV_UV_warn_limits_percent);

                // These four original values are only used in the final report logs at the end of
                // the try block.
                double original_scale_loop = device.Commands.VOUT_SCALE_LOOP(rail_i).Latest.Value;
                Me.Log("Original Vout_Scale_Loop on rail #" + (rail_i + 1) + ": " + original_scale_loop);
                double original_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                Me.Log("Original Vout_cal_Offset on rail #" + (rail_i + 1) + ": " + original_cal_offset);
                double original_scale_monitor = device.Commands.VOUT_SCALE_MONITOR(rail_i).Latest.Value;
                Me.Log("Original Vout_scale_monitor on rail #" + (rail_i + 1) + ": " + original_scale_monitor);
                double original_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;
                Me.Log("Original Vout_scale_monitor on rail #" + (rail_i + 1) + ": " + original_cal_monitor);

                /* begin to calibrate */
                for (int try_i = 0; try_i < max_calibration_tries; try_i++)
                {
                    /* Setpoint 1 */
                    Me.Log("****************Calibrate attempt: " + (try_i + 1) + "/" + max_calibration_tries);
                    // Each attempt starts at set point 1, waits 300 ms for the output to settle
                    // and clears faults left by the step before reading.
                    device.Commands.VOUT_COMMAND(rail_i).Write_Force(set_point_1_V);

                    PMBusUtils.Pause(300);
                    Manufacturing.Clear_Faults();

                    double rail1_pmbus_1 = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double rail1_measure_1 = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);

                    Me.Log("Voltage Setpoint 1: " + set_point_1_V + " V");
                    Me.Log("average vout sensed through pmbus: " + rail1_pmbus_1 + " V");
                    Me.Log("average vout measured through measurement: " + rail1_measure_1 + " V");

                    /* Setpoint 2 */
                    device.Commands.VOUT_COMMAND(rail_i).Write_Force(set_point_2_V);
                    PMBusUtils.Pause(300);
                    Manufacturing.Clear_Faults();

                    // Both readings at each set point are taken before any register is changed in
                    // this attempt, so the two-point math below uses values from one calibration
                    // state.
                    double rail1_pmbus_2 = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double rail1_measure_2 = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);

                    Me.Log("Voltage Setpoint 2: " + set_point_2_V + " V");
                    Me.Log("average vout sensed through pmbus: " + rail1_pmbus_2 + " V");
                    Me.Log("average vout measured through measurement: " + rail1_measure_2 + " V");

                    /* Calculation and Calibration */
                    double pre_scale_loop = device.Commands.VOUT_SCALE_LOOP(rail_i).Latest.Value;
                    // Ratio of the measured swing to the commanded swing. Example: set points 1.2
                    // and 0.8 V measured as 1.18 and 0.79 V give -0.39 / -0.4 = 0.975. A scale
                    // loop of 0.5 then becomes 0.5128. Equal set points divide by zero.
                    double Difference_Rail1_Measure = (rail1_measure_2 - rail1_measure_1) / (set_point_2_V - set_point_1_V);
                    double new_scale_loop = pre_scale_loop / Difference_Rail1_Measure;
                    device.Commands.VOUT_SCALE_LOOP(rail_i).Write_Force(new_scale_loop);
                    Me.Log("original vout scale loop: " + pre_scale_loop + "--> new scale loop: " + new_scale_loop);

                    double pre_scale_monitor = device.Commands.VOUT_SCALE_MONITOR(rail_i).Latest.Value;
                    // The variable is reused for the monitor ratio: sensed swing over measured
                    // swing. Sensed 1.19 and 0.795 V against measured 1.18 and 0.79 V give -0.395
                    // / -0.39 ≈ 1.0128, and the scale monitor is multiplied by that.
                    Difference_Rail1_Measure = (rail1_pmbus_2 - rail1_pmbus_1) / (rail1_measure_2 - rail1_measure_1);
                    double new_scale_Monitor = pre_scale_monitor * Difference_Rail1_Measure;
                    device.Commands.VOUT_SCALE_MONITOR(rail_i).Write_Force(new_scale_Monitor);
                    Me.Log("original vout scale monitor: " + pre_scale_monitor + "--> new scale monitor: " + new_scale_Monitor);

                    // Back to nominal with the same 300 ms settle and fault clear, so the offset
                    // step sees the output under the new scale values.
                    device.Commands.VOUT_COMMAND(rail_i).Write_Force(nominal_V);
                    PMBusUtils.Pause(300);
                    Manufacturing.Clear_Faults();

                    double pmbus_meters_raw = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double measured_meters_raw = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);
                    Me.Log("Nominal voltage: " + nominal_V + " V Sensed output: " + pmbus_meters_raw + " V Measured output: " + measured_meters_raw + " V");

                    double pre_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                    // Offset correction by the measured error. Nominal 1.0 V measured at 1.01 V
                    // lowers VOUT_CAL_OFFSET by 0.01. If sensed reads 1.015 V, VOUT_CAL_MONITOR is
                    // lowered by 0.005, the sensed-minus-measured gap.
                    double new_cal_offset = pre_cal_offset - (measured_meters_raw - nominal_V);
                    device.Commands.VOUT_CAL_OFFSET(rail_i).Write_Force(new_cal_offset);
                    Me.Log("original vout cal offset: " + pre_cal_offset + " new vout cal offset: " + new_cal_offset);

                    double pre_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;
                    double new_cal_monitor = pre_cal_monitor - (pmbus_meters_raw - measured_meters_raw);
                    device.Commands.VOUT_CAL_MONITOR(rail_i).Write_Force(new_cal_monitor);
                    Me.Log("original vout cal monitor: " + pre_cal_monitor + " new vout cal monitor: " + new_cal_monitor);

                    /* Verification */
                    double pmbus_nominal = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double measured_nominal = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);
                    /* verification log */
                    Me.Log("[Rail#" + (rail_i + 1) + "] Attempt: " + (try_i + 1) + "/" + max_calibration_tries
                        + " nominal: " + nominal_V + " V pmbus: " + pmbus_nominal + " V measured: " + measured_nominal + " V",
                        current_report_logger_type);

                    // Both errors are percentages of nominal_V, e.g. 1.02 V against 1.0 V is 2 %;
                    // a nominal of 0 divides by zero.
                    double accuracy_of_pmbus = Math.Abs(((pmbus_nominal - nominal_V) / nominal_V) * 100);
                    double accuracy_of_measurement = Math.Abs(((measured_nominal - nominal_V) / nominal_V) * 100);

                    Me.Log("[Rail#" + (rail_i + 1) + "] pmbus accuracy: " + accuracy_of_pmbus + " % measure accuracy: "
                        + accuracy_of_measurement + " % tolerance: " + percent_pass + " % range: " + percent_quit + " %",
                        current_report_logger_type);

                    // Pass needs both errors at or below percent_pass; quit needs either above
                    // percent_quit. With 3 and 8: 1 % and 2 % pass, 5 % on either goes to the next
                    // attempt, and 9 % on either throws.
                    if ((accuracy_of_pmbus <= percent_pass) && (accuracy_of_measurement <= percent_pass))
                    {
                        if (!calibrated)
                        {
                            Me.Log("[Rail#" + (rail_i + 1) + "] Successful on attempt: " + (try_i + 1) + "/" + max_calibration_tries,
                                current_report_logger_type);

                            calibrated = true; // the standing "if" will only execute once
                        }

                        // In highest-accuracy mode the loop keeps recalibrating for the remaining
                        // attempts after a pass, each one starting again from set point 1.
                        if (highest_accuracy_in_max_tries)
                        {
                            continue;
                        }
                        else
                        {
                            break;
                        }
                    }
                    else if ((accuracy_of_pmbus > percent_quit) || (accuracy_of_measurement > percent_quit))
                    {
                        throw new FactoryScriptErrorException("[Rail#" + (rail_i + 1) + "] Quitting calibration because the following percentages were beyond the threshold of "
                            + percent_quit + " % to which calibration applies: "
                            + (accuracy_of_pmbus > percent_quit ? ("- PMBus percent accuracy @ " + accuracy_of_pmbus + " %") : "")
                            + (accuracy_of_measurement > percent_quit ? ("- measurement percent accuracy @ " + accuracy_of_measurement + " %") : "")
                            + ".");
                    }
                }

                // Only reached when the loop ends without throwing; on a thrown error the rails
                // are left as they were when it failed.
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion();
                }

                // VOUT_COMMAND is put back to nominal before the final values are read; the
                // finally block writes it once more.
                device.Commands.VOUT_COMMAND(rail_i).Write_Force(nominal_V);

                /* Report this rail's value */
                double final_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                double final_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;
                double final_scale_loop = device.Commands.VOUT_SCALE_LOOP(rail_i).Latest.Value;
                double final_scale_monitor = device.Commands.VOUT_SCALE_MONITOR(rail_i).Latest.Value;

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_scale_loop: " + final_scale_loop + " original: " + original_scale_loop,
                    current_report_logger_type);

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_cal_offset: " + final_cal_offset + " original: " + original_cal_offset,
                    current_report_logger_type);

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_scale_monitor: " + final_scale_monitor + " original: " + original_scale_monitor,
                    current_report_logger_type);

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_cal_monitor: " + final_cal_monitor + " original: " + original_cal_monitor,
                    current_report_logger_type);

                // Thrown inside the try, so the finally block still restores VID mode, the limits
                // and VOUT_COMMAND before the error leaves the method.
                if (!calibrated)
                {
                    throw new FactoryScriptErrorException("Was not able to calibrate in: " + max_calibration_tries + " tries");
                }
            }
            finally
            {
                // Runs on success and on every exception, including the quit, the not-calibrated
                // error and operator cancels from measurement dialogs.
                device.Restore_VID_Mode(rail_i);

                /* Restore the latest config when exception */
                device.Commands.VOUT_OV_FAULT_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_OV_WARN_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_UV_FAULT_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_UV_WARN_LIMIT(rail_i).Restore_Snapshot(true);

                /* Set the Vout command back to nominal */
                device.Commands.VOUT_COMMAND(rail_i).Write_Force(nominal_V);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Interactive two-point output current calibration for every configured page and each of
        /// its phases. The operator sets an electronic load to two reference currents and the
        /// sensed IOUT readings drive new IOUT_CAL_OFFSET and IOUT_CAL_GAIN values. The loop
        /// repeats until both are within tolerance, the operator gives up, or a value falls out of
        /// range.
        /// </summary>
        public static RunStatus UCD91XX_Calibrate_Iout(PMBusDevice device, double expected_vout_value, double vout_tolerance, double load_current_ref_1, double load_current_ref_2, double offset_range, double offset_tolerance, double gain_range_percentage, double gain_tolerance_A)
        {
            foreach (PageInfo current_rail in device.Pages)
            {
                if (current_rail.Is_Configured)
                {
                    // Every rail is stopped and then only the page being calibrated is started, so
                    // the load current flows through one rail.
                    UCD9XXX_Stop_Conversion();
                    UCD9XXX_start_conversion(device, current_rail.Index);
                    Me.Log("Starting conversion on: " + (current_rail.Index + 1));
                    Verify_Rail_Is_Configured_On(current_rail.Index);

                    // Page-less commands such as READ_VOUT() below act on this default page, so it
                    // must be set before the Vout check.
                    device.Default_Page_Selection = DefaultPageSelect.Specific_Page(current_rail.Index);
                    Me.Log("Setting default page: " + (current_rail.Index + 1));
                    Me.Log("Doing Iout calibration of Phases on page: " + (current_rail.Index + 1));

                    // Phases are counted from 1 here for the log and prompts; each command gets
                    // the 0-based phase - 1.
                    for (int phase = 1; phase <= current_rail.Num_Phases; phase++)
                    {
                        device.Enable_Single_Phase((byte)(phase - 1));
                        Me.Log("Phase: " + phase + " has been enabled");
                        PMBusUtils.Pause(500);

                        double vout_value = device.Commands.READ_VOUT().Immediate.Value;
                        Me.Log("Rail# " + (current_rail.Index + 1) + " phase: " + phase + " turned output on, vout is: " + vout_value + " V");

                        // Percentage error against the expected voltage, e.g. 1.03 V against 1.0 V
                        // is 3 %; with vout_tolerance 2 the phase is rejected before any current
                        // calibration.
                        double vout_percent_difference = Math.Abs(vout_value - expected_vout_value) / expected_vout_value * 100;
                        Me.Log("vout tolerance: " + vout_tolerance + "%");
                        Me.Log("percent difference is: " + vout_percent_difference + "%");
                        if (vout_percent_difference > vout_tolerance)
                        {
                            throw new FactoryScriptErrorException("expected output to be 1V, it was found to be: " + vout_value + "-- percent difference intolerable");
                        }

                        bool offset_calibrated = false;
                        bool gain_calibrated = false;
                        int attempt = 0;
                        // Each flag becomes true once and is never cleared, so a phase finishes
                        // once both have passed in some attempt.
                        while (!offset_calibrated || !gain_calibrated)
                        {
                            attempt++;

                            var message_result = Me.Message("Constant Current Mode settings ...",
                                (attempt > 1 ? "(Need more points to calibrate)\n" : "") + "1. Set electronic load to be \"Constant Current Mode.\"\n2. Set the load current to " + load_current_ref_1 + " A.\n3. Press \"OK\" when completed.",
                                PluginTypes.MessageBoxType.OkCancel);
                            if (message_result.Cancelled)
                            {
                                throw new FactoryScriptCancelledException("User cancelled on continuing calibration.");
                            }

                            // Each READ_IOUT happens after the operator confirms the load setting,
                            // so it reflects that reference current.
                            double iout_ref_1 = device.Commands.READ_IOUT(current_rail.Index, (byte)(phase - 1)).Immediate.Value;
                            Me.Log("By specifying page Index and phase, iout value is: " + iout_ref_1 + " A");

                            message_result = Me.Message("Constant Current Mode settings ...",
                                (attempt > 1 ? "(Need more points to calibrate)\n" : "") + "1. Choose \"Constant Current Mode.\"\n2. Set the load current to " + load_current_ref_2 + "A.\n3. Press \"OK\" when completed.",
                                PluginTypes.MessageBoxType.OkCancel);
                            if (message_result.Cancelled)
                            {
                                throw new FactoryScriptCancelledException("User cancelled on continuing calibration for iout.");
                            }

                            double iout_ref_2 = device.Commands.READ_IOUT(current_rail.Index, (byte)(phase - 1)).Immediate.Value;
                            Me.Log("By specifying page Index and phase, PMBus iout value is: " + iout_ref_2 + " A");

                            double original_offset = device.Commands.IOUT_CAL_OFFSET(current_rail.Index, (byte)(phase - 1)).Latest.Value;
                            Me.Log("uncalibrated IOUT CAL OFFSET: " + original_offset);
                            double original_gain = device.Commands.IOUT_CAL_GAIN(current_rail.Index, (byte)(phase - 1)).Latest.Value;
                            Me.Log("uncalibrated IOUT CAL GAIN: " + original_gain);

                            // Solves the line through the two points. Example: references 5 and 15
                            // A, readings 5.2 and 15.4 A, gain 1 give offset (5·15.4 − 15·5.2)/10
                            // = −0.1 and gain 10.2/10 = 1.02. Equal references divide by zero.
                            double calculated_offset = (load_current_ref_1 * iout_ref_2 - load_current_ref_2 * iout_ref_1) * original_gain / (load_current_ref_2 - load_current_ref_1);
                            double calculated_gain = (iout_ref_2 - iout_ref_1) * original_gain / (load_current_ref_2 - load_current_ref_1);

                            Me.Log("Calculated offset: " + calculated_offset + " A");
                            Me.Log("iout offset range: " + offset_range + " A");
                            Me.Log("iout offset toleranec: " + offset_tolerance + " A");

                            // An offset beyond offset_range stops the task; one within
                            // offset_tolerance marks the offset done.
                            if (Math.Abs(calculated_offset) > offset_range)
                            {
                                throw new FactoryScriptErrorException("Calculated offset is out of range.");
                            }
                            if (Math.Abs(calculated_offset) <= offset_tolerance)
                            {
                                offset_calibrated = true;
                                Me.Log("offset is already calibrated.");
                            }

                            double difference_ref_1 = Math.Abs(iout_ref_1 - load_current_ref_1);
                            double difference_ref_2 = Math.Abs(iout_ref_2 - load_current_ref_2);
                            Me.Log("Calculated scale: " + calculated_gain);
                            Me.Log("Current difference with respect to ref 1: " + difference_ref_1 + " A");
                            Me.Log("Current difference with respect to ref 2: " + difference_ref_2 + " A");
                            Me.Log("iout gain range: " + gain_range_percentage + " %");
                            Me.Log("iout gain tolerance: " + gain_tolerance_A + " A");

                            // Relative change of the computed gain, e.g. 1.02 against 1.0 is 2 %;
                            // beyond gain_range_percentage the task throws.
                            double? gain_percent_difference = Math.Abs((calculated_gain - original_gain) / original_gain) * 100;
                            Me.Log("Percentage difference between calculated gain and original gain: " + gain_percent_difference + " %");

                            if (gain_percent_difference > gain_range_percentage)
                            {
                                throw new FactoryScriptErrorException("Gain percentage is out of range: " + gain_percent_difference + " % > range:" + gain_range_percentage + " %");
                            }

                            // The gain is accepted only when both readings are within
                            // gain_tolerance_A amps of their references, e.g. errors 0.2 and 0.4 A
                            // pass a 0.5 A tolerance.
                            if (difference_ref_1 <= gain_tolerance_A && difference_ref_2 <= gain_tolerance_A)
                            {
                                gain_calibrated = true;
                                Me.Log("Gain is calibrated.");
                            }

                            // Leaves before writing, so the registers keep the values that
                            // produced the passing readings.
                            if (gain_calibrated && offset_calibrated)
                            {
                                Me.Log("Both offset and gain are calibrated.");
                                break;
                            }

                            // Otherwise both computed values are written, even if one of them was
                            // already within tolerance.
                            device.Commands.IOUT_CAL_OFFSET(current_rail.Index, (byte)(phase - 1)).Write_Force(calculated_offset);
                            Me.Log("calculated offset of : " + calculated_offset + " was written.");
                            device.Commands.IOUT_CAL_GAIN(current_rail.Index, (byte)(phase - 1)).Write_Force(calculated_gain);
                            Me.Log("calculated gain of : " + calculated_gain + " was written.");

                            // Every third attempt the operator is asked whether to go on. Retry
                            // resets the counter, so the question comes back after three more
                            // attempts. Ignore leaves this phase uncalibrated and moves on to the
                            // next phase.
                            if (attempt == 3)
                            {
                                var choice = Me.Message("Continue calibrating iout offset and iout gain for page: " + (current_rail.Index + 1) + " phase: " + phase + " ?",
                                    "The calculated offset is: " + calculated_offset + "A and the calculated gain is: " + calculated_gain + " for page: " + (current_rail.Index + 1) + " phase: " + phase
                                    + ".\n\nTo continue trying to calibrate click Retry.\nTo move on click Ignore.\nTo quit click Abort.",
                                    PluginTypes.MessageBoxType.AbortRetryIgnore, PluginTypes.MessageBoxIconType.Warning);

                                if (choice.Retry)
                                {
                                    Me.Log("User has selected to retry calibration process.");
                                    attempt = 0;
                                }
                                else
                                {
                                    if (choice.No)
                                    {
                                        Me.Log("User has selected to abort.");
                                        throw new FactoryScriptErrorException("Couldn't calibrate current gain and current offset for for page: " + (current_rail.Index + 1) + " phase: " + phase + " to within tolerance - user aborted");
                                    }
                                    if (choice.Ignore)
                                    {
                                        Me.Log("User has selected to ignore uncalibrated current gain and current offset for for page: " + (current_rail.Index + 1) + " phase: " + phase + " and has continued to next task.");
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }

                // Runs after each page in the loop, configured or not, so no rail is left
                // regulating before the next page starts.
                if (device.Num_Rails_Configured_To_Regulate > 0)
                {
                    UCD9XXX_Stop_Conversion();
                    Me.Log("All conversion should've stopped. Number of rails configured to convert:  " + device.Num_Rails_Configured_To_Regulate);
                }
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Stores the device's current settings as defaults through Store_Default with both
        /// arguments null, then reports Passed.
        /// </summary>
        public static RunStatus UCD9XXX_StoreAll(PMBusDevice device)
        {
            device.Store_Default(null, null);
            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Discovery runs only when no adapter is already known, because &amp;&amp; short-circuits;
        /// it throws only when discovery also finds none.
        /// </summary>
        public static void Attach_SMBus_Adapter_If_None()
        {
            if (CALTERIX.SAA.SMBusAdapter.Adapters.Count == 0 && CALTERIX.SAA.SMBusAdapter.Discover() == 0)
            {
                throw new FactoryScriptErrorException("there are no Contoso USB adapters (aka SAA) attached to the PC");
            }
        }

        /// <summary>
        /// Task wrapper that applies the device's discrete operation mode configuration to the
        /// current device and reports Passed.
        /// </summary>
        [TaskRenamedFromAttribute("On_Off_Configuration_OperationOnly", "Renamed so that it can be more comprehensive")]
        [TaskAttribute(TaskAttribute.TaskType.SMBus, "1.0.0", "")]
        public static RunStatus Configure_Discrete_Operation_Mode()
        {
            Me.Device.Configure_Discrete_Operation_Mode();
            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Task wrapper that reverses Configure_Discrete_Operation_Mode on the current device.
        /// </summary>
        [TaskRenamedFromAttribute("Restore_On_Off_Configuration", "Renamed to be more encompassing.  See Configure_Discrete_Operation_Mode description for more information.")]
        [TaskAttribute(TaskAttribute.TaskType.SMBus, "1.0.0", "", Dependencies = "Assumes you called task:Configure_Discrete_Operation_Mode")]
        public static RunStatus Undo_Configure_Discrete_Operation_Mode()
        {
            Me.Device.Undo_Configure_Discrete_Operation_Mode();
            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Averages sensed and measured output current for one page and phase and logs both with
        /// their difference against the current setpoint. The sensed average comes back in the
        /// first out parameter and the measured average in the second, so callers must pass them in
        /// that order.
        /// </summary>
        public static void UCD9240_Read_Average_Measured_And_Device_Current(int page_i, int phase_i, int num_of_pmbus_reads, int num_of_meter_reads, bool instrumented, IFactoryInstrumentation instrumentation, double current, PMBusDevice device, out double iout_pmbus_avg, out double iout_meter_avg)
        {
            iout_pmbus_avg = UCD92XX_Read_Average_Device_Iout(page_i, phase_i, num_of_pmbus_reads, device);
            iout_meter_avg = UCD92XX_Read_Average_Measured_Iout(page_i, phase_i, num_of_meter_reads, instrumented, instrumentation);
            Me.Log("Setpoint: " + current + " A, Sensed output: " + iout_pmbus_avg + " A, Measured output: " + iout_meter_avg + " A, Difference: " + (iout_pmbus_avg - iout_meter_avg) + " A");
        }

        /// <summary>
        /// Averages num_of_meter_reads output-current readings from the instrumentation, or from
        /// operator dialogs when not instrumented. phase_i only appears in the dialog text; the
        /// measurement call takes the 1-based rail number.
        /// </summary>
        private static double UCD92XX_Read_Average_Measured_Iout(int page_i, int phase_i, int num_of_meter_reads, bool instrumented, IFactoryInstrumentation instrumentation)
        {
            var current_values = new double[num_of_meter_reads];
            for (int i = 0; i < current_values.Length; i++)
            {
               current_values[i] = instrumentation.Measure_Output_Current(page_i + 1, instrumented, new NonInstrumentedGetDoubleDialog("Enter the measured output current on rail# " + (page_i + 1) + " phase#" + phase_i, "Enter current", "A"));
            }
            return Me.Math.Average(num_of_meter_reads >= 3, current_values);
        }

        /// <summary>
        /// Averages num_of_pmbus_reads READ_IOUT readings for one page and phase; the Average flag
        /// is true only with three or more readings.
        /// </summary>
        private static double UCD92XX_Read_Average_Device_Iout(int page_i, int phase_i, int num_of_pmbus_reads, PMBusDevice device)
        {
            var pmbus_iout_values = new double[num_of_pmbus_reads];
            for (int i = 0; i < pmbus_iout_values.Length; i++)
            {
                pmbus_iout_values[i] = device.Commands.READ_IOUT(page_i, phase_i).Immediate.Value;
            }
            return Me.Math.Average(num_of_pmbus_reads >= 3, pmbus_iout_values);
        }

        /// <summary>
        /// Refreshes and logs the status registers, then throws at the first of
        /// STATUS_MFR_SPECIFIC, STATUS_VOUT and STATUS_IOUT for the page that has any bit set. Last
        /// it throws if the OFF bit of STATUS_BYTE is set.
        /// </summary>
        public static void UCD92XX_Check_Status(int page_index)
        {
            Me.Device.Refresh_Status_Registers(false);
            Me.Log(Me.Device.Status_Register_Summary(false));

            Check_Status(Me.Device.Commands.STATUS_MFR_SPECIFIC());
            Check_Status(Me.Device.Commands.STATUS_VOUT(page_index));
            Check_Status(Me.Device.Commands.STATUS_IOUT(page_index));

            if (Me.Device.Commands.STATUS_BYTE().Immediate[StatusByte.ID.Is_Off])
            {
                throw new FactoryScriptErrorException("All rails on the device are off; OFF bit in STATUS_BYTE is set");
            }
        }

        /// <summary>
        /// Refreshes and logs the status registers, then checks every status register in a fixed
        /// order and throws at the first with any bit set. The order is the word, the per-page
        /// Vout, Iout and temperature registers, input, communication, other, manufacturer and both
        /// fan registers. Earlier registers in the list hide faults in later ones.
        /// </summary>
        public static void UCD92XX_Check_Status_All()
        {
            var device = Me.Device;

            Me.Device.Refresh_Status_Registers(false);
            Me.Log(device.Status_Register_Summary(false));

            // PHASE_INFO is read with page 0 selected, and its configured-page count bounds the
            // per-page loops, covering pages 0 to Num_Configured_Pages − 1.
            device.Default_Page_Selection = DefaultPageSelect.Specific_Page(0);
            var phase_info = device.Commands.PHASE_INFO().Latest;

            Check_Status(device.Commands.STATUS_WORD());

            for (int page_i = 0; page_i < phase_info.Num_Configured_Pages; page_i++)
            {
                Check_Status(device.Commands.STATUS_VOUT(page_i));
            }
            for (int page_i = 0; page_i < phase_info.Num_Configured_Pages; page_i++)
            {
                Check_Status(device.Commands.STATUS_IOUT(page_i));
            }

            Check_Status(device.Commands.STATUS_INPUT());

            for (int page_i = 0; page_i < phase_info.Num_Configured_Pages; page_i++)
            {
                Check_Status(device.Commands.STATUS_TEMPERATURE(page_i));
            }

            Check_Status(device.Commands.STATUS_CML());
            Check_Status(device.Commands.STATUS_OTHER());
            Check_Status(device.Commands.STATUS_MFR_SPECIFIC());

            Check_Status(device.Commands.STATUS_FANS_1_2());
            Check_Status(device.Commands.STATUS_FANS_3_4());
        }

        //92XX checks
        public static RunStatus UCD92XX_Calibrate_Iout_Page_Phase(int page_index, int phase_i, double max_phase_current, int num_of_pmbus_reads, int num_of_meter_reads,
                                                    int max_calibration_tries, double rise_time, double fall_time, double percent_pass, double percent_quit,
                                                    bool highest_accuracy_in_max_tries, bool instrumented, int time_between_vout_on_and_load_on_ms, bool turn_other_rails_off_during_calibration)
        {
            // Instrumented current calibration for one page and phase. It presets the offset at 10
            // % of the phase maximum, then each try fits a new IOUT_CAL_GAIN from the 10 % and 90
            // % points and re-trims the offset at 10 %. It then confirms the accuracy at 50 % and
            // 100 %. The finally block stops the rail if requested, removes the load, re-enables
            // all phases and restores the fault settings and limits.
            bool calibrated = false;

            var instrumentation = Me.Instruments;

            /* Configurate Iout Load Current (90%) & UCD9240 */
            double low_current = 0.1 * max_phase_current;
            // low_current is 10 % and max_current is 90 % of max_phase_current. With
            // 16 A these are 1.6 A and 14.4 A. The confirmation checks below use 50 % and 100 % (8
            // A and 16 A).
            double max_current = 0.9 * max_phase_current;
            if (instrumented)
            {
                // Only the instrumented load is programmed with the 10 % and 90 % currents and the
                // rise and fall rates; a manual load is set by the operator through the dialogs
                // below.
                instrumentation.Configure_Load(low_current, max_current, page_index + 1, rise_time, fall_time);
                double load_voltage = 0.32;
                instrumentation.Configure_Load_Voltage(page_index + 1, load_voltage, false, true);
            }

            var device = Me.Device;
            // Faults are cleared and the page selected before the page and phase checks, so the
            // errors below reflect the requested page.
            UCD9XXX_Clear_Faults(device);
            device.Default_Page_Selection = DefaultPageSelect.Specific_Page(page_index);

            Check_Page_Enabled(page_index, device);

            int number_of_phases = device.Pages[page_index].Num_Phases;
            // Phase indices are 0-based, so a page with 2 phases accepts 0 and 1 only.
            if (phase_i >= number_of_phases)
            {
                throw new FactoryScriptErrorException(String.Format("calibrate Iout 92XX of page: {0} and phase: {1} is not valid as this phase doesn't exist", page_index, phase_i));
            }

            // From here only this phase carries current; Enable_All_Phases in the finally block
            // undoes it.
            device.Enable_Single_Phase(page_index, phase_i);
            /* Save the original value */
            var oc_fault_response = device.Commands.IOUT_OC_FAULT_RESPONSE(page_index);
            var uc_fault_response = device.Commands.IOUT_UC_FAULT_RESPONSE(page_index);
            // The over- and under-current fault responses are snapshotted before they are changed
            // inside the try and restored in the finally block.
            oc_fault_response.Take_Snapshot();/* saves the initial value */
            uc_fault_response.Take_Snapshot();

            device.Commands.VOUT_OV_FAULT_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_OV_WARN_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_UV_FAULT_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_UV_WARN_LIMIT(page_index).Take_Snapshot();
            // interval for VOUT_OV_UV fault limit
            alter_vout_limit_high(page_index, device.Commands.VOUT_COMMAND(page_index).Latest.Value, 15, 10);
            alter_vout_limit_low(page_index, device.Commands.VOUT_COMMAND(page_index).Latest.Value, 15, 10);

            try
            {
                // Both responses are written as encoded 0 while the load steps run; the snapshots
                // above bring back the original values.
                oc_fault_response.Write_Encoded(0);
                uc_fault_response.Write_Encoded(0);

                // The pause given here is the delay between the output starting and the load being
                // applied next.
                UCD9XXX_start_conversion(device, page_index, time_between_vout_on_and_load_on_ms);

                instrumentation.Activate_Load(page_index + 1, instrumented, new NonInstrumentedMessage("1) Prepare the load for rail# " + (page_index + 1) + ".  Do not set any load current.\n2) Press OK when finished", "Prepare Load"));

               // Get the iout cal offset and gain
                double iout_cal_offset = device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value;
                Me.Log("original iout cal offset: " + iout_cal_offset);
                double iout_cal_gain = device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value;
                Me.Log("original iout cal gain: " + iout_cal_gain);

                instrumentation.Set_Load_Current_Mode(true);
                // The first reading at 10 % sets a starting offset: new offset = old − (sensed −
                // measured). Sensed 1.7 A against measured 1.6 A lowers it by 0.1.
                instrumentation.Set_Load_Current(true, low_current, instrumented, Set_Load_Current_Message(low_current));
                double rail1_phase1_dV_measure_0, rail1_phase1_dV_pmbus_0;
                UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, low_current, device, out rail1_phase1_dV_pmbus_0, out rail1_phase1_dV_measure_0);

                /* new iout cal offset New_CAL_OFFSET = Avg_CAL_OFFSET - dV  
                 * dV = (UCD dV) - (meter dV)
                 */

                double new_iout_cal_offset = iout_cal_offset - (rail1_phase1_dV_pmbus_0 - rail1_phase1_dV_measure_0);
                Me.Log("old iout_cal_offset: " + iout_cal_offset + " A, new_iout_cal_offset: " + new_iout_cal_offset + " A");

                device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Write_Force(new_iout_cal_offset);

                for (int try_i = 0; try_i < max_calibration_tries; try_i++)
                {
                    Me.Log("****************Calibrate attempt: " + (try_i + 1) + "/" + max_calibration_tries);
                    // The status check runs before and after every load step; any set bit throws
                    // and sends control to the finally cleanup.
                    UCD92XX_Check_Status(page_index);

                    /* new iout cal gain = Avg_Cal_Gain / (slope of the line) */

                    /* Min/Low Vout setpoint*/
                    instrumentation.Set_Load_Current_Mode(true);
                    instrumentation.Set_Load_Current(true, low_current, instrumented, Set_Load_Current_Message(low_current));
                    double rail1_phase1_V1meter, rail1_phase1_V1pmbus;
                    UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, low_current, device, out rail1_phase1_V1pmbus, out rail1_phase1_V1meter);

                    UCD92XX_Check_Status(page_index);

                    /* max/high Vout setpoint*/
                    instrumentation.Set_Load_Current_Mode(false);
                    instrumentation.Set_Load_Current(false, max_current, instrumented, Set_Load_Current_Message(max_current));
                    double rail1_phase1_V2meter, rail1_phase1_V2pmbus;
                    UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, max_current, device, out rail1_phase1_V2pmbus, out rail1_phase1_V2meter);
                    UCD92XX_Check_Status(page_index);

                    double iout_cal_gain_0 = device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value;
                    // Slope of measured against sensed current between the two points. Measured
                    // 1.6 and 14.4 A with sensed 1.7 and 14.8 A give 12.8 / 13.1 ≈ 0.977, so a
                    // gain of 1.0 becomes about 1.023. Equal sensed readings divide by zero.
                    double slope = (rail1_phase1_V2meter - rail1_phase1_V1meter) / (rail1_phase1_V2pmbus - rail1_phase1_V1pmbus);
                    double new_iout_cal_gain_0 = iout_cal_gain_0 / slope;

                    Me.Log("IOUT_CAL_GAIN    old:" + iout_cal_gain_0 + " slope:" + slope + " new_written:" + new_iout_cal_gain_0);

                    device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Write_Force(new_iout_cal_gain_0);

                    /*--------
                   * Second calibration iteration
                   */
                    
                    // set to medium current
                    instrumentation.Set_Load_Current_Mode(true);
                    instrumentation.Set_Load_Current(true, low_current, instrumented, Set_Load_Current_Message(low_current));
                    double rail1_phase1_dV_measure_1, rail1_phase1_dV_pmbus_1;
                    UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, low_current, device, out rail1_phase1_dV_pmbus_1, out rail1_phase1_dV_measure_1);
                    UCD92XX_Check_Status(page_index);

                    // The offset is read back after the gain change and corrected again by the
                    // error at 10 %, since the new gain shifts the low-current reading.
                    double old_iout_offset_cal = device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value;
                    new_iout_cal_offset = old_iout_offset_cal - (rail1_phase1_dV_pmbus_1 - rail1_phase1_dV_measure_1);
                    Me.Log("IOUT_CAL_OFFSET  old:" + old_iout_offset_cal + " new:" + new_iout_cal_offset);
                    device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Write_Force(new_iout_cal_offset);

                    // compare with snapshot
                    Me.Log("Variable             \tOriginal\t  New    \tChange");
                    // Logs original, new and change for the offset (original − new) and for the
                    // gain (original ÷ new).
                    Me.Log("iout_cal_offset     : \t" + iout_cal_offset + "\t" + device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value
                                                       + "\t" + (iout_cal_offset - device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value) + " Amps");
                    Me.Log("iout_cal_gain     : \t" + iout_cal_gain + "\t" + device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value
                                                       + "\t" + (iout_cal_gain / device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value) + " Amps");

                    /* Part Confirmation checking */
                    Me.Log("Confirmation checking  -------------------------------------------------------------------");
                    // Reset on every try, so when highest-accuracy mode runs all tries the result
                    // depends only on the last confirmation.
                    calibrated = false;

                    double check_current = 0.5 * max_phase_current;
                    instrumentation.Set_Load_Current(true, check_current, instrumented, Set_Load_Current_Message(check_current));
                    double check_pmbus, check_measure;
                    UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, check_current, device, out check_pmbus, out check_measure);
                    // The 100 % point is only checked when the 50 % point passes. verify_pass
                    // throws beyond percent_quit; a result between pass and quit just moves on to
                    // the next try.
                    if (verify_pass(check_pmbus, check_measure, percent_pass, percent_quit))
                    {
                        check_current = 1 * max_phase_current;
                        instrumentation.Set_Load_Current(true, check_current, instrumented, Set_Load_Current_Message(check_current));
                        double check_pmbus_2, check_measure_2;
                        UCD9240_Read_Average_Measured_And_Device_Current(page_index, phase_i, num_of_pmbus_reads, num_of_meter_reads, instrumented, instrumentation, check_current, device, out check_pmbus_2, out check_measure_2);
                        if (verify_pass(check_pmbus_2, check_measure_2, percent_pass, percent_quit))
                        {
                            calibrated = true;

                            Me.Log("[Rail# " + (page_index + 1) + " Phase# " + (phase_i + 1) + "] has passed current calibration on try " + try_i + "/" + max_calibration_tries);

                            if (!highest_accuracy_in_max_tries)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                // The finally block always runs, so the load is removed and the phase and fault
                // settings put back even after a thrown status fault or quit.
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion(page_index, 100);
                }

                /* restore Load current from MAX to 0 */
                instrumentation.Deactivate_Load(page_index + 1, instrumented, new NonInstrumentedMessage("1) Deactivate the load for rail# " + (page_index + 1) + ".\n2) Press OK when finished", "Deactivate Load"));

                device.Enable_All_Phases(page_index);

                oc_fault_response.Restore_Snapshot(true);
                uc_fault_response.Restore_Snapshot(true);

                device.Commands.VOUT_OV_FAULT_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_OV_WARN_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_UV_FAULT_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_UV_WARN_LIMIT(page_index).Restore_Snapshot(true);

                UCD9XXX_Clear_Faults(device);
            }

            // Checked after the cleanup, so the error leaves the device with all phases enabled
            // and its limits restored.
            if (!calibrated)
            {
                throw new FactoryScriptErrorException("Phase iout couldn't be calibrated to the percent_pass.  See log for details.");
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Current calibration for one page and phase in which the operator enters the low and high
        /// load currents, as amps or as a sense-resistor voltage, instead of an instrument
        /// measuring them. The flow matches the instrumented variant, but the confirmation only
        /// rechecks the low point.
        /// </summary>
        public static RunStatus UCD92XX_Calibrate_Iout_Page_Phase_Low_High(int page_index, int phase_i, int num_of_pmbus_reads, int num_of_meter_reads, int max_calibration_tries, double percent_pass, double percent_quit, bool highest_accuracy_in_max_tries, int time_between_vout_on_and_load_on_ms, bool turn_other_rails_off_during_calibration, MeasurementMethod measurement_method, double current_sense_resistor)
        {
            bool calibration_success = false;
            bool calibrated = false;
            var instrumentation = Me.Instruments;

            var device = Me.Device;
            UCD9XXX_Clear_Faults(device);
            device.Default_Page_Selection = DefaultPageSelect.Specific_Page(page_index);

            // Same page and phase checks as the instrumented variant; a page that is not
            // configured throws before anything is changed.
            Check_Page_Enabled(page_index, device);

            int number_of_phases = device.Pages[page_index].Num_Phases;
            if (phase_i >= number_of_phases)
            {
                throw new FactoryScriptErrorException(String.Format("calibrate Iout 92XX of page: {0} and phase: {1} is not valid as this phase doesn't exist", page_index, phase_i));
            }

            device.Enable_Single_Phase(page_index, phase_i);
            /* Save the original value */
            var oc_fault_response = device.Commands.IOUT_OC_FAULT_RESPONSE(page_index);
            var uc_fault_response = device.Commands.IOUT_UC_FAULT_RESPONSE(page_index);
            oc_fault_response.Take_Snapshot();/* saves the initial value */
            uc_fault_response.Take_Snapshot();

            device.Commands.VOUT_OV_FAULT_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_OV_WARN_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_UV_FAULT_LIMIT(page_index).Take_Snapshot();
            device.Commands.VOUT_UV_WARN_LIMIT(page_index).Take_Snapshot();
            // interval for VOUT_OV_UV fault limit
            alter_vout_limit_high(page_index, device.Commands.VOUT_COMMAND(page_index).Latest.Value, 15, 10);
            alter_vout_limit_low(page_index, device.Commands.VOUT_COMMAND(page_index).Latest.Value, 15, 10);

            try
            {
                oc_fault_response.Write_Encoded(0);
                uc_fault_response.Write_Encoded(0);

                UCD9XXX_start_conversion(device, page_index, time_between_vout_on_and_load_on_ms);

                /* Get the iout cal offset and gain  */
                double iout_cal_offset = device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value;
                Me.Log("original iout cal offset: " + iout_cal_offset);
                double iout_cal_gain = device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value;
                Me.Log("original iout cal gain: " + iout_cal_gain);


                /* Min/Low Vout setpoint*/
                double low_output_current_lo = Get_Load_Low_Setpoint_Current(measurement_method, current_sense_resistor);

                double low_current_pmbus = UCD92XX_Read_Average_Device_Iout(page_index, phase_i, num_of_pmbus_reads, device);
                double low_current_measurement_lo = low_output_current_lo;
                Me.Log("Setpoint: " + low_output_current_lo + " A, Sensed output: " + low_current_pmbus + " A, Measured output: " + low_current_measurement_lo + " A, Difference: " + (low_current_pmbus - low_current_measurement_lo) + " A");


                /* new iout cal offset New_CAL_OFFSET = Avg_CAL_OFFSET - dV  
                 * dV = (UCD dV) - (meter dV)
                 */
                double iout_cal_offset_lo = device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value;
                // Example: sensed 2.1 A against an entered 2.0 A lowers IOUT_CAL_OFFSET by 0.1.
                double new_iout_cal_offset_lo = iout_cal_offset_lo - (low_current_pmbus - low_current_measurement_lo);
                Me.Log("old iout_cal_offset: " + iout_cal_offset_lo + " A, new_iout_cal_offset: " + new_iout_cal_offset_lo + " A");
                device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Write_Force(new_iout_cal_offset_lo);
                Me.Log("Updated iout_cal_offset before doing an offset and slope calibration just to start off.");

                /* begin to calibrate */
                double high_output_current_lo;  
                // Each try re-reads the sensed low current against the earlier entered value,
                // prompts for the high point and fits the gain. It then prompts for the low point
                // again and re-trims the offset before confirming.
                for (int try_i = 0; try_i < max_calibration_tries; try_i++)
                {
                    Me.Log("****************Calibrate attempt: " + (try_i + 1) + "/" + max_calibration_tries);
                    UCD92XX_Check_Status(page_index);

                    // get low current setpoint values again
                    double low_current_measurement = low_output_current_lo;
                    // No new prompt here: the low value entered before the loop, or on the
                    // previous try, is reused and only the sensed side is read again.
                    double low_current_pmbus_result = UCD92XX_Read_Average_Device_Iout(page_index, phase_i, num_of_pmbus_reads, device);
                    Me.Log("Setpoint: " + low_output_current_lo + " A, Sensed output: " + low_current_pmbus_result + " A, Measured output: " + low_current_measurement + " A, Difference: " + (low_current_pmbus_result - low_current_measurement) + " A");
                    
                    UCD92XX_Check_Status(page_index);
                    // The operator is asked for the high point on every try, so the load must be
                    // moved to it each time.
                    high_output_current_lo = Get_Load_High_Setpoint_Current(measurement_method, current_sense_resistor);
                    double high_current_measurement, high_current_pmbus_result;

                    high_current_measurement = high_output_current_lo;
                    high_current_pmbus_result = UCD92XX_Read_Average_Device_Iout(page_index, phase_i, num_of_pmbus_reads, device);
                    Me.Log("Setpoint: " + high_output_current_lo + " A, Sensed output: " + high_current_pmbus_result + " A, Measured output: " + high_current_measurement + " A, Difference: " + (high_current_pmbus_result - high_current_measurement) + " A");

                    UCD92XX_Check_Status(page_index);
                    double iout_cal_gain_0 = device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value;

                    // Example: entered 2 and 10 A with sensed 2.1 and 10.3 A give 8 / 8.2 ≈ 0.976,
                    // so the gain is divided by that. Equal sensed readings divide by zero.
                    double slope = (high_current_measurement - low_current_measurement) / (high_current_pmbus_result - low_current_pmbus_result);
                    double new_iout_cal_gain = iout_cal_gain_0 / slope;
                    Me.Log("IOUT_CAL_GAIN    old:" + iout_cal_gain_0 + " slope:" + slope + " new_written:" + new_iout_cal_gain);

                    device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Write_Force(new_iout_cal_gain);


                    /*--------
                     * Second calibration iteration
                     */
                    // set to low current again
                    low_output_current_lo = Get_Load_Low_Setpoint_Current(measurement_method, current_sense_resistor);
                    double low_current_pmbus_offset, low_current_measurement_gain;
                    low_current_measurement_gain = low_output_current_lo;
                    low_current_pmbus_offset = UCD92XX_Read_Average_Device_Iout(page_index, phase_i, num_of_pmbus_reads, device);
                    Me.Log("Setpoint: " + low_output_current_lo + " A, Sensed output: " + low_current_pmbus_offset + " A, Measured output: " + low_current_measurement_gain + " A, Difference: " + (low_current_pmbus_offset - low_current_measurement_gain) + " A");
                    UCD92XX_Check_Status(page_index);

                    double old_low_iout_cal_offset = device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value;
                    new_iout_cal_offset_lo = old_low_iout_cal_offset - (low_current_pmbus_offset - low_current_measurement_gain);
                    Me.Log("IOUT_CAL_OFFSET  old:" + old_low_iout_cal_offset + " new:" + new_iout_cal_offset_lo);
                    device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Write_Force(new_iout_cal_offset_lo);

                    // compare with snapshot
                    Me.Log("Variable             \tOriginal\t  New    \tChange");
                    Me.Log("iout_cal_offset     : \t" + iout_cal_offset + "\t" + device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value
                                                       + "\t" + (iout_cal_offset - device.Commands.IOUT_CAL_OFFSET(page_index, phase_i).Latest.Value) + " Amps");
                    Me.Log("iout_cal_gain     : \t" + iout_cal_gain + "\t" + device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value
                                                       + "\t" + (iout_cal_gain / device.Commands.IOUT_CAL_GAIN(page_index, phase_i).Latest.Value) + " Amps");

                    /* Part Confirmation checking */
                    Me.Log("Confirmation checking  -------------------------------------------------------------------");
                    calibrated = false;
                    // Confirmation takes a fresh sensed reading at the same low point and compares
                    // it with the value just entered, after the new offset was written.
                    low_current_pmbus_offset = UCD92XX_Read_Average_Device_Iout(page_index, phase_i, num_of_pmbus_reads, device);
                    Me.Log("Setpoint: " + low_output_current_lo + " A, Sensed output: " + low_current_pmbus_offset + " A, Measured output: " + low_current_measurement_gain + " A, Difference: " + (low_current_pmbus_offset - low_current_measurement_gain) + " A");
                    if (verify_pass(low_current_pmbus_offset, low_current_measurement_gain, percent_pass, percent_quit))
                    {
                        calibrated = true;

                        Me.Log("[Rail# " + (page_index + 1) + " Phase# " + (phase_i + 1) + "] has passed current calibration on try " + try_i + "/" + max_calibration_tries);

                        if (!highest_accuracy_in_max_tries)
                        {
                            break;
                        }
                    }
                }
            }
            finally
            {
                // Cleanup runs on every exit: optional stop of this page with a 100 ms pause, load
                // deactivation prompt, all phases enabled, fault responses and limits restored,
                // faults cleared.
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion(page_index, 100);
                }

                /* restore Load current from MAX to 0 */
                instrumentation.Deactivate_Load(page_index + 1, calibration_success, new NonInstrumentedMessage("1) Deactivate the load for rail# " + (page_index + 1) + ".<br>2) Press OK when finished", "Deactivate Load"));

                device.Enable_All_Phases(page_index);

                oc_fault_response.Restore_Snapshot(true);
                uc_fault_response.Restore_Snapshot(true);

                device.Commands.VOUT_OV_FAULT_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_OV_WARN_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_UV_FAULT_LIMIT(page_index).Restore_Snapshot(true);
                device.Commands.VOUT_UV_WARN_LIMIT(page_index).Restore_Snapshot(true);

                UCD9XXX_Clear_Faults(device);
            }

            if (!calibrated)
            {
                throw new FactoryScriptErrorException("Phase iout couldn't be calibrated to the percent_pass.  See log for details.");
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Prompts for the low current point. Cancel throws; an Ammeter entry is returned as amps,
        /// and a resistor entry is divided by current_sense_resistor, e.g. 0.01 V over 0.005 Ω
        /// gives 2 A.
        /// </summary>
        private static double Get_Load_Low_Setpoint_Current(MeasurementMethod measurement_method, double current_sense_resistor)
        {
            string message = String.Empty;
            if (measurement_method == MeasurementMethod.Ammeter)
            {
                message = "Set your load to the low current setpoint and enter the output current value.";
            }
            else
            {
                message = "Set your load to the low current setpoint and enter the voltage drop across the current sense resistor.";
            }

            Me.GetDoubleResult value_of_current_for_low = Me.Get_Double(message, "Set and specify low current setpoint ...", (measurement_method == MeasurementMethod.Ammeter ? "A" : "V"));

            if (value_of_current_for_low.Cancelled)
            {
                throw new FactoryScriptCancelledException("User cancelled and didn't enter iout setpoint low value");
            }
            if (measurement_method == MeasurementMethod.Ammeter)
                return value_of_current_for_low.Value;
            else
                return value_of_current_for_low.Value / current_sense_resistor;
        }

        /// <summary>
        /// Same as the low-point prompt for the high point: Ammeter entries are amps, resistor
        /// entries are volts divided by ohms, e.g. 0.05 V over 0.005 Ω gives 10 A.
        /// </summary>
        private static double Get_Load_High_Setpoint_Current(MeasurementMethod measurement_method, double current_sense_resistor)
        {
            string message = String.Empty;
            if (measurement_method == MeasurementMethod.Ammeter)
            {
                message = "Set your load to the high current setpoint and enter the output current value.";
            }
            else
            {
                message = "Set your load to the high current setpoint and enter the voltage drop across the current sense resistor.";
            }

            Me.GetDoubleResult value_of_current_for_high = Me.Get_Double(message, "Set and specify high current setpoint ...", (measurement_method == MeasurementMethod.Ammeter ? "A" : "V"));

            if (value_of_current_for_high.Cancelled)
            {
                throw new FactoryScriptCancelledException("User cancelled and didn't enter iout setpoint high value");
            }
            if (measurement_method == MeasurementMethod.Ammeter)
                return value_of_current_for_high.Value;
            else
                return value_of_current_for_high.Value / current_sense_resistor;
        }

        /// <summary>
        /// Throws when rail_num is greater than the device's output count; it is the only range
        /// check the rail tasks do before converting to a 0-based index.
        /// </summary>
        public static void Validate_Rail_Num(int rail_num)
        {
            if (rail_num > Me.Device.Num_Outputs)
            {
                throw new FactoryScriptErrorException("the " + Me.Device + " only has " + Me.Device.Num_Outputs + " rails configured; you specified rail " + rail_num + " for a task");
            }
        }

        /// <summary>
        /// Sends the single command byte to the given address through the SMBus adapter up to
        /// max_num_attempts times. Any exception counts as a failed attempt and the first success
        /// returns Passed. With max_num_attempts below 1 nothing is sent and the TIException is
        /// thrown at once.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.SMBus, "1.0.0", "")]
        public static RunStatus Send_ENABLE_ROM_Command([DefaultValue(0)] int pmbus_address,
                                                        [DefaultValue(1)] int max_num_attempts)
        {
            for (int current_attempt = 1; current_attempt <= max_num_attempts; current_attempt++)
            {
                try
                {
                    // The address is cast to a byte, so only its low 8 bits reach the bus.
                    CALTERIX.SAA.SMBusAdapter.Adapter.Send_Byte((byte)pmbus_address, 0xFD);

                    Me.Log("ENABLE_ROM @ address " +
                           pmbus_address +
                           " ACKed on attempt #" +
                           current_attempt);

                    return new RunStatus(RunStatus.Result.Passed, "Success");
                }
                catch { continue; }
            }

            // TIException fills {} with the attempt count, e.g. "All 3 ENABLE_ROM commands NACKed
            // or had other error".
            throw new TIException("All {} ENABLE_ROM commands NACKed or had other error", max_num_attempts);
        }
        
        private static void ProjectDataParameterImport_OtherStatus(object sender, ProjectDataParameterImport.OtherStatusEventArgs e)
        {
            Me.Log("Project: " + e.Msg);

        }

        private static void ProjectDataParameterImport_WriteSuccess(object sender, ProjectDataParameterImport.WriteSuccessEventArgs e)
        {
            Me.Log("Project: " + e.Msg);
        }

        private static void ProjectDataParameterImport_WriteError(object sender, ProjectDataParameterImport.WriteErrorEventArgs e)
        {
            Me.Log("Project **Error**: " + e.Msg);
        }

        /// <summary>
        /// Picks the project-file entry for the device. With the same part and the same address it
        /// matches part ID and device address. With the same part and another address it uses part
        /// ID plus specified_address when that is 0 to 128, otherwise part ID alone. With another
        /// part it matches the device address, or specified_address with no range check.
        /// </summary>
        public static ProjectData.DeviceData Load_Device_Data(PMBusDevice current_device, bool is_same_partID, bool is_same_address, int specified_address, ProjectData proj_data)
        {
            ProjectData.DeviceData device_data;
            if (is_same_partID)
            {
                if (!is_same_address)
                {
                    if (specified_address >= 0 && specified_address <= 128)
                    {
                        device_data = proj_data.Find(current_device.Part_ID, specified_address);
                    }

                    else
                    {
                        device_data = proj_data.Find(current_device.Part_ID);
                    }
                }

                else
                {
                    device_data = proj_data.Find(current_device.Part_ID, current_device.Address);
                }
            }

            else
            {
                if (is_same_address)
                {
                    device_data = proj_data.Find(current_device.Address);
                }

                else
                {
                    Me.Log("Looking for device at address @ " + specified_address);
                    device_data = proj_data.Find(specified_address);
                }
            }
            return device_data;
        }

        /// <summary>
        /// Stops conversion on pages 0 to Num_Outputs − 1 one at a time without pausing or
        /// checking; the public stop methods add the pause and the check.
        /// </summary>
        private static void Stop_Conversion()
        {
            for (int i = 0; i < Me.Device.Num_Outputs; i++)
            {
                Stop_Conversion(i);
            }
        }

        private static void Stop_Conversion(int page_i)
        {

            Me.Device.Stop_Conversion(page_i);

        }

        /// <summary>
        /// Clears faults first so a latched fault cannot block the start of this page.
        /// </summary>
        private static void Start_Conversion_With_Clear_Faults(int page_i)
        {

            Me.Device.Commands.CLEAR_FAULTS().Execute();

            Me.Device.Start_Conversion(page_i);

        }

        /// <summary>
        /// One CLEAR_FAULTS for the device, then a start on every output page in order.
        /// </summary>
        private static void Start_Conversion_With_Clear_Faults()
        {

            Me.Device.Commands.CLEAR_FAULTS().Execute();

            for (int i = 0; i < Me.Device.Num_Outputs; i++)
            {
                Me.Device.Start_Conversion(i);
            }
        }
        
        public static void UCD9XXX_Stop_Conversion()
        {
            UCD9XXX_Stop_Conversion(SLEEP_TIME_OFF);
        }
        
        /// <summary>
        /// Stops every rail, waits sleep_time_msec, logs how many rails still regulate and throws
        /// if any do. The pause comes before the check, giving the rails time to turn off.
        /// </summary>
        public static void UCD9XXX_Stop_Conversion(int sleep_time_msec)
        {
            Stop_Conversion();
            PMBusUtils.Pause(sleep_time_msec);

            Me.Log("All conversion should have stopped on all rails. Number of rails configured to convert: " + Me.Device.Num_Rails_Configured_To_Regulate);

            if (Me.Device.Num_Rails_Configured_To_Regulate > 0)
            {
                throw new FactoryScriptErrorException("Expected conversion to stop but is still converting!");
            }
        }

        public static void UCD9XXX_Stop_Conversion(int page_index, int sleep_time_msec)
        {
            // Page index 255 means every rail, handled by the all-rails overload with the same
            // pause.
            if (page_index == 255)
            {
                UCD9XXX_Stop_Conversion(sleep_time_msec);
                return;
            }

            Stop_Conversion(page_index);

            // A single page is checked before the pause, unlike the all-rails path, so a rail that
            // stays on fails without waiting.
            Verify_Rail_Is_Configured_Off(page_index);

            PMBusUtils.Pause(sleep_time_msec);
        }

        /// <summary>
        /// Interactive calibration of one page: all rails are stopped, the page is started at
        /// vout_set_point, and then two operator loops run. The first loop trims VOUT_TRIM from
        /// meter readings and the second sets VOUT_SCALE_MONITOR. Each loop ends when its value is
        /// within tolerance, when it goes out of range (throw), or when the operator ignores or
        /// aborts every third attempt.
        /// </summary>
        private static RunStatus UCD91XX_Calibrate_Vout_Page(PMBusDevice device, PageInfo page_info, double? vout_set_point, double trim_range, double scale_range, double trim_tolerance, double scale_tolerance)
        {
            // The stop is only tried when a rail still regulates, and the count is checked again
            // afterwards, so a rail that refuses to stop ends the task.
            if (device.Num_Rails_Configured_To_Regulate > 0)
            {
                UCD9XXX_Stop_Conversion();
            }
            if (device.Num_Rails_Configured_To_Regulate > 0)
            {
                throw new FactoryScriptErrorException("Turned off conversion on all rail(s), but a verification showed that a rail is still converting; bailing out of script");
            }
            Me.Log("Turn off all rails. The device's rail " + (page_info.Index + 1) + " is currently on: " + device.Is_Configured_To_Regulate(page_info.Index));

            // Page-less commands from here on, such as READ_VOUT(), VOUT_TRIM() and
            // VOUT_SCALE_MONITOR(), act on this default page.
            device.Default_Page_Selection = DefaultPageSelect.Specific_Page(page_info.Index);
            Me.Log("Vout pmbus after setting default page: " + device.Commands.READ_VOUT().Immediate);
            Me.Log("Vout_trim and vout_scale_monitor: " + device.Commands.VOUT_TRIM().Latest + "V, " + device.Commands.VOUT_SCALE_MONITOR().Latest);

            UCD9XXX_start_conversion(device, page_info.Index);
            Me.Log("Vout pmbus after starting conversion: " + device.Commands.READ_VOUT().Immediate);

            device.Commands.VOUT_COMMAND().Write_Force(vout_set_point);
            Me.Log("Set point pmbus read: " + device.Commands.VOUT_COMMAND().Latest);
            Me.Log("Set default vout_command voltage to : " + vout_set_point + " V");
            Me.Log("Vout pmbus after setting set point: " + device.Commands.READ_VOUT().Immediate);
            Me.Log("Vout pmbus before calibrating trim is " + device.Commands.READ_VOUT().Immediate);

            /* vout_trim */
            bool trim_calibrated = false;
            int trim_attempt = 0;
            while (!trim_calibrated)
            {
                trim_attempt++;
                var vout_meter = Me.Get_Double((trim_attempt > 1 ? "(Need more points to calibrate)\n" : "") + "Enter output voltage meter reading. \n(Value will be used to calibrate vout_trim for rail: " + (page_info.Index + 1) + ")",
                                               "Vout meter reading", "V");
                if (vout_meter.Cancelled)
                {
                    throw new FactoryScriptCancelledException("User cancelled and didn't enter vout meter value");
                }

                // Trim is set point minus meter reading, e.g. 1.0 V commanded and 0.98 V measured
                // give 0.02 V, which is 2 % of the set point.
                double? vout_trim = vout_set_point - vout_meter.Value;
                if (!vout_trim.HasValue)
                {
                    throw new FactoryScriptErrorException("ERROR has occured... vout trim calculated should not be null");
                }

                double trim_percent_difference = Math.Abs(vout_trim.Value) / vout_set_point.Value * 100;
                Me.Log("Percentage differance between vout meter and vout setting is: " + trim_percent_difference + "%");
                Me.Log("Trim range percentage is: " + trim_range + " %");
                Me.Log("Trim tolearnce percentage is: " + trim_tolerance + " %");

                // Beyond trim_range the task throws; within trim_tolerance the loop ends without
                // writing.
                if (trim_percent_difference > trim_range)
                {
                    throw new FactoryScriptErrorException("Differance is intolerable. The percentage trim difference is: " + trim_percent_difference + " % and is greater than the trim tolerance of: " + trim_tolerance + " %");
                }
                if (trim_percent_difference <= trim_tolerance)
                {
                    trim_calibrated = true;
                    Me.Log("vout_trim is already calibrated.");
                    break;
                }

                // The computed trim replaces the register value rather than being added to it, so
                // each attempt's meter reading must be taken with the previous trim in effect.
                device.Commands.VOUT_TRIM().Write_Force(vout_trim.Value);
                Me.Log("New vout_trim written: " + vout_trim);

                // Every third attempt the operator can Retry (counter reset, asked again after
                // three more) or Ignore (go on to the scale monitor loop).
                if (trim_attempt == 3)
                {
                    var choice = Me.Message("Continue calibrating vout_trim by entering vout?",
                        "The percentage difference is: " + trim_percent_difference + "% and the trim tolerance percentage is: " + trim_tolerance + "%\n\nTo continue trying to calibrate click Retry.\nTo move on click Ignore.\nTo quit click Abort.",
                        PluginTypes.MessageBoxType.AbortRetryIgnore, PluginTypes.MessageBoxIconType.Warning);

                    if (choice.Retry)
                    {
                        Me.Log("User has selected to retry calibration process.");
                        trim_attempt = 0;
                    }
                    else
                    {
                        if (choice.No)
                        {
                            Me.Log("User has selected to abort.");
                            throw new FactoryScriptErrorException("Couldn't calibrate vout_trim to within tolerance - user aborted");
                        }
                        if (choice.Ignore)
                        {
                            Me.Log("User has selected to ignore uncalibrated vout_trim and has continued to calibration of vout_scale");
                            break;
                        }
                    }
                }
            }

            /* vout_scale_monitor */
            bool scale_calibrated = false;
            int scale_attempt = 0;
            while (!scale_calibrated)
            {
                scale_attempt++;
                var vout_meter = Me.Get_Double((scale_attempt > 1 ? "(Need more points to calibrate)\n" : "") + "Enter output voltage meter reading\n(Value will be used to calibrate vout_scale_monitor for rail: " + (page_info.Index + 1) + ")",
                                               "Vout meter reading", "V");
                if (vout_meter.Cancelled)
                {
                    throw new FactoryScriptCancelledException("User cancelled and didn't enter value vout value for vout calibration.");
                }

                double pmbus_vout = device.Commands.READ_VOUT().Immediate.Value;
                Me.Log("PMBus vout value is: " + pmbus_vout + " V");

                double original_scale = device.Commands.VOUT_SCALE_MONITOR().Latest.Value;
                Me.Log("Vout_scale_monitor: " + original_scale);

                // The scale follows the sensed-to-measured ratio, e.g. scale 0.5 with sensed 1.02
                // V and measured 1.00 V becomes 0.51, a 2 % change.
                double calculated_scale = original_scale * (pmbus_vout / vout_meter.Value);
                Me.Log("Calculated scale monitor : " + calculated_scale);

                double scale_percent_difference = Math.Abs((calculated_scale - original_scale) / original_scale) * 100;
                Me.Log("Percentage difference between calculated scale and current scale: " + scale_percent_difference + " %");
                Me.Log("Scale range is: " + scale_range + " %");
                Me.Log("Scale tolerance is: " + scale_tolerance + " %");

                if (scale_percent_difference > scale_range)
                {
                    throw new FactoryScriptErrorException("Scale_monitor percentage differance is intolerable out of range: percentage scale difference " + scale_percent_difference + " % > scale range " + scale_range + "%");
                }
                if (scale_percent_difference <= scale_tolerance)
                {
                    scale_calibrated = true;
                    Me.Log("vout_scale is already calibrated.");
                    break;
                }

                device.Commands.VOUT_SCALE_MONITOR().Write_Force(calculated_scale);
                Me.Log("New vout scale monitor written: " + calculated_scale);

                // Same every-third-attempt choice as the trim loop; Ignore ends this page's
                // calibration with the scale left as last written.
                if (scale_attempt == 3)
                {
                    var choice = Me.Message("Continue calibrating vout scale monitor by entering vout?",
                        "The percentage difference is: " + scale_percent_difference + "% and the scale tolerance percentage is: " + scale_tolerance + "%\n\nTo continue trying to calibrate click Retry.\nTo move on click Ignore.\nTo quit click Abort.",
                        PluginTypes.MessageBoxType.AbortRetryIgnore, PluginTypes.MessageBoxIconType.Warning);

                    if (choice.Retry)
                    {
                        Me.Log("User has selected to retry calibration process.");
                        scale_attempt = 0;
                    }
                    else
                    {
                        if (choice.No)
                        {
                            Me.Log("User has selected to abort.");
                            throw new FactoryScriptErrorException("Couldn't calibrate vout scale monitor to within tolerance-user aborted");
                        }
                        if (choice.Ignore)
                        {
                            Me.Log("User has selected to ignore uncalibrated vout scale monitor and has continued to next task.");
                            break;
                        }
                    }
                }
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Downloads a firmware file through the ROM API without a PMBusDevice object. It makes
        /// sure an SMBus adapter is present, creates the ROM API (Aborted when none is found),
        /// builds the download options and downloads. It returns Passed with the checksum captured
        /// from the ROM messages.
        /// </summary>
        public static RunStatus UCD9XXX_Firmware_Download_via_Rom(
            string fileName,
            bool Verify_Device_Has_Been_Trimmed,
            Manufacturing.DataFlashOptions Data_Flash_Option,
            bool display_pflash_checkum_after_download,
            bool is_boot_needed,
            int boot_size,
            bool is_multi_flash,
            CALTERIX.PMBus.ProgramFlashBlockSelection pflash_block,
            CALTERIX.PMBus.ProgramFlashChecksumCalculation pflash_checksum_from,
            CALTERIX.PMBus.ProgramChecksumMode pflash_checksum_mode,
            bool Validate_PFlash_Checksum_With_User_Checksum,
            ulong User_Pflash_Checksum,
            bool Validate_2K_BFlash_Checksum_With_User_Checksum,
            ulong User_2K_BFlash_Checksum,
            bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
            ulong User_Above_2K_BFlash_Checksum,
            uint Data_Flash_Start_Page,
            uint Data_Flash_Final_Page)
        {
            Attach_SMBus_Adapter_If_None();

            var rom = RomApi.Create();
            if (rom == null)
            {
                Me.Log("ROM could not be detected at address 11d.", "Firmware");
                return new RunStatus(RunStatus.Result.Aborted, "ROM could not be detected at address 11d.");
            }

            // The handler is attached before the download so it can capture the checksum line; the
            // finally block detaches it even when Download throws.
            rom.Message += Rom_API_Message;
            try
            {
                var opts = new RomApi.DownloadOptions();
                opts.Data_Flash_Mode = Manufacturing.DataFlashOptions_To_DataFlashMode(Data_Flash_Option);
                // Only the continuous data-page mode uses the start and final page indices; other
                // modes ignore them.
                if (opts.Data_Flash_Mode == RomApi.DataFlashMode.Continuous_Data_Pages) //download just as many data pages as is in the file
                {
                    opts.Data_Flash_Start_Page_Index = Data_Flash_Start_Page;
                    opts.Data_Flash_Final_Page_Index = Data_Flash_Final_Page;
                }
                opts.Program_Flash_Mode = ProgramFlashMode.All_blocks_With_Code_Programming;
                opts.Send_To_Program_Mode_After = true;
                // The caller's checksum mode is only used for multi-flash downloads; otherwise the
                // default is kept.
                opts.Program_Checksum_Mode = is_multi_flash ? pflash_checksum_mode : ProgramChecksumMode.Keep_Default;

                // When enabled, the ROM API reads the trim values and checks they are not zero
                // before downloading.
                opts.Trim_Verification_Mode = Verify_Device_Has_Been_Trimmed ? RomApi.TrimVerificationMode.Read_And_Check_Not_Zero : RomApi.TrimVerificationMode.Not_Verify;

                if (Validate_PFlash_Checksum_With_User_Checksum)
                {
                    opts.Validate_Program_Checksum_With_User_Expected_Checksum = Validate_PFlash_Checksum_With_User_Checksum;
                    opts.User_Expected_PFlash_Checksum = User_Pflash_Checksum;
                }

                // Boot-flash options apply only when the IC supports boot flash and the caller
                // asks for it. The second boot checksum check also needs boot_size above 2, so 2
                // gives false and 4 gives true.
                if (rom.IC.Supports_Boot_Flash && is_boot_needed)
                {
                    opts.Is_Using_Boot_Flash = is_boot_needed;
                    opts.Boot_Size = boot_size;
                    opts.Boot_Checksum_Mode = ProgramChecksumMode.Keep_Default;
                    opts.Second_Boot_Checksum_Mode = ProgramChecksumMode.Keep_Default;
                    opts.Pflash_Calculate_By = pflash_checksum_from;
                    opts.Validate_Boot_Checksum_With_User_Expected_Checksum = Validate_2K_BFlash_Checksum_With_User_Checksum;
                    opts.Validate_Second_Boot_Checksum_With_User_Expected_Checksum = Validate_Above_2K_BFlash_Checksum_With_User_Checksum && boot_size > 2;
                    opts.User_Expected_Boot_Flash_Checksum = User_2K_BFlash_Checksum;
                    opts.User_Expected_Second_Boot_Flash_Checksum = User_Above_2K_BFlash_Checksum;
                }

                // The program-flash block selection is used only for ICs with several program
                // flash blocks and only when multi-flash is requested.
                if (rom.IC.Is_Multi_Program_Flash && is_multi_flash)
                {
                    opts.Program_Flash_Block_Selection = pflash_block;
                }

                rom.Download(fileName, opts);

                // Check_Sum holds whatever Rom_API_Message last captured, which is the value
                // returned in the RunStatus message below.
                Me.Log("Checksum = ", Check_Sum); // this is what we included in the report 
                Me.Log("100% Success!");
                Display_Pflash_Checksum(display_pflash_checkum_after_download);
                return new RunStatus(RunStatus.Result.Passed, Check_Sum);
            }
            finally
            {
                rom.Message -= Rom_API_Message;
            }
        }

        /// <summary>
        /// Shows the captured Check_Sum in a message box only when the flag is set; the operator's
        /// choice is not used.
        /// </summary>
        private static void Display_Pflash_Checksum(bool display_pflash_checkum_after_download)
        {
            if (display_pflash_checkum_after_download)
            {
               Me.Message("PFLASH Checksum", "The PLFASH checksum is: " + Check_Sum, PluginTypes.MessageBoxType.OkNoYesAbort, PluginTypes.MessageBoxIconType.Error);
            }
        }

        /// <summary>
        /// Updates firmware on a known device. It first applies the version condition and can save
        /// the current configuration to a file. It then downloads through the ROM API for the
        /// device's IC and runs the post-download tasks. Last it can re-import the saved
        /// configuration and recreate the device object. Version checks that decide not to flash
        /// return Aborted before anything is changed.
        /// </summary>
        public static RunStatus UCD9XXX_Firmware_Update(PMBusDevice device, string fileName, string version, 
                                                        ConditionForFlash condition_for_flash,
                                                        bool Verify_Device_Has_Been_Trimmed,
                                                        Manufacturing.DataFlashOptions Data_Flash_Option,
                                                        bool restore_current_config, 
                                                        bool display_pflash_checkum_after_download,
                                                        bool is_boot_needed,
                                                        int boot_size,
                                                        bool is_multi_flash,
                                                        ProgramFlashBlockSelection pflash_block,
                                                        ProgramFlashChecksumCalculation pflash_checksum_from,
                                                        ProgramChecksumMode pflash_checksum_mode,
                                                        bool Validate_PFlash_Checksum_With_User_Checksum,
                                                        ulong User_Pflash_Checksum,
                                                        bool Validate_2K_BFlash_Checksum_With_User_Checksum,
                                                        ulong User_2K_BFlash_Checksum,
                                                        bool Validate_Above_2K_BFlash_Checksum_With_User_Checksum,
                                                        ulong User_Above_2K_BFlash_Checksum,
                                                        uint Data_Flash_Start_Page,
                                                        uint Data_Flash_Final_Page)
        {
            var firmware_version_on_device = device.Firmware.Version;

            Me.Log("Firmware currently on device: " + firmware_version_on_device);

            if (condition_for_flash == ConditionForFlash.DeviceVersionIsLower)
            {
                // System.Version comparison, e.g. device 2.1.0 against "2.2.0" is negative and
                // flashes; equal or newer returns Aborted. A version string that Version cannot
                // parse throws here.
                var compare_ver_device_vs_file = firmware_version_on_device.CompareTo(new Version(version));

                if (compare_ver_device_vs_file < 0)
                {
                    Me.Log("Firmware on device is older than version specified.");
                    Me.Log("Version going to flash is: " + version);
                    Me.Log("File location: " + fileName);
                }

                else
                {
                    if (compare_ver_device_vs_file == 0)
                    {
                        Me.Log("Device firmware version: " + firmware_version_on_device + " is the same as the version specified(" + version + ").");
                    }
                    else
                    {
                        Me.Log("Device firmware version: " + firmware_version_on_device + " is newer than the version specified(" + version + ").");
                    }
                    return new RunStatus(RunStatus.Result.Aborted);
                }
            }

            else if (condition_for_flash == ConditionForFlash.DeviceVersionDiffers)
            {
                // Only exact equality skips the flash, so an older or a newer file version is both
                // flashed.
                if (firmware_version_on_device.Equals(new Version(version)))
                {
                    Me.Log("Firmware version: " + version + " is already on the device");
                    return new RunStatus(RunStatus.Result.Aborted);
                }
                Me.Log("Version on device differs from version specified");
                Me.Log("Version going to flash is: " + version);
                Me.Log("File location: " + fileName);
            }
            // else "Always Flash"

            string config_file_path = "";
            if (restore_current_config)
            {
                // The pre-update configuration goes to the run directory under a name built from
                // the device's string form; the same path is used for the restore further down.
                config_file_path = System.IO.Path.Combine(Me.Run_Directory, device + " Pre-Firmware Upgrade Config.xml");
                Me.Log("Saving current configuration to " + config_file_path + " ...", config_file_path);
                var config_file = new ProjectData();
                config_file.Add(device);
                config_file.Save(config_file_path);
            }

            var rom = RomApi.Create(device.Part.IC.ID);
            rom.Message += Rom_API_Message;

            try
            {
                var opts = new RomApi.DownloadOptions();

                /*Note: If simply programming a newer version to the UCD92XX (no changes to flash layout), 
                 * INFO page is not overwritten to prevent loss of calibration data and to preserve trims.
                 * If uploading a newer version including flash layout changes to the device, and 
                 * send_to_rom_mode_before is set to true, the device will be reconfigured after update
                 * to reset the value in SetupPageConfigRegBaseAddr.
                 */ 
                opts.Send_To_ROM_Mode_Before = true;
                // The ROM is entered before and program mode restored after the download, so the
                // task needs no separate mode switches.
                opts.Send_To_Program_Mode_After = true;

                opts.Data_Flash_Mode = Manufacturing.DataFlashOptions_To_DataFlashMode(Data_Flash_Option);
                if (opts.Data_Flash_Mode == RomApi.DataFlashMode.Continuous_Data_Pages) //download just as many data pages as is in the file
                {
                    opts.Data_Flash_Start_Page_Index = Data_Flash_Start_Page;
                    opts.Data_Flash_Final_Page_Index = Data_Flash_Final_Page;
                }
                opts.Program_Flash_Mode = ProgramFlashMode.All_blocks_With_Code_Programming;
                // Same rules as the ROM-only download: the checksum mode applies only for
                // multi-flash, and the boot and block options depend on the IC's capabilities.
                opts.Program_Checksum_Mode = is_multi_flash ? pflash_checksum_mode : ProgramChecksumMode.Keep_Default;

                opts.Trim_Verification_Mode = Verify_Device_Has_Been_Trimmed ? RomApi.TrimVerificationMode.Read_And_Check_Not_Zero : RomApi.TrimVerificationMode.Not_Verify;

                if (device.Part.IC.Supports_Boot_Flash && is_boot_needed)
                {
                    opts.Is_Using_Boot_Flash = is_boot_needed;
                    opts.Boot_Size = boot_size;
                    opts.Boot_Checksum_Mode = ProgramChecksumMode.Keep_Default;
                    opts.Second_Boot_Checksum_Mode = ProgramChecksumMode.Keep_Default;
                    opts.Validate_Boot_Checksum_With_User_Expected_Checksum = Validate_2K_BFlash_Checksum_With_User_Checksum;
                    opts.Validate_Second_Boot_Checksum_With_User_Expected_Checksum = Validate_Above_2K_BFlash_Checksum_With_User_Checksum && boot_size > 2;
                    opts.User_Expected_Boot_Flash_Checksum = User_2K_BFlash_Checksum;
                    opts.User_Expected_Second_Boot_Flash_Checksum = User_Above_2K_BFlash_Checksum;
                    opts.Pflash_Calculate_By = pflash_checksum_from;
                }

                if (device.Part.IC.Is_Multi_Program_Flash && is_multi_flash)
                {
                    opts.Program_Flash_Block_Selection = pflash_block;
                }

                if (Validate_PFlash_Checksum_With_User_Checksum)
                {
                    opts.Validate_Program_Checksum_With_User_Expected_Checksum = Validate_PFlash_Checksum_With_User_Checksum;
                    opts.User_Expected_PFlash_Checksum = User_Pflash_Checksum;
                }

                // Download goes through the device object, and the post-download tasks run before
                // the configuration restore so the device is back in program mode first.
                rom.Download(device, fileName, opts);

                device.Execute_Post_Firmware_Download_Tasks();

                if (restore_current_config)
                {
                    // Re-imports the saved file, writing only differing rows and storing to flash.
                    // Readback is off and input warnings are logged but do not stop the import.
                    var importer = new DeviceImporter();
                    var optsi = new DeviceImporter.ProjectImportOptions();
                    optsi.Device = device;
                    optsi.Filename = config_file_path;
                    optsi.Input_Warning_Action = DeviceImporter.WarnAction.Continue_And_Log;
                    // ^^ UCD903X may report contradictory factory defaults in no data flash programming mode, thats okay, continue
                    optsi.Store_To_Flash_On_Success = true;
                    optsi.Write_Mode = ProjectDataParameterImport.WriteMode.WriteDifferences;
                    optsi.Validate_Writes_With_Readback = ProjectDataParameterImport.WriteReadBackMode.None;
                    Me.Log("Restoring pre-firmware download device configuration ...");
                    importer.Import_Project(optsi);
                }
                // Called whether or not the configuration was restored, so the plugin's device
                // object reflects the new firmware.
                Me.Recreate_Device_If_Necessary();

                Me.Log("new firmware downloaded successfully: " + device.Firmware);
                Display_Pflash_Checksum(display_pflash_checkum_after_download);
            }
            finally
            {
                rom.Message -= Rom_API_Message;
            }
            
            // Check_Sum is returned even when no checksum message was seen in this download, so it
            // may carry an earlier value or be null.
            return new RunStatus(RunStatus.Result.Passed, Check_Sum);
        }

        /// <summary>
        /// Forwards an importer message straight to the factory log.
        /// </summary>
        private static void importer_Message(object sender, DeviceImporter.MessageEventArgs e)
        {
            Me.Log(e.Message);
        }



        // To catch Check_Sum
        private static void Rom_API_Message(object sender, RomApi.MessageEventArgs mea)
        {
            // Captures the "0x" hex text after the checksum phrase into group 1. The match is
            // case-sensitive, so only uppercase hex digits are caught. A message ending "checksum
            // 0x1A2B" stores "0x1A2B".
            Match match = Regex.Match(mea.Message, "Writing program flash checksum (0x[A-F0-9]+)");
            if (match.Success)
            {
                Check_Sum = match.Result("$1");
            }
            // Every ROM message is logged, matched or not.
            Me.Log(mea.Message);
        }

        /// <summary>
        /// Task wrapper that runs the fan test on the current device with the setup text and bounds
        /// from the task parameters.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.PMBus, "1.0.0", "")]
        public static RunStatus UCD9XXX_Test_Fan_1([DefaultValue("1. Refer to fan spec for Sanyo Denki to set up the fan.\n2. Stabilize the fan so that it doesn't move when it spins.\n3. Connect fan ground to TP37 (GND).\n4. Fan tach to TP23(TACH).\n5. Fan PWM to TP26(PWM).\n6. Finally connect 12V (from input power) to fan DC input.\n7. Press OK when completed.")]string Set_Up_Message, 
                                                   [DefaultValue(5000)]int Wait_Time_ms, 
                                                   [DefaultValue(45)]double Lower_Bound_Percent, 
                                                   [DefaultValue(85)]double Upper_Bound_Percent)
        {
            return UCD91XX_Test_Fan_1(Me.Device, Set_Up_Message, Wait_Time_ms, Lower_Bound_Percent, Upper_Bound_Percent);
        }

        /// <summary>
        /// Drives fan 1 at 100 % and then 57 %, waiting wait_time_ms after each, and reads the fan
        /// speed each time. It returns the fan to uninstalled and 100 %, then passes when the
        /// second speed is within the given percentage bounds of the first.
        /// </summary>
        public static RunStatus UCD91XX_Test_Fan_1(PMBusDevice device, string setUPMessage, int wait_time_ms, double lower_bound_percent, double upper_bound_percent)
        {
            double first_fan_speed_value = 100;
            double second_fan_speed_value = 57;

            if (Me.Message("Fan Test setup ...", setUPMessage, PluginTypes.MessageBoxType.OkCancel).Cancelled)
            {
                throw new FactoryScriptCancelledException("User pressed cancel on setup instructions for testing the fan.");
            }

            /* setup logic to enable the fan   */

            FansConfig current_fan_config = device.Commands.FAN_CONFIG_1_2().Latest;
            Me.Log("Before installation: " + current_fan_config);
            current_fan_config[0].Installed = true;
            device.Commands.FAN_CONFIG_1_2().Write_Force(current_fan_config);
            current_fan_config = device.Commands.FAN_CONFIG_1_2().Latest;
            Me.Log("After installation: " + current_fan_config);

            /* We should not worry about the "FAN_COMMAND_1" pin name or what number the fan pwm is driven by  */

            device.Commands.FAN_COMMAND_1().Write_Force(first_fan_speed_value);
            Me.Log("wrote " + first_fan_speed_value + " % to Fan_Command_1");

            PMBusUtils.Pause(wait_time_ms);

            double first_fan_speed = device.Commands.READ_FAN_SPEED_1().Immediate.Value;
            Me.Log("Fan speed at " + first_fan_speed_value + " % is: " + first_fan_speed);

            device.Commands.FAN_COMMAND_1().Write_Force(second_fan_speed_value);
            Me.Log("wrote " + second_fan_speed_value + " % to Fan_Command_1");

            PMBusUtils.Pause(wait_time_ms);

            double second_fan_speed = device.Commands.READ_FAN_SPEED_1().Immediate.Value;
            Me.Log("Fan speed at " + second_fan_speed_value + " % is: " + second_fan_speed);

            // Logged for reference only; the pass test below uses the measured ratio, not this
            // value.
            double ideal_speed = (second_fan_speed_value / 100) * first_fan_speed;

            Me.Log("Ideal speed or " + second_fan_speed_value + " % of the first speed is: " + second_fan_speed_value / 100 + "x" + first_fan_speed + " = " + ideal_speed);

            /* undoes the fan configure */
            Me.Log("Plan to uninstall first then analyse values that way if it fails during analysis the state is still how it was started.");

            // The fan is restored before the analysis so a failed check still leaves it
            // uninstalled and at 100 %.
            current_fan_config = device.Commands.FAN_CONFIG_1_2().Latest;
            Me.Log("Before uninstalling: " + current_fan_config);
            current_fan_config[0].Installed = false;
            device.Commands.FAN_CONFIG_1_2().Write_Force(current_fan_config);
            current_fan_config = device.Commands.FAN_CONFIG_1_2().Latest;
            Me.Log("After uninstalling: " + current_fan_config);
            device.Commands.FAN_COMMAND_1().Write_Force(100);
            Me.Log("wrote 100% to Fan_Command_1");

            Me.Log("Do analysis of values now after returning fan to original state(i.e uninstalled and value written to 100%)");

            //check for div by zero errors since we can get that a lot
            if (first_fan_speed == 0)
            {
                throw new FactoryScriptErrorException("Fan speed at " + first_fan_speed_value + " % is 0. Fan is probably not hooked up correctly.");
            }
            // Example: 6000 at 100 % and 3600 at 57 % give 60 %, inside the default 45 to 85 %
            // window.
            double calculated_percent = (second_fan_speed / first_fan_speed) * 100d;
            Me.Log("The (second speed/ first speed) x 100 corresponds to: " + calculated_percent + " % of the first speed");

            Me.Log("Upper bound percent: " + upper_bound_percent + "% lower bound percent: " + lower_bound_percent + "%");

            if (lower_bound_percent > calculated_percent || calculated_percent > upper_bound_percent)
            {
                throw new FactoryScriptErrorException("Fan speed when changed to " + second_fan_speed_value + " % shows an unacceptable value as the percentage " +
                    calculated_percent + " % is out of bounds. " + lower_bound_percent + "-" + upper_bound_percent + "% is acceptable.");
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Compares READ_TEMPERATURE_1 with a temperature the operator enters. A reading outside
        /// ±Range_Celsius fails and one within ±Tolerance_Celsius passes unchanged. Otherwise the
        /// difference is added to the REMOTE_TEMP_CAL offset and written.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "")]
        public static RunStatus UCD91XX_Calibrate_Temp([DefaultValue(5)]double Tolerance_Celsius, [DefaultValue(10)]double Range_Celsius)
        {
            PMBusDevice device = Me.Device;
            /* Get ambient temperature */
            var ambient_temperature_dialog = Me.Get_Double("Enter the measured chip temperature reading: ", "Enter temperature", "°C");
            if (ambient_temperature_dialog.Cancelled)
            {
                throw new FactoryScriptCancelledException("User cancelled when asked to enter ambient temperature.");
            }
            // The device reading is taken after the operator has entered the reference, not
            // before.
            double chip_temperature = device.Commands.READ_TEMPERATURE_1().Immediate.Value;
            Me.Log("Measured temperature value: " + chip_temperature + " °C.");
            Me.Log("tolerance: ±" + Tolerance_Celsius + " °C, range: ±" + Range_Celsius + " °C");

            if (chip_temperature > ambient_temperature_dialog.Value + Range_Celsius || chip_temperature < ambient_temperature_dialog.Value - Range_Celsius)
            {
                throw new FactoryScriptErrorException("Temperature out of range: ±" + Range_Celsius + " °C.");
            }


            if (chip_temperature <= ambient_temperature_dialog.Value + Tolerance_Celsius && chip_temperature >= ambient_temperature_dialog.Value - Tolerance_Celsius)
            {
                Me.Log("Temperature is within tolerance");
                return new RunStatus(RunStatus.Result.Passed);
            }

            // if they differ, Calculate offset
            double offset_difference = ambient_temperature_dialog.Value - chip_temperature;
            Me.Log("Offset between thermometer and pmbus reading is: " + offset_difference + " °C.");

            UCD91XXRemoteTemperatureCalibration cal_value = device.Commands.REMOTE_TEMP_CAL().Latest;
            double original_value = cal_value.Offset;
            Me.Log("Currently Offset is: " + original_value);
            Me.Log("New offset to write is: " + (original_value + offset_difference));
            cal_value.Offset = cal_value.Offset + offset_difference;

            // Write_Force's boolean result decides success; a false result throws with the
            // attempted difference.
            if (device.Commands.REMOTE_TEMP_CAL().Write_Force(cal_value))
            {
                Me.Log("Temperature offset " + cal_value.Offset + " was written to device.");
                return new RunStatus(RunStatus.Result.Passed);
            }

            throw new FactoryScriptErrorException("Unable to write offset: " + offset_difference + " to device.");
        }

        /// <summary>
        /// Compares READ_VIN with a measured input voltage. A difference above percent_quit throws
        /// and one below percent_pass passes without change. In between, VIN_SCALE is multiplied by
        /// sensed ÷ measured and written.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "")]
        public static RunStatus UCD9XXX_Calibrate_Vin([DefaultValue(10)] double percent_quit, 
                                                      [DefaultValue(5)] double percent_pass, 
                                                      [DefaultValue(true)] bool instrumented)
        {
            PMBusDevice device = Me.Device;

           // Measure Vin
            double measured_vin_value_v = Me.Instruments.Measure_Input_Voltage(instrumented, new NonInstrumentedGetDoubleDialog("Enter measured input voltage.", "Input Voltage ...", "V"));
            Me.Log("Measured input voltage is: " + measured_vin_value_v + "V");

            // Read vin from pmbus register and compute percentage difference
            double pmbus_vin_value = device.Commands.READ_VIN().Immediate.Value;
            Me.Log("Measured vin pmbus value: " + pmbus_vin_value + " V", "Summary");

            // Example: measured 12 V and sensed 12.9 V give 7.5 %; with quit 10 and pass 5 the
            // scale becomes old × 1.075. A measured 0 V divides by zero.
            double percentage_difference = Math.Abs(((pmbus_vin_value - measured_vin_value_v) / measured_vin_value_v)) * 100;

            // inform
            Me.Log("Percent quit is configured at: " + percent_quit + " %");
            Me.Log("Percent pass is configured at: " + percent_pass + " %");

            if (percentage_difference > percent_quit)
            {
                throw new FactoryScriptErrorException("Percentage difference of: " + percentage_difference + "% between: " + measured_vin_value_v + "V and pmbus read value: " + pmbus_vin_value + "V" + " is intolerable.  It is possible that the vin isn't set correctly.");
            }
            // exit with success
            if (percentage_difference < percent_pass)
            {
                Me.Log("Percentage difference of: " + percentage_difference + "% is less than \"Percent pass\" therefore Vin scale is already calibrated.", "Summary");
                return new RunStatus(RunStatus.Result.Passed, "value is already calibrated");
            }

            // calculate values
            var original_vin_scale_value = device.Commands.VIN_SCALE().Latest;
            double? measured_vin_measure = original_vin_scale_value * ((pmbus_vin_value) / measured_vin_value_v);
            Me.Log("Default vin_scale value: " + original_vin_scale_value, "Summary");
            Me.Log("Calculated vin_scale value: " + measured_vin_measure, "Summary");

            device.Commands.VIN_SCALE().Write_Force(measured_vin_measure);

            return new RunStatus(RunStatus.Result.Passed);
        }

        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumenation requires a GPIB Load.  Also requires a GPIB initialization task to indicate the address of the load.  Also requires a Driver_Instrumentation task.")]
        public static RunStatus UCD92XX_Calibrate_Iout_All_Rails([ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double rise_time_A_per_uS,
                                                                 [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double fall_time_A_per_uS, 
                                                                 [DefaultValue(12)] int num_of_pmbus_reads, 
                                                                 [DefaultValue(12)] int num_of_meter_reads, 
                                                                 [DefaultValue(3)] int max_calibration_tries, 
                                                                 [DefaultValue(5)] double percent_pass,
                                                                 [DefaultValue(10)] double percent_quit,
                                                                 [DefaultValue(false)] bool highest_accuracy_in_max_tries, 
                                                                 [DefaultValue(true)] bool instrumented, 
                                                                 [DefaultValue(300)] int time_between_vout_on_and_load_on_ms, 
                                                                 [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            // For each output the per-phase maximum is 80 % of the over-current fault limit shared
            // across the phases, e.g. 40 A over 2 phases gives 16 A. Any rail that throws stops
            // the loop.
            for (int rail_i = 0; rail_i < Me.Device.Num_Outputs; rail_i++)
            {
                Me.Log("Calibration rail# " + (rail_i + 1));

                /* Get max phase current */
                double max_current_all = Me.Device.Commands.IOUT_OC_FAULT_LIMIT(rail_i).Latest.Value;
                double max_phase_current = (max_current_all / Me.Device.Pages[rail_i].Num_Phases) * 0.8;

                Me.Log("Max current for rail# " + max_current_all + " A, max phase current: " + max_phase_current + " A.");

                UCD92XX_Calibrate_Iout_Rail(rail_i + 1, max_phase_current, rise_time_A_per_uS, fall_time_A_per_uS,
                                            num_of_pmbus_reads, num_of_meter_reads, max_calibration_tries,
                                            percent_pass, percent_quit, highest_accuracy_in_max_tries, instrumented,
                                            time_between_vout_on_and_load_on_ms, turn_other_rails_off_during_calibration);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }
        
        /// <summary>
        /// Visibility predicate for the rise and fall time parameters: they are shown only when
        /// instrumented is true.
        /// </summary>
        public static bool UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty(bool instrumented)
        {
            return instrumented;
        }

        /// <summary>
        /// Single-rail form of the all-rails task: the per-phase maximum is 80 % of the rail's
        /// over-current fault limit divided by its phase count.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumenation requires a GPIB Load.  Also requires a GPIB initialization task to indicate the address of the load.  Also requires a Driver_Instrumentation task.")]
        public static RunStatus UCD92XX_Calibrate_Iout_Rail_OC_Limit(int rail_num,
                                                                     [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double rise_time_A_per_uS, 
                                                                     [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double fall_time_A_per_uS, 
                                                                     [DefaultValue(12)] int num_of_pmbus_reads, 
                                                                     [DefaultValue(12)] int num_of_meter_reads, 
                                                                     [DefaultValue(3)] int max_calibration_tries, 
                                                                     [DefaultValue(5)] double percent_pass,
                                                                     [DefaultValue(10)] double percent_quit, 
                                                                     [DefaultValue(false)] bool highest_accuracy_in_max_tries, 
                                                                     [DefaultValue(true)] bool instrumented, 
                                                                     [DefaultValue(300)] int time_between_vout_on_and_load_on_ms, 
                                                                     [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            /* Get max phase current */
            double max_current_all = Me.Device.Commands.IOUT_OC_FAULT_LIMIT(rail_num - 1).Latest.Value;
            double max_phase_current = (max_current_all / Me.Device.Pages[rail_num - 1].Num_Phases) * 0.8;

            return UCD92XX_Calibrate_Iout_Rail(rail_num, max_phase_current, rise_time_A_per_uS, fall_time_A_per_uS,
                                        num_of_pmbus_reads, num_of_meter_reads, max_calibration_tries,
                                        percent_pass, percent_quit, highest_accuracy_in_max_tries, instrumented,
                                        time_between_vout_on_and_load_on_ms, turn_other_rails_off_during_calibration);
        }

        /// <summary>
        /// Checks the rail number and that the page is configured, then calibrates each phase in
        /// order with the instrumented method. The first phase that throws stops the rail.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumenation requires a GPIB Load.  Also requires a GPIB initialization task to indicate the address of the load.  Also requires a Driver_Instrumentation task.")]
        public static RunStatus UCD92XX_Calibrate_Iout_Rail(int rail_num, double max_phase_current_A, 
                                                            [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double rise_time_A_per_uS,
                                                            [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_All_Rails_Rise_Time_Fall_Time_Visibilty", "If instrumented")][DefaultValue(1)] double fall_time_A_per_uS, 
                                                            [DefaultValue(12)] int num_of_pmbus_reads, 
                                                            [DefaultValue(12)] int num_of_meter_reads, 
                                                            [DefaultValue(3)] int max_calibration_tries, 
                                                            [DefaultValue(5)] double percent_pass,
                                                            [DefaultValue(10)] double percent_quit, 
                                                            [DefaultValue(false)] bool highest_accuracy_in_max_tries, 
                                                            [DefaultValue(true)] bool instrumented, 
                                                            [DefaultValue(300)] int time_between_vout_on_and_load_on_ms, 
                                                            [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            Validate_Rail_Num(rail_num);
            int rail_i = rail_num - 1; // switch rail_num to rail_i

            var device = Me.Device;
            Check_Page_Enabled(rail_i, device);

            int number_of_phases = device.Pages[rail_i].Num_Phases;

            for (int phase_i = 0; phase_i < number_of_phases; phase_i++)
            {
                UCD92XX_Calibrate_Iout_Page_Phase(rail_i, phase_i, max_phase_current_A,
                                                  num_of_pmbus_reads, num_of_meter_reads, max_calibration_tries,
                                                  rise_time_A_per_uS, fall_time_A_per_uS,
                                                  percent_pass, percent_quit,
                                                  highest_accuracy_in_max_tries, instrumented,
                                                  time_between_vout_on_and_load_on_ms, turn_other_rails_off_during_calibration);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Runs the operator-entry current calibration on every output with the Ammeter method; the
        /// 1.0 resistor value is ignored for that method.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.1", "There was a bug when users were asked to deactivate the load.")]
        public static RunStatus UCD92XX_Calibrate_Iout_Low_High_All_Rails(
            [DefaultValue(12)] int num_of_pmbus_reads,
            [DefaultValue(3)] int max_calibration_tries,
            [DefaultValue(5)] double percent_pass,
            [DefaultValue(10)] double percent_quit,
            [DefaultValue(false)] bool highest_accuracy_in_max_tries,
            [DefaultValue(300)] int time_between_vout_on_and_load_on_ms,
            [DefaultValue(false)] bool turn_other_rails_off_during_calibration
            )
        {
            for (int rail_i = 0; rail_i < Me.Device.Num_Outputs; rail_i++)
            {
                Me.Log("Calibration rail# " + (rail_i + 1));
                UCD92XX_Calibrate_Iout_Low_High_Rail
                    (
                        rail_i + 1,
                        num_of_pmbus_reads,
                        max_calibration_tries,
                        percent_pass,
                        percent_quit,
                        highest_accuracy_in_max_tries,
                        time_between_vout_on_and_load_on_ms,
                        turn_other_rails_off_during_calibration,
                        MeasurementMethod.Ammeter, 1.0);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Visibility predicate: the sense-resistor parameter is shown only for the
        /// SeriesCurrentSenseResistor method.
        /// </summary>
        public static bool UCD92XX_Calibrate_Iout_Low_High_Rail_Resitor(MeasurementMethod measurement_method)
        {
            if (measurement_method == MeasurementMethod.SeriesCurrentSenseResistor)
                return true;
            else
                return false;
        }
        
        /// <summary>
        /// Calibrates each phase of one configured rail with the operator-entry method, passing a
        /// single meter read per phase, and stops at the first phase that throws.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.1", "There was a bug when users were asked to deactivate the load.")]
        public static RunStatus UCD92XX_Calibrate_Iout_Low_High_Rail(int rail_num,
                                                            [DefaultValue(12)] int num_of_pmbus_reads, 
                                                            [DefaultValue(3)] int max_calibration_tries, 
                                                            [DefaultValue(5)] double percent_pass,
                                                            [DefaultValue(10)] double percent_quit, 
                                                            [DefaultValue(false)] bool highest_accuracy_in_max_tries, 
                                                            [DefaultValue(300)] int time_between_vout_on_and_load_on_ms, 
                                                            [DefaultValue(false)] bool turn_other_rails_off_during_calibration,
                                                            [DefaultValue(MeasurementMethod.Ammeter)] MeasurementMethod measurement_method,
                                                            [ConditionalParameterVisibilityAttribute("UCD92XX_Calibrate_Iout_Low_High_Rail_Resitor", "If measurement method is series current sense resistor.")]
                                                            [DefaultValue(0.005)] double current_sense_resistor_Ohm)
        {
            Validate_Rail_Num(rail_num);
            int rail_i = rail_num - 1; // switch rail_num to rail_i

            var device = Me.Device;
            Check_Page_Enabled(rail_i, device);

            int number_of_phases = device.Pages[rail_i].Num_Phases;

            for (int phase_i = 0; phase_i < number_of_phases; phase_i++)
            {
                UCD92XX_Calibrate_Iout_Page_Phase_Low_High(rail_i, phase_i,
                                                  num_of_pmbus_reads, 1/*meter_times*/, max_calibration_tries,
                                                  percent_pass, percent_quit,
                                                  highest_accuracy_in_max_tries,
                                                  time_between_vout_on_and_load_on_ms, turn_other_rails_off_during_calibration,
                                                  measurement_method, current_sense_resistor_Ohm);
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Offset-only voltage calibration at the rail's present VOUT_COMMAND. Each try corrects
        /// VOUT_CAL_OFFSET and VOUT_CAL_MONITOR from one measured and one sensed average and then
        /// verifies. Unlike the two-point version, VID mode and scale registers are not touched and
        /// the limits are snapshotted and restored but not widened.
        /// </summary>
        [TaskAttribute(TaskAttribute.TaskType.FactoryTask, "1.0.0", "",
            Dependencies = "For instrumentation requires a Driver_Instrumentation task and an initialization task for the tools that are communicated with.")]
        public static RunStatus UCD9XXX_Calibrate_Vout_Rail_Fast(int rail_number,
                                                            [DefaultValue(3)] double percent_pass, 
                                                            [DefaultValue(8)] double percent_quit,
                                                            [DefaultValue(3)] int max_calibration_tries, 
                                                            [DefaultValue(true)] bool instrumented, 
                                                            [DefaultValue(12)] int pmbus_reads, 
                                                            [DefaultValue(12)] int measure_reads, 
                                                            [DefaultValue(true)] bool highest_accuracy_in_max_tries,
                                                            [DefaultValue(10)] double push_OV_UV_fault_limits_percent,
                                                            [DefaultValue(5)] double push_OV_UV_warn_limits_percent, 
                                                            [DefaultValue(false)] bool turn_other_rails_off_during_calibration)
        {
            Validate_Rail_Num(rail_number);
            int rail_i = rail_number - 1; // switch rail_number to rail_i

            bool calibrated = false;
            var current_report_logger_type = "Summary";

            PMBusDevice device = Me.Device;
            try
            {
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion();
                    Me.Log("Turn off all rails. The device's rail# " + (rail_i + 1) + " is currently on: " + device.Is_Configured_To_Regulate(rail_i));
                }
                device.Default_Page_Selection = DefaultPageSelect.Specific_Page(rail_i);

                UCD9XXX_start_conversion(device, rail_i);

                // Vout_Command
                double nominalValue = device.Commands.VOUT_COMMAND(rail_number - 1).Latest.Value;

                device.Commands.VOUT_OV_FAULT_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_OV_WARN_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_UV_FAULT_LIMIT(rail_i).Take_Snapshot();
                device.Commands.VOUT_UV_WARN_LIMIT(rail_i).Take_Snapshot();

                double original_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                double original_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;

                /* begin to calibrate */
                for (int try_i = 0; try_i < max_calibration_tries; try_i++)
                {

                    Me.Log("****************Calibrate attempt: " + (try_i + 1) + "/" + max_calibration_tries);
                    // Each try waits 300 ms and clears faults before reading, so the output has
                    // settled after the previous try's writes.
                    PMBusUtils.Pause(300);
                    Manufacturing.Clear_Faults();

                    double pmbus_meters_raw = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double measured_meters_raw = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);

                    Me.Log("Nominal voltage: " + nominalValue + " V Sensed output: " + pmbus_meters_raw + " V Measured output: " + measured_meters_raw + " V");

                    double pre_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                    // Same correction as the two-point method: nominal 1.0 V measured at 1.01 V
                    // lowers the offset by 0.01, and sensed 1.015 V lowers the monitor by 0.005.
                    double new_cal_offset = pre_cal_offset - (measured_meters_raw - nominalValue);
                    device.Commands.VOUT_CAL_OFFSET(rail_i).Write_Force(new_cal_offset);
                    Me.Log("original vout cal offset: " + pre_cal_offset + " new vout cal offset: " + new_cal_offset);

                    double pre_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;

                    double new_cal_monitor = pre_cal_monitor - (pmbus_meters_raw - measured_meters_raw);

                    device.Commands.VOUT_CAL_MONITOR(rail_i).Write_Force(new_cal_monitor);
                    Me.Log("original vout cal monitor: " + pre_cal_monitor + " new vout cal monitor: " + new_cal_monitor);

                    /* Verification */
                    double pmbus_nominal = UCD9XXX_Read_Vout_Pmbus(rail_i, pmbus_reads);
                    double measured_nominal = UCD9XXX_Read_Vout_Measure(rail_i, measure_reads, instrumented);
                    /* verification log */
                    Me.Log("[Rail#" + (rail_i + 1) + "] Attempt: " + (try_i + 1) + "/" + max_calibration_tries
                        + " nominal: " + nominalValue + " V pmbus: " + pmbus_nominal + " V measured: " + measured_nominal + " V",
                        current_report_logger_type);

                    // Errors are percentages of the nominal read at the start, e.g. 0.98 V against
                    // 1.0 V is 2 %.
                    double accuracy_of_pmbus = Math.Abs(((pmbus_nominal - nominalValue) / nominalValue) * 100);
                    double accuracy_of_measurement = Math.Abs(((measured_nominal - nominalValue) / nominalValue) * 100);

                    Me.Log("[Rail#" + (rail_i + 1) + "] pmbus accuracy: " + accuracy_of_pmbus + " % measure accuracy: "
                        + accuracy_of_measurement + " % tolerance: " + percent_pass + " % range: " + percent_quit + " %",
                        current_report_logger_type);

                    if ((accuracy_of_pmbus <= percent_pass) && (accuracy_of_measurement <= percent_pass))
                    {

                        if (!calibrated)
                        {
                            Me.Log("[Rail#" + (rail_i + 1) + "] Successful on attempt: " + (try_i + 1) + "/" + max_calibration_tries,
                                current_report_logger_type);

                            calibrated = true; // the standing "if" will only execute once
                        }

                        if (highest_accuracy_in_max_tries) // so is the counter in the running loop
                        {
                            continue;
                        }

                        break;
                    }
                    else if ((accuracy_of_pmbus > percent_quit) || (accuracy_of_measurement > percent_quit))
                    {
                        throw new FactoryScriptErrorException("[Rail#" + (rail_i + 1) + "] Quiting calibration the following were out of range " + (accuracy_of_pmbus > percent_quit ? (" pmbus @ " + accuracy_of_pmbus + " %") : "")
                            + (accuracy_of_measurement > percent_quit ? ("measure @ " + accuracy_of_measurement + " %") : ""));
                    }

                }

                // Only reached when the loop ends without throwing; a quit error skips this stop.
                if (turn_other_rails_off_during_calibration)
                {
                    UCD9XXX_Stop_Conversion();
                }

                /* Report this rail's value */
                double final_cal_offset = device.Commands.VOUT_CAL_OFFSET(rail_i).Latest.Value;
                double final_cal_monitor = device.Commands.VOUT_CAL_MONITOR(rail_i).Latest.Value;

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_cal_offset: " + final_cal_offset + " original: " + original_cal_offset,
                    current_report_logger_type);

                Me.Log("[Rail#" + (rail_i + 1) + "] final vout_cal_monitor: " + final_cal_monitor + " original: " + original_cal_monitor,
                    current_report_logger_type);

            }
            finally
            {
                /* Restore the latest config when exception */
                device.Commands.VOUT_OV_FAULT_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_OV_WARN_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_UV_FAULT_LIMIT(rail_i).Restore_Snapshot(true);
                device.Commands.VOUT_UV_WARN_LIMIT(rail_i).Restore_Snapshot(true);

            }

            // Checked outside the try, so the limits are already restored when this error is
            // thrown.
            if (!calibrated)
            {
                throw new FactoryScriptErrorException("Was not able to calibrate in: " + max_calibration_tries + " tries");
            }

            return new RunStatus(RunStatus.Result.Passed);
        }

        /// <summary>
        /// Averages times_to_read output-voltage readings from the instrumentation, or from
        /// operator dialogs when not instrumented, and logs each reading; the Average flag is true
        /// only with three or more readings.
        /// </summary>
        private static double UCD9XXX_Read_Vout_Measure(int page_index, int times_to_read, bool instrumented)
        {
            var vout_raw_values = new double[times_to_read];
            for (int i = 0; i < times_to_read; i++)
            {
                IFactoryInstrumentation instrumentation = Me.Instruments;
                vout_raw_values[i] = instrumentation.Measure_Output_Voltage(page_index + 1, instrumented, new NonInstrumentedGetDoubleDialog("Enter the measured output voltage on rail# " + (page_index + 1), "Enter vout", "V"));
                Me.Log_Instrumentation("Vout measured: " + vout_raw_values[i]);
            }

            return Me.Math.Average(times_to_read >= 3, vout_raw_values);
        }

        /// <summary>
        /// Averages times_to_read READ_VOUT readings for the page; the Average flag is true only
        /// with three or more readings.
        /// </summary>
        private static double UCD9XXX_Read_Vout_Pmbus(int page_index, int times_to_read)
        {
            var vout_pmbus_values = new double[times_to_read];

            for (int i = 0; i < times_to_read; i++)
            {
                PMBusDevice device = Me.Device;
                vout_pmbus_values[i] = device.Commands.READ_VOUT(page_index).Immediate.Value;
            }
            return Me.Math.Average(times_to_read >= 3, vout_pmbus_values);
        }

        /// <summary>
        /// Writes OV fault and warn limits above the given voltage, e.g. 1.0 V with 15 % and 10 %
        /// gives 1.15 V and 1.10 V. Callers snapshot these registers first so they can be restored.
        /// </summary>
        private static void alter_vout_limit_high(int page, double voltage, double fault_percent, double warn_percent)
        {
            double fault_factor = 1 + fault_percent / 100;
            double warn_factor = 1 + warn_percent / 100;

            PMBusDevice dev = Me.Device;

            double ov_fault_limit_V = voltage * fault_factor;
            dev.Commands.VOUT_OV_FAULT_LIMIT(page).Write_Force(ov_fault_limit_V);
            Me.Log("Altered OVFault = " + ov_fault_limit_V + " V");

            double ov_warn_limit_V = voltage * warn_factor;
            dev.Commands.VOUT_OV_WARN_LIMIT(page).Write_Force(ov_warn_limit_V);
            Me.Log("Altered OVWarn  = " + ov_warn_limit_V + " V");
        }

        /// <summary>
        /// Writes UV fault and warn limits below the given voltage, e.g. 1.0 V with 15 % and 10 %
        /// gives 0.85 V and 0.90 V.
        /// </summary>
        private static void alter_vout_limit_low(int page, double voltage, double fault_percent, double warn_percent)
        {
            double fault_factor = 1 - fault_percent / 100;
            double warn_factor = 1 - warn_percent / 100;

            PMBusDevice dev = Me.Device;

            double uv_fault_limit_V = voltage * fault_factor;
            dev.Commands.VOUT_UV_FAULT_LIMIT(page).Write_Force(uv_fault_limit_V);
            Me.Log("Altered UVFault = " + uv_fault_limit_V + " V");

            double uv_warn_limit_V = voltage * warn_factor;
            dev.Commands.VOUT_UV_WARN_LIMIT(page).Write_Force(uv_warn_limit_V);
            Me.Log("Altered UVWarn  = " + uv_warn_limit_V + " V");
        }

        /// <summary>
        /// Throws when the page is not configured; the message text names current calibration
        /// whichever task calls it.
        /// </summary>
        private static void Check_Page_Enabled(int page_index, PMBusDevice device)
        {
            if (!device.Pages[page_index].Is_Configured)
            {
                throw new FactoryScriptErrorException("Calibrate Iout 92xx of page: " + page_index + " is not valid as this page is not enabled/configured/valid");
            }
        }

        /// <summary>
        /// Builds the operator prompt used when the load is not instrumented to ask for a given
        /// load current.
        /// </summary>
        private static NonInstrumentedMessage Set_Load_Current_Message(double current_value)
        {
            return new NonInstrumentedMessage("1. Set load current to: " + current_value + " A" + "\n2. Press \"OK\" when finished.", "Load Current");
        }

        /// <summary>
        /// Returns true when the sensed value differs from the measured one by less than
        /// percent_pass percent of the measured value. It throws above percent_quit and returns
        /// false in between. Example: 10.3 against 10 is 3 %, so true with pass 5, and false with
        /// pass 2 and quit 10.
        /// </summary>
        private static bool verify_pass(double sensed, double measured, double percent_pass, double percent_quit)
        {
            double percent_difference = Math.Abs((((sensed) - measured) / measured) * 100);
            Me.Log("Percentage pass: " + percent_pass + " %" + "Percentage quit: " + percent_quit + " % *percent difference: " + percent_difference + " %*");

            if (percent_difference < percent_pass)
            {
                return true;
            }
            else if (percent_difference > percent_quit)
            {
                throw new FactoryScriptErrorException("failed as pecentage: " + percent_difference + " % was greater than the percent_quit: " + percent_quit + " %");
            }
            return false;
        }

        /// <summary>
        /// Throws when the parameter has at least one bit set in its latest value, naming the
        /// register and its formatted value. A null parameter is skipped.
        /// </summary>
        private static void Check_Status(IPMBusStatusReadOnlyParameter status_param)
        {
            if (status_param != null && status_param.iLatest.Num_On > 0)
            {
                throw new FactoryScriptErrorException("a bit is set in " + status_param.Combo_Name + ":" + status_param.Latest_Formatted_Plus_Encoded);
            }
        }

        /// <summary>
        /// Throws TIException when the page is not configured to regulate. The {} placeholders take
        /// the 1-based rail number, ON_OFF_CONFIG, OPERATION and the adapter's control line state.
        /// </summary>
        public static void Verify_Rail_Is_Configured_On(int page_index)
        {
            if (!Me.Device.Is_Configured_To_Regulate(page_index))
            {
                throw new TIException("ERROR: expected rail #{} to be configured to regulate power, but it is currently configured off. ON_OFF_CONFIG is {}, OPERATION is {}, and the control line is {}",
                     page_index + 1, Me.Device.Commands.ON_OFF_CONFIG(page_index).Latest_Formatted_Plus_Encoded, Me.Device.Commands.OPERATION(page_index).Latest_Formatted_Plus_Encoded, Me.Device.Adapter.Get_Control());
            }
        }

        /// <summary>
        /// The reverse check used after stopping a single page: throws when the page is still
        /// configured to regulate, with the same diagnostic values.
        /// </summary>
        public static void Verify_Rail_Is_Configured_Off(int page_index)
        {
            if (Me.Device.Is_Configured_To_Regulate(page_index))
            {
                throw new FactoryScriptErrorException("ERROR: expected rail #{} to be configured to be off, but it is currently configured on. ON_OFF_CONFIG is {}, OPERATION is {}, and the control line is {}",
                     page_index + 1, Me.Device.Commands.ON_OFF_CONFIG(page_index).Latest_Formatted_Plus_Encoded, Me.Device.Commands.OPERATION(page_index).Latest_Formatted_Plus_Encoded, Me.Device.Adapter.Get_Control());
            }
        }
    }
}
