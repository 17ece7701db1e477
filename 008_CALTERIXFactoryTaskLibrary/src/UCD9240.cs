/*
 * Provides factory validation tasks that drive a PMBus power device and, in two of them, external
 * electronic loads, then compare device telemetry (output voltage, current, temperature, fan
 * speed) against setpoints, meter readings or expected values. Every public task takes its device
 * and instrumentation from Plugin, throws FactoryScriptErrorException when an input is invalid or
 * a check is out of limit, and otherwise returns a new RunStatus. The all-rails tasks walk
 * Plugin.Device.Pages and call the matching single-rail task for each configured page, passing the
 * page's Number as rail_num. Comparisons go through the private tolerance helpers, which both
 * decide pass or fail and write a line to the Summary log. The two load tests activate loads
 * inside try and deactivate them in finally, so a failed check still turns the loads off.
 */
using System;
using System.ComponentModel;

using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Configuration;
using CALTERIX.Factory.Core.Data;
using CALTERIX.Factory.Core.EventLog;
using CALTERIX.PMBus;

namespace CALTERIX.Factory.TaskLibrary
{
    /// <summary>
    /// Holds only static task methods and private helpers and has no fields, so tasks share state
    /// only through Plugin.Device and Plugin.Instruments.
    /// </summary>
    public class UCD9240
    {
        /// <summary>
        /// Loads four rails at once on instrument channels 1 to 4 (array index + 1), clears faults,
        /// runs one conversion covering all inputs for duration_of_test_ms, checks status on all
        /// rails and stops the conversion. Any exception from the checks propagates after the loads
        /// are deactivated.
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0", Dependencies = "Requires task:SCPI_Driver_CrLoad_PowerSupply and GPIB_CrLoad_PS_Config")]
        public static RunStatus UCD9240_Test_All_Rails_DCLOAD(
            [DefaultValue(50)]double rail1_current_A,
            [DefaultValue(50)]double rail2_current_A,
            [DefaultValue(10)]double rail3_current_A,
            [DefaultValue(10)]double rail4_current_A,
            [DefaultValue(1000)]int duration_of_test_ms)
        {
            PMBusDevice device = Plugin.Device;
            IFactoryInstrumentation instruments = Plugin.Instruments;
            // Index i holds the current for instrument channel i + 1; the array length also sets
            // how many channels are configured and later deactivated.
            double[] current_settings = { rail1_current_A, rail2_current_A, rail3_current_A, rail4_current_A };

            try
            {
                bool current_zero = false;
                foreach (double current_A in current_settings)
                {
                    if(current_A == 0)
                    {
                        current_zero = true;
                    }
                    // Any current below 0.5 A, zero and negatives included, throws before an
                    // instrument is touched; the finally block still runs and asks for all four
                    // channels to be deactivated.
                    if (current_A < 0.5)
                    {
                        throw new FactoryScriptErrorException("Invalid load current");
                    }
                }

                // Each iteration configures and sets the load, sets its voltage level, activates
                // it, and only then changes the current mode, so every rail is loaded before the
                // device is touched.
                for (int rail = 0; rail < current_settings.Length; rail++)
                {
                    // Slew rate and voltage limits are fixed at 1 for every rail; only the load
                    // current differs per rail.
                    double max_Current_Slew_Rate = 1;
                    double current_A = current_settings[rail];
                    double min_Voltage_V = 1;
                    double max_Voltage_V = 1;
                    if (!current_zero)
                    {
                        instruments.Configure_Load(max_Current_Slew_Rate, current_A, rail + 1, min_Voltage_V, max_Voltage_V);
                        instruments.Set_Load_Current(false, current_A, true, Set_Load_Current_Message(current_A));
                    }

                    // The same 0.32 value is used by the single-rail test.
                    double regulated_output_voltage = 0.32;
                    instruments.Configure_Load_Voltage(rail + 1, regulated_output_voltage, false, true);
                    // The flag is true, so activation goes through the instrument; the message
                    // holds the per-rail operator prompt text.
                    instruments.Activate_Load(rail + 1, true, new NonInstrumentedMessage("1) Activate the load for rail: " + (rail + 1) + ".\n2) Press OK when finished", "Activate Load"));

                    instruments.Set_Load_Current_Mode(false, false);
                }

                // Faults are cleared with page 0 as the default page selection, before the
                // conversion that records the measurements.
                device.Default_Page_Selection = DefaultPageSelect.Specific_Page(0);
                UCD9XXX.UCD9XXX_Clear_Faults(device);

                // start conversion with a mask pos so that all four inputs record measurement. (phases 0,1,2,3 share the same mask pos
                UCD9XXX.UCD9XXX_start_conversion(device, 255, duration_of_test_ms);
                device.Default_Page_Selection = DefaultPageSelect.Specific_Page(0);
                // Status is checked while the conversion is still running; if this check throws,
                // the stop call is skipped but the finally block still deactivates the loads.
                UCD9XXX.UCD92XX_Check_Status_All();
                UCD9XXX.UCD9XXX_Stop_Conversion(500);
            }
            finally
            {
                // Runs on success and on every exception, deactivating channels 1 to 4 in order.
                for (int rail = 0; rail < current_settings.Length; rail++)
                {
                    instruments.Deactivate_Load(rail + 1, true, new NonInstrumentedMessage("1) Deactivate the load for rail: " + (rail + 1) + ".\n2) Press OK when finished", "Deactivate Load"));
                }
            }

            return new RunStatus();
        }

        /// <summary>
        /// Builds the operator prompt for Set_Load_Current; a value of 50 yields "1. Set load
        /// current to: 50 A" followed by the OK instruction, titled "Load Current".
        /// </summary>
        private static NonInstrumentedMessage Set_Load_Current_Message(double current_value)
        {
            return new NonInstrumentedMessage("1. Set load current to: " + current_value + " A\n2. Press \"OK\" when finished.", "Load Current");
        }


        /// <summary>
        /// Loads one rail, compares the device's sensed current with the meter-measured current,
        /// and fails when their percentage difference exceeds percent_pass. With instrumented
        /// false, the configuration steps are skipped and the remaining load calls get the flag and
        /// an operator prompt. Vout and temperature are logged but not judged.
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0", Dependencies = "Instrumentation only! Requires Driver_Instrumentation task and the Instrumented initializations task for the measurement tools.")]
        public static RunStatus UCD9240_Test_Rail_DCLOAD(
            int rail_num,
            double current_A,
            [DefaultValue(6)]int num_of_pmbus_reads,
            [DefaultValue(6)]int num_of_meter_reads,
            [DefaultValue(true)]bool instrumented,
            [DefaultValue(5)]double percent_pass)

        {
            // rail_num is 1-based: rail_num 1 gives page index 0 and instrument channel rail + 1 =
            // 1.
            int rail = rail_num - 1;
            string log_name = "Summary";
            PMBusDevice device = Plugin.Device;
            IFactoryInstrumentation instruments = Plugin.Instruments;
            
            try
            {
                double max_Current_Slew_Rate = 1;
                double min_Voltage_V = 1;
                double max_Voltage_V = 1;
                // Load configuration, voltage setup and the mode change run only when
                // instrumented; setting the current, activating and deactivating run in both modes
                // and receive the flag.
                if (instrumented)
                {
                    instruments.Configure_Load(max_Current_Slew_Rate, current_A, rail + 1, min_Voltage_V, max_Voltage_V);
                }

                instruments.Set_Load_Current(false, current_A, instrumented, Set_Load_Current_Message(current_A));

                double regulated_output_voltage = 0.32;
                if (instrumented)
                {
                    instruments.Configure_Load_Voltage(rail + 1, regulated_output_voltage, false, true);
                }
                // The page must be configured before it is selected; the order select page, enable
                // its phases, clear faults happens before the load is activated, so the cleared
                // faults predate the load.
                Check_Page_Enabled(rail, device);
                device.Default_Page_Selection = DefaultPageSelect.Specific_Page(rail);
                device.Enable_All_Phases(rail);
                UCD9XXX.UCD9XXX_Clear_Faults(device);
                instruments.Activate_Load(rail + 1, instrumented, new NonInstrumentedMessage("1) Activate the load for rail: " + (rail + 1) + ".\n2) Press OK when finished", "Activate Load"));
                if (instrumented)
                {
                    instruments.Set_Load_Current_Mode(false, false);
                }
                // Waits 500 ms after activating the load before starting the 1000 ms conversion on
                // this rail.
                PMBusUtils.Pause(500);
                UCD9XXX.UCD9XXX_start_conversion(device, rail, 1000);
                double read_current_A;
                double measured_current_A;
                // Averages num_of_pmbus_reads device readings into read_current_A and
                // num_of_meter_reads meter readings into measured_current_A; the instrumented flag
                // and setpoint current_A are passed along.
                UCD9XXX.UCD9240_Read_Average_Measured_And_Device_Current(rail, 255, num_of_pmbus_reads, num_of_meter_reads, instrumented, instruments, current_A, device, out read_current_A, out measured_current_A);
                // Vout and temperature are read here only for the log line below; neither affects
                // the pass or fail result.
                double read_vout_V = device.Commands.READ_VOUT(rail).Immediate.Value;
                double read_temp_deg_C = device.Commands.READ_TEMPERATURE_2(rail, 255).Immediate.Value;
                Plugin.Log("setpoint: " + current_A + " A, current sensed: " + read_current_A + " A, current measured: " + measured_current_A + " A", log_name);
                // Relative to the meter value: sensed 49 A and measured 50 A give |−1 / 50 × 100|
                // = 2 %, which passes at the default 5. A measured 0 gives infinity or NaN, and
                // neither satisfies the <= test, so the task fails.
                double percent_current_diff = Math.Abs((read_current_A - measured_current_A) / measured_current_A * 100);
                Plugin.Log("Percentage difference between sensed and measured is: " + percent_current_diff + " %", log_name);
                Plugin.Log("[Rail# " + (rail + 1) + " Phase# " + device.Pages[rail].Num_Phases + "] Sensed Vout: " + read_vout_V + " V, Temperature : " + read_temp_deg_C + " °C", log_name);
                if (percent_current_diff <= percent_pass)
                {
                    Plugin.Log("[Rail# " + (rail + 1) + " Phase# " + device.Pages[rail].Num_Phases + "] has passed the current load test", log_name);
                }
                else
                {
                    throw new FactoryScriptErrorException("[Rail# "+ (rail + 1) + " Phase# " + device.Pages[rail].Num_Phases + "] has failed the current load test.  Percent difference: " + percent_current_diff + "> percent_pass:" + percent_pass + " %");
                }

                // Status is checked only after the current check has passed, since a failure
                // throws first.
                UCD9XXX.UCD92XX_Check_Status(rail);
            }
            finally
            {
                // Stops the conversion and deactivates the rail's load whether the test passed,
                // failed or threw earlier.
                UCD9XXX.UCD9XXX_Stop_Conversion(rail, 1000);
                instruments.Deactivate_Load(rail + 1, instrumented, new NonInstrumentedMessage("1) Deactivate the load for rail: " + (rail + 1) + ".\n2) Press OK when finished", "Deactivate Load"));
            }

            return new RunStatus();
        }

        /// <summary>
        /// Validate measured Vout against command Vout for a single rail/page
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Vout_Device_Reading(
            [DefaultValue(1)]int rail_num,
            [DefaultValue(5.0)]double percent_pass)
        {
            // Both commands must be supported before either is read; this throws otherwise.
            Plugin.Verify_Device_Supports_Commands(new CommandID[] { CommandID.READ_VOUT, CommandID.VOUT_COMMAND });
            UCD9XXX.Validate_Rail_Num(rail_num);

            // rail_num is 1-based and the command accessors take the 0-based page index.
            var read_vout = Plugin.Device.Commands.READ_VOUT(rail_num - 1);
            var vout_command = Plugin.Device.Commands.VOUT_COMMAND(rail_num - 1);

            // Check that they are within pass percentage
            if (!Verify_Within_Tolerance_Pct(read_vout.Immediate.Value, vout_command.Latest.Value, percent_pass))
            {
                throw new FactoryScriptErrorException("READ_VOUT on rail #" + rail_num + " (" + read_vout.Latest_Formatted + ") was not within " + percent_pass + "% of VOUT_COMMAND (" + vout_command.Latest_Formatted + ")");
            }
            return new RunStatus();
        }

        /// <summary>
        /// Validate measured Vout against an expected Vout for a single rail/page
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Vout_Device_Reading_Any(
            [DefaultValue(1)]int rail_num,
            [DefaultValue(0)]double expected_read_vout_V,
            [DefaultValue(5.0)]double percent_pass)
        {
            // Only READ_VOUT is needed here because the reference comes from the caller.
            Plugin.Verify_Device_Supports_Commands(new CommandID[] { CommandID.READ_VOUT});
            UCD9XXX.Validate_Rail_Num(rail_num);

            var read_vout = Plugin.Device.Commands.READ_VOUT(rail_num - 1);

            // Check that they are within pass percentage
            if (!Verify_Within_Tolerance_Pct(read_vout.Immediate.Value, expected_read_vout_V, percent_pass))
            {
                throw new FactoryScriptErrorException("READ_VOUT on rail #" + rail_num + " (" + read_vout.Latest_Formatted + ") was not within " + percent_pass + "% of expected value (" + FormatUtils.Volt(expected_read_vout_V) + ")");
            }
            return new RunStatus();
        }

        /// <summary>
        /// Validate measured Vout against command Vout for all configured rails/pages
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Vout_Device_All_Rails(
            [DefaultValue(5.0)]double percent_pass)
        {
            // Stops at the first failing page because the single-rail task throws; pages that are
            // not configured are skipped.
            foreach (CALTERIX.PMBus.PageInfo p in Plugin.Device.Pages)
            {
                if(p.Is_Configured)
                    Validate_Vout_Device_Reading(p.Number, percent_pass);
            }
            return new RunStatus();
        }

        /// <summary>
        /// Checks one current reading against an absolute window: pass when |read −
        /// expected_iout_A| &lt;= current_variation_A.
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.1")]
        public static RunStatus Validate_Iout_Device_Reading(
            [DefaultValue(1)]int rail_num,
            double expected_iout_A,
            [DefaultValue(5.0)]double current_variation_A)
        {
            // Only the lower bound of rail_num is checked here.
            if (rail_num < 1)
            {
                throw new FactoryScriptErrorException("rail_num must be greater than or equal 1");
            }

            // Either READ_IOUT_ALL or READ_IOUT is enough; the task is rejected only when both are
            // missing.
            if(!Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT_ALL) && !Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT))
            {
                throw new TIException("Task not supported because the READ_IOUT is used by the task but not supported on this device: {}", Plugin.Device);
            }

            // READ_IOUT_ALL is preferred whenever the device has it; READ_IOUT is the fallback.
            var read_iout = Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT_ALL)
                ? Plugin.Device.Commands.READ_IOUT_ALL(rail_num - 1)
                : Plugin.Device.Commands.READ_IOUT(rail_num - 1);

            // The command object and then its Immediate reading are each checked for null so that
            // a missing reading becomes a script error rather than a null dereference.
            if (read_iout == null)
            {
                throw new FactoryScriptErrorException("Check if device support READ_IOUT command");
            }

            if (read_iout.Immediate == null)
            {
                throw new FactoryScriptErrorException("Error reading IOUT from device");
            }

            string summary = "";
            // Example: read 47 A, expected 50 A, variation 5 A gives a difference of 3 A, which
            // passes; the summary line is logged either way and is put into the exception message
            // on failure.
            if (!Verify_Within_Tolerance(read_iout.Immediate.Value, expected_iout_A, current_variation_A, "A", out summary))
            {
                throw new FactoryScriptErrorException("READ_IOUT on rail #" + rail_num + " was not within limit: " + summary);
            }

            return new RunStatus();
        }

        /// <summary>
        /// Averages number_of_samples current readings taken about sample_interval_ms apart and
        /// checks the average against expected_iout_A with separate upper and lower percentage
        /// limits.
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Iout_Device_Reading_Any(
            [DefaultValue(1)]int rail_num,
            [DefaultValue(10)]int number_of_samples,
            [DefaultValue(100)]int sample_interval_ms,
            [DefaultValue(1.0)]double expected_iout_A,
            [DefaultValue(0.1)]double upper_allowed_percent_variation,
            [DefaultValue(0.1)]double lower_allowed_percent_variation)
        {
            // These checks guarantee at least one sample, so the later division by
            // number_of_samples can never be by zero, and they guarantee a positive interval.
            if (number_of_samples < 1)
            {
                throw new FactoryScriptErrorException("number_of_samples must be greater than or equal 1");
            }
            if (rail_num < 1)
            {
                throw new FactoryScriptErrorException("rail_num must be greater than or equal 1");
            }
            if (sample_interval_ms <= 0)
            {
                throw new FactoryScriptErrorException("sample_interval_ms must be greater than or equal 1");
            }

            if (!Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT_ALL) && !Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT))
            {
                throw new TIException("Task not supported because the READ_IOUT is used by the task but not supported on this device: {}", Plugin.Device);
            }

            // READ_IOUT_ALL is preferred over READ_IOUT, as in the single-reading task.
            var read_iout = Plugin.Device.Commands.Has_Command(CommandID.READ_IOUT_ALL)
                ? Plugin.Device.Commands.READ_IOUT_ALL(rail_num - 1)
                : Plugin.Device.Commands.READ_IOUT(rail_num - 1);

            if (read_iout == null)
            {
                throw new FactoryScriptErrorException("Check if device support READ_IOUT command");
            }

            DateTime start_time;

            double sum = 0;
            double curr = 0; 
            for (int i = 0; i < number_of_samples; i++)
            {
                // The clock starts before each read so the read time counts toward the interval.
                start_time = DateTime.Now;

                // Checked on every sample, so a failed read partway through aborts the whole task.
                if (read_iout.Immediate == null)
                {
                    throw new FactoryScriptErrorException("Error reading IOUT from device");
                }

                curr = read_iout.Immediate.Value;
                
                sum += curr;
                
                // skip the delay if reading takes longer to get than the sampling rate...
                int time_reading_taken = (int)(DateTime.Now - start_time).TotalMilliseconds;

                // Example: with a 100 ms interval and a 30 ms read, the loop pauses 70 ms; a 120
                // ms read gets no pause.
                if(time_reading_taken < sample_interval_ms)
                {
                    PMBusUtils.Pause(sample_interval_ms - time_reading_taken);
                }
            }

            // Example: readings 0.9, 1.0 and 1.1 A give sum 3.0 and average 1.0 A.
            double avg = sum / number_of_samples;

            string summary = "";
            // Example: expected 1.0 A and average 1.0008 A is 0.08 % above, within the default 0.1
            // % upper limit; 0.998 A is 0.2 % below and fails the 0.1 % lower limit.
            if (!Verify_Within_Tolerance_Pct(avg, expected_iout_A, upper_allowed_percent_variation, lower_allowed_percent_variation, "A", out summary))
            {
                throw new FactoryScriptErrorException("Average READ_IOUT on rail #" + rail_num + " was not within limit: " + summary);
            }

            return new RunStatus();
        }

        /// <summary>
        /// Validate measured Iout against an expected Iout for all configured rails/pages
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Iout_Device_Reading_All_Rails(
            double expected_iout_A,
            [DefaultValue(5.0)]double current_variation_A)
        {
            // Uses the same expected current and absolute variation for every configured page and
            // stops at the first page that throws.
            foreach (CALTERIX.PMBus.PageInfo p in Plugin.Device.Pages)
            {
                if (p.Is_Configured)
                    Validate_Iout_Device_Reading(p.Number, expected_iout_A, current_variation_A);
            }
            return new RunStatus();
        }

        /// <summary>
        /// Validate measured temperature against an expected temperature for all configured rails/pages
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Temp_2_Device_Reading_All_Rails(
            [DefaultValue(0.0)]double expected_temp_C,
            [DefaultValue(5.0)]double temp_variation_C)
        {
            // Uses the same expected temperature and variation for every configured page and stops
            // at the first failure.
            foreach (CALTERIX.PMBus.PageInfo p in Plugin.Device.Pages)
            {
                if (p.Is_Configured)
                    Validate_Temp_2_Device_Reading(p.Number, expected_temp_C, temp_variation_C);
            }
            return new RunStatus();
        }

        /// <summary>
        /// Validate measured temperature against an expected temperature for a single rail/page
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Temp_2_Device_Reading(
            [DefaultValue(1)]int rail_num,
            [DefaultValue(0.0)]double expected_temp_C,
            [DefaultValue(5.0)]double temp_variation_C)
        {
            // rail_num is checked before the support check, so an invalid rail fails even on a
            // device without READ_TEMPERATURE_2.
            if (rail_num < 1)
            {
                throw new FactoryScriptErrorException("rail_num must be greater than or equal 1");
            }

            Plugin.Verify_Device_Supports_Commands(new CommandID[] { CommandID.READ_TEMPERATURE_2});


            // The rail's page index is rail_num − 1; the command object is then checked for null,
            // and so is its Immediate reading.
            var read_temp_2 = Plugin.Device.Commands.READ_TEMPERATURE_2(rail_num - 1);

           
            if (read_temp_2 == null)
            {
                throw new FactoryScriptErrorException("Check if device support READ_TEMPERATURE_2 command");
            }

            if (read_temp_2.Immediate == null)
            {
                throw new FactoryScriptErrorException("Error reading READ_TEMPERATURE_2 from device");
            }

            string summary = "";
            // Example: expected 70 °C, read 73 °C, variation 5 °C gives a difference of 3 °C,
            // which passes.
            if (!Verify_Within_Tolerance(read_temp_2.Immediate.Value, expected_temp_C, temp_variation_C, "°C", out summary))
            {
                throw new FactoryScriptErrorException("READ_TEMPERATURE_2 on rail #" + rail_num + " was not within limit: " + summary);
            }

            return new RunStatus();
        }

        /// <summary>
        /// Averages temperature samples with the same timing and validation rules as the averaged
        /// current task, then applies separate upper and lower percentage limits around
        /// expected_temp_C.
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Temp_2_Device_Reading_Any(
            [DefaultValue(1)]int rail_num,
            [DefaultValue(10)]int number_of_samples,
            [DefaultValue(100)]int sample_interval_ms,
            [DefaultValue(70.0)]double expected_temp_C,            
            [DefaultValue(1.0)]double upper_allowed_percent_variation,
            [DefaultValue(1.0)]double lower_allowed_percent_variation)
        {
            if (number_of_samples < 1)
            {
                throw new FactoryScriptErrorException("number_of_samples must be greater than or equal 1");
            }
            if (rail_num < 1)
            {
                throw new FactoryScriptErrorException("rail_num must be greater than or equal 1");
            }
            if (sample_interval_ms <= 0)
            {
                throw new FactoryScriptErrorException("sample_interval_ms must be greater than or equal 1");
            }

            Plugin.Verify_Device_Supports_Commands(new CommandID[] { CommandID.READ_TEMPERATURE_2 });

            var read_temp_2 = Plugin.Device.Commands.READ_TEMPERATURE_2(rail_num - 1);


            if (read_temp_2 == null)
            {
                throw new FactoryScriptErrorException("Check if device support READ_TEMPERATURE_2 command");
            }

            DateTime start_time;

            double sum = 0;
            double curr = 0;
            // Each sample is read fresh through Immediate, and a null reading aborts the task at
            // that sample.
            for (int i = 0; i < number_of_samples; i++)
            {
                start_time = DateTime.Now;

                if (read_temp_2.Immediate == null)
                {
                    throw new FactoryScriptErrorException("Error reading READ_TEMPERATURE_2 from device");
                }

                curr = read_temp_2.Immediate.Value;

                sum += curr;

                // skip the delay if reading takes longer to get than the sampling rate...
                int time_reading_taken = (int)(DateTime.Now - start_time).TotalMilliseconds;

                if (time_reading_taken < sample_interval_ms)
                {
                    PMBusUtils.Pause(sample_interval_ms - time_reading_taken);
                }
            }

            // number_of_samples was checked to be at least 1, so this division is defined.
            double avg = sum / number_of_samples;

            string summary = "";
            // Example: expected 70 °C and average 70.5 °C is 0.714 % above, within the default 1
            // %; 69 °C is 1.43 % below and fails.
            if (!Verify_Within_Tolerance_Pct(avg, expected_temp_C, upper_allowed_percent_variation, lower_allowed_percent_variation, "°C", out summary))
            {
                throw new FactoryScriptErrorException("READ_TEMPERATURE_2 on rail #" + rail_num + " was not within limit: " + summary);
            }

            return new RunStatus();
        }

        /// <summary>
        /// Validate that the Fan achieves the expected fan speed when applied with a specific fan_command_speed percentage
        /// </summary>
        [Task(TaskAttribute.TaskType.Validation, "1.0.0")]
        public static RunStatus Validate_Fan_Speed_Device_Reading(
            [DefaultValue(1)]int fan_num,
            [DefaultValue(100)]double fan_command_speed_percent,
            [DefaultValue(3000)]int delay_before_reading_ms,
            [DefaultValue(5000)]double expected_fan_speed_rpm,
            [DefaultValue(20)]double percent_pass)
        {
            // fan_num is used directly as the command index, with no −1 shift as the rail tasks
            // apply.
            Plugin.Device.Commands.FAN_COMMAND(fan_num).Write_Force(fan_command_speed_percent);
            Plugin.Log("wrote "+ fan_command_speed_percent+ " % to Fan_Command_"+fan_num);
            // The pause gives the fan time to respond to the new command before its speed is read.
            PMBusUtils.Pause(delay_before_reading_ms);
            var read_fan_speed = Plugin.Device.Commands.READ_FAN_SPEED(fan_num);
            Plugin.Log("Fan speed at " + fan_command_speed_percent + " % is: " + read_fan_speed.Latest_Formatted + " rpm");
            // Relative check: expected 5000 rpm and a reading of 4200 rpm give 16 %, passing at
            // the default 20 %.
            if (!Verify_Within_Tolerance_Pct(read_fan_speed.Immediate.Value, expected_fan_speed_rpm, percent_pass))
            {
                throw new FactoryScriptErrorException("READ_FAN_SPEED on fan #" + fan_num + " (" + read_fan_speed.Latest_Formatted + ") was not within " + percent_pass + " % of expected_fan_speed_rpm (" + expected_fan_speed_rpm + ")");
            }
            return new RunStatus();
        }

        /*****************************************/
        /**** INTERNAL METHODS ****/
        /*****************************************/
        /// <summary>
        /// throws a FactoryScriptErrorException if page is not enabled on the device
        /// </summary>
        /// <param name="page_index"></param>
        /// <param name="device"></param>
        private static void Check_Page_Enabled(int page_index, PMBusDevice device)
        {
            // page_index is 0-based and the message shows it as 1-based; index 0 is reported as
            // rail 1.
            if (!device.Pages[page_index].Is_Configured)
            {
                throw new FactoryScriptErrorException("The rail: " + (page_index + 1) + " isn't event configured on the device via PHASE_INFO");
            }
        }

        /// <summary>
        /// Return true if actual_value is within percent_pass of expected_value (percent_pass is 1-100)
        /// </summary>
        private static bool Verify_Within_Tolerance_Pct(double actual_value, double expected_value, double percent_pass)
        {
            //Check % difference between actual and expected value is less than specified variation
            // Note: if expected is 0, just take actual - percent doesn't make sense in that context.
            double percent_diff = expected_value != 0 ? (Math.Abs(actual_value - expected_value)) / expected_value * 100 : actual_value;

            // percent_diff is relative to expected: actual 1.03 and expected 1.0 give 3 %, passing
            // at a limit of 5. With expected 0, the actual value itself is compared with
            // percent_pass. Every comparison is logged to Summary, whether it passes or fails.
            Plugin.Log("Percentage pass: " + percent_pass + "%, Percent difference: " + percent_diff + "%", "Summary");
            if (percent_diff <= percent_pass)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Return true if actual_value is within upper_percent_pass above or lower_percent_pass below expected_value (percentages are 1-100)
        /// SIDE-EFFECT: logs the actual value, unit, expected value to the Summary report.
        /// </summary>
        private static bool Verify_Within_Tolerance_Pct(double actual_value, double expected_value, double upper_percent_pass, double lower_percent_pass, string unit, out string output_string)
        {
            // output_string is always assigned first, so callers get a summary on every return
            // path.
            output_string = "Actual value (" + actual_value + " " + unit + "); expected value (" + expected_value + " " + unit + "). ";

            // Exact equality passes at once and skips both percentage branches.
            if (actual_value == expected_value)
            {
                output_string += "Percentage difference: 0%";
                Plugin.Log(output_string, "Summary");
                return true;
            }
            // to allow for asymmetric tolerances above and below the expected value, we'll determine if the actual value is higher
            // or lower than the expected value, then use the appropriate tolerance value.
            if (actual_value > expected_value)
            {
                // Note: if expected is 0, just take actual - percent doesn't make sense in that context.

                double percent_diff = expected_value != 0 ? (actual_value - expected_value) / expected_value * 100 : actual_value;
                // Above the expected value only upper_percent_pass applies: expected 50, actual 51
                // gives 2 %, and it fails when upper_percent_pass is below 2.
                output_string += "Percentage pass: " + upper_percent_pass + "%, Percent difference: " + percent_diff + "%";
                Plugin.Log(output_string, "Summary");
                //Check difference between actual and expected value is less than specified variation
                if (percent_diff > upper_percent_pass)
                {
                    return false;
                }
            }
            else
            {
                // Note: if expected is 0, just take actual - percent doesn't make sense in that context.
                double percent_diff = expected_value != 0 ? (expected_value - actual_value) / expected_value * 100 : actual_value;
         
                // Below or at the expected value, lower_percent_pass applies: expected 50, actual
                // 48 gives 4 % below. With expected 0 this branch also takes the actual value
                // itself as the difference.
                output_string += "Percentage pass: " + lower_percent_pass + "%, Percent difference: " + percent_diff + "%";
                Plugin.Log(output_string, "Summary");
                //Check difference between actual and expected value is less than specified variation
                if (percent_diff > lower_percent_pass)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Return true if actual_value is within allowed_variation of expected_value (allowed variation is in same units as actual and expected)
        /// SIDE-EFFECT: logs the actual value, unit, expected value to the Summary report.
        /// </summary>
        private static bool Verify_Within_Tolerance(double actual_value, double expected_value, double allowed_variation, string unit, out string output_string)
        {
            // Symmetric absolute check: the same allowed_variation applies above and below, and
            // the summary is logged before the result is returned.
            double difference = Math.Abs(actual_value - expected_value);
            output_string = "Actual value (" + actual_value + unit + "); expected value (" + expected_value + unit + "). ";
            output_string += "Allowed variation: " + allowed_variation + unit + "; difference: " + difference + unit;

            Plugin.Log(output_string, "Summary");

            if (difference <= allowed_variation)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Absolute check with separate limits: above the expected value uppper_allowed_variation
        /// applies, below it lower_allowed_variation. For example, expected 50 and actual 52 with
        /// an upper limit of 1 fails, while expected 50 and actual 49.5 with a lower limit of 1
        /// passes.
        /// </summary>
        private static bool Verify_Within_Tolerance(double actual_value, double expected_value, double uppper_allowed_variation, double lower_allowed_variation, string unit, out string output_string)
        {
            output_string = "Actual value (" + actual_value + unit + "); expected value (" + expected_value + unit + "). ";

            // Exact equality passes immediately with a difference of 0 and is logged.
            if (actual_value == expected_value)
            {
                output_string += "difference: 0" + unit;
                Plugin.Log(output_string, "Summary");
                return true;
            }
            if (actual_value > expected_value)
            {
                double difference = actual_value - expected_value;
                output_string += "Allowed variation: " + uppper_allowed_variation + unit + "; difference: " + difference + unit;
                Plugin.Log(output_string, "Summary");
                if (difference > uppper_allowed_variation)
                {
                    return false;
                }
            }
            else
            {
                double difference = expected_value - actual_value;
                output_string += "Allowed variation: " + lower_allowed_variation + unit + "; difference: " + difference + unit;
                Plugin.Log(output_string, "Summary");
                if (difference > lower_allowed_variation)
                {
                    return false;
                }
            }
            return true;
        }
    }
}
