using System.Collections.Generic;
using System.IO;
using System.Linq;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation.Simulation;
using CALTERIX.Factory.Core.ScriptingSupport.FactoryScript;
using CALTERIX.Factory.TaskLibrary;
using CALTERIX.PMBus;
using CALTERIX.SAA;
using Hid.Simulation;
using Xunit;

namespace FactoryTaskLibrary.Tests
{
    /// <summary>Runs the tasks the way the task runner does, on the simulated device and bench.</summary>
    public class TaskTests
    {
        private readonly FactoryScript script = new FactoryScript(typeof(Manufacturing).Assembly);
        private PMBusDevice device;
        private readonly string dir = Path.Combine(Path.GetTempPath(), "tasklib_" + System.Guid.NewGuid().ToString("N"));

        public TaskTests()
        {
            Directory.CreateDirectory(dir);
            Plugin.Run_Directory = dir;
            Plugin.Output = TextWriter.Null;
            Plugin.Instrumentation_Log = TextWriter.Null;
            PMBusUtils.Pause_Scale = 0;
            SimulatedBus.Devices.Clear();
            device = Plugin.Device = SimulatedBus.Attach(PartID.UCD9240, 88);
            SimulatedBench.Instruments[5] = new SimulatedScpiSupply("HP,6032A,0,SIM", 60, 50);
            SimulatedBench.Instruments[7] = new SimulatedChromaLoad("CHROMA,63103,0,SIM", 4);
            SimulatedBench.Instruments[22] = new SimulatedMeter("GENERIC,DMM,0,SIM");
            SimulatedBench.Connect(device);
            SimulatedBench.Manual_Load_A.Clear();
            Plugin.Instruments = new FactoryInstrumentation();
            Answers("");
        }

        private static void Answers(params string[] lines) { Plugin.Input = new StringReader(string.Concat(lines.Select(l => l + "\n"))); }

        private RunStatus Run(string line)
        {
            var step = FactoryScript.Parse_Line(line);
            return script.Run(step.Key, step.Value);
        }

        private void Pass(string line) { var s = Run(line); Assert.True(s.End_Result == RunStatus.Result.Pass, line + " -> " + s); }

        private void Bench()
        {
            Pass("GPIB_CrLoad_PowerSupply_Config Board_Address=0 DC_Load_Address=7 Power_Supply_Address=5");
            Pass("GPIB_Multimeter_Config Board_Address=0 Multimeter_Address=22");
        }

        [Fact]
        public void Identity_serial_typed_and_incremented_reads_back_and_cancel_aborts()
        {
            Pass("Set_Serial_Number Automated=true Starting_Value=5000");
            Pass("Set_Serial_Number Automated=true Increment=2");
            Assert.Equal("5002", device.Commands.MFR_SERIAL().Latest);
            Answers("1234");
            Pass("Set_Serial_Number");
            Assert.Equal("1234", Plugin.Serial_Number);
            Answers();
            Assert.Equal(RunStatus.Result.Aborted, Run("Set_Serial_Number").End_Result);
        }

        [Fact]
        public void Configuration_validated_against_project_file_and_restored()
        {
            Pass("Export_Project_File_At_Location create_project_file_in_folder=" + dir + " project_file_name=board append_time_stamp=false append_serial=false");
            string file = Path.Combine(dir, "board.xml");
            Pass("Set_Vout_Command rail_number=2 setpoint=1.5");
            var failed = Run("Validate_Configuration file_location=" + file + " config_value=Any_Address_MatchAll_Part_IDs");
            Assert.Equal(RunStatus.Result.Fail, failed.End_Result);
            Assert.Contains("VOUT_COMMAND[page 2]", failed.Message);
            Pass("Configure_and_Validate file_location=" + file + " device_choice=Any_Address_MatchAll_Part_IDs");
            Pass("Validate_Configuration file_location=" + file + " config_value=Any_Address_MatchAll_Part_IDs");
            Pass("Validate_Configuration file_location=" + file + " config_value=Matching_Address_Only");
            Pass("Set_Vout_Command rail_number=2 setpoint=1.5");
            Pass("Device_Reset");
            Assert.Equal(1.2, device.Commands.VOUT_COMMAND(1).Latest.Value, 6);
        }

        [Fact]
        public void Rails_start_stop_and_page_ff()
        {
            Pass("Stop_Conversion sleep_msecs=0");
            Assert.Equal(0, device.Num_Rails_Configured_To_Regulate);
            Pass("Start_Conversion rail_number=2");
            Assert.True(device.Is_Configured_To_Regulate(1));
            Pass("Set_Vout_Command_All_Rails_Via_Page_FF setpoint=0.9");
            Assert.All(device.Pages, p => Assert.Equal(0.9, device.Commands.VOUT_COMMAND(p.Index).Latest.Value));
            Assert.Equal(RunStatus.Result.Fail, Run("Validate_Vout_Device_Reading rail_num=1 percent_pass=5").End_Result);
            Pass("Validate_Vout_Device_Reading rail_num=2 percent_pass=5");
        }

        [Fact]
        public void Security_locks_writes_in_the_bit_mask_until_disabled()
        {
            device = Plugin.Device = SimulatedBus.Attach(PartID.UCD3138, 90);
            Assert.Equal(RunStatus.Result.Fail, Run("Security_Enable security_password=short").End_Result);
            Pass("Security_Bit_Mask byte_4=0x02");
            Pass("Security_Enable security_password=abcdef");
            Pass("Set_Vout_Command rail_number=1 setpoint=0.8");
            Assert.Equal(1.0, device.Commands.VOUT_COMMAND(0).Latest.Value);
            Pass("Security_Disable write_disable_security_password=true security_password=abcdef");
            Pass("Set_Vout_Command rail_number=1 setpoint=0.8");
            Assert.Equal(0.8, device.Commands.VOUT_COMMAND(0).Latest.Value);
        }

        [Fact]
        public void Scan_finds_the_device_and_config_value_text_is_checked()
        {
            Pass("Scan_For_Devices");
            Assert.Contains(Plugin.Log_Entries, e => e.Message.StartsWith("Found UCD9240 at address 88"));
            Assert.Equal(RunStatus.Result.Fail, Run("Validate_Configuration file_location=x.xml config_value=Specific_Address").End_Result);
        }

        [Fact]
        public void Power_supply_task_sets_the_input_the_calibrated_device_reads()
        {
            Bench();
            Pass("Power_Supply_Setting Input_Voltage_V=9 Current_Limit_A=3 instrumented=true");
            Pass("Turn_DCSource_Output_On instrumented=true");
            Pass("UCD9XXX_Calibrate_Vin percent_pass=1");
            Assert.Equal(9, device.Commands.READ_VIN().Immediate.Value, 3);
            Answers("", "", "");
            Pass("Cycle_Input_Power input_voltage_V=10 instrumented=false time_to_keep_off_ms=0");
            Pass("Shutdown_Instrumentation");
            Assert.Equal(0, device.Commands.READ_VIN().Immediate.Value);
        }

        [Fact]
        public void Vout_margin_calibration_corrects_the_rail_and_restores_limits()
        {
            Bench();
            double ov = device.Commands.VOUT_OV_FAULT_LIMIT(0).Latest.Value;
            Pass("UCD92XX_Calibrate_Vout_Rail_Margins rail_number=1 instrumented=true");
            Assert.Equal(device.Simulation.True_Scale_Loop[0], device.Commands.VOUT_SCALE_LOOP(0).Latest.Value, 6);
            Assert.Equal(1.0, device.Simulation.Vout(0), 4);
            Assert.Equal(ov, device.Commands.VOUT_OV_FAULT_LIMIT(0).Latest.Value);
        }

        [Fact]
        public void Typed_readings_out_of_range_fail_the_fast_calibration()
        {
            Answers(Enumerable.Repeat("1.3", 10).ToArray());
            var s = Run("UCD9XXX_Calibrate_Vout_Rail_Fast rail_number=1 instrumented=false pmbus_reads=1 measure_reads=1");
            Assert.Equal(RunStatus.Result.Fail, s.End_Result);
            Assert.Contains("Quiting calibration", s.Message);
        }

        [Fact]
        public void Iout_and_temperature_calibrations_remove_the_sensor_errors()
        {
            Bench();
            Pass("UCD92XX_Calibrate_Iout_Rail_OC_Limit rail_num=3 instrumented=true");
            Assert.Equal(device.Simulation.True_Iout_Gain[2], device.Commands.IOUT_CAL_GAIN(2, 0).Latest.Value, 6);
            Pass("UCD92XX_Calibrate_Temp_Rail rail_num=1 Instrumented=true");
            Assert.Equal(25, device.Commands.READ_TEMPERATURE_2(0, 1).Immediate.Value, 6);
            Pass("Validate_Temp_2_Device_Reading_All_Rails expected_temp_C=25 temp_variation_C=3.5");
        }

        [Fact]
        public void Iout_calibration_on_loads_the_operator_sets_removes_the_sensor_errors()
        {
            Answers("load 3 2", "2", "load 3 18", "18", "load 3 2", "2", "open 3", "");
            Pass("UCD92XX_Calibrate_Iout_Low_High_Rail rail_num=3");
            Assert.Equal(device.Simulation.True_Iout_Gain[2], device.Commands.IOUT_CAL_GAIN(2, 0).Latest.Value, 6);
            Assert.Equal(-device.Simulation.Iout_Offset_Error_A, device.Commands.IOUT_CAL_OFFSET(2, 0).Latest.Value, 6);
            Assert.Empty(SimulatedBench.Manual_Load_A);
        }

        [Fact]
        public void Fan_test_and_ucd91xx_tasks()
        {
            Answers("");
            Pass("UCD9XXX_Test_Fan_1 Wait_Time_ms=0");
            device = Plugin.Device = SimulatedBus.Attach(PartID.UCD9111, 91);
            SimulatedBench.Instruments.Remove(5);
            SimulatedBench.Connect(device);
            Answers("20");
            Pass("UCD91XX_Calibrate_Temp");
            Assert.Equal(20, device.Commands.READ_TEMPERATURE_1().Immediate.Value, 6);
            Answers("12");
            Pass("UCD9XXX_Calibrate_Vin instrumented=false percent_pass=1");
            Assert.Equal(12, device.Commands.READ_VIN().Immediate.Value, 6);
        }

        [Fact]
        public void Tps_trim_reaches_the_target()
        {
            device = Plugin.Device = SimulatedBus.Attach(PartID.TPS40400, 92);
            SimulatedBench.Connect(device);
            Bench();
            Pass("TPS4042X_Calibrate_Vout instrumented=true target_output_voltage_V=1.0");
            Assert.Equal(1.0, device.Simulation.Vout(0), 6);
        }

        private void Adapter(int number, byte strapped_control_lines = 0)
        {
            SimulatedHidDevice.SAA_Adapter.Control_Lines = strapped_control_lines;
            // DriverLoader names its temp folder after the entry assembly, which the test host
            // lacks; the board stand-in binds from next to CALTERIX.dll.
            CALTERIX.USB2GPIO2.DriverLoader.Loaded = true;
            SMBusAdapter.Discover();
            SMBusAdapter.Default_Adapter_Num = number;
            PMBusDevice.Exceptions_On_SAA_Error = true;
        }

        private string Firmware(string version)
        {
            string file = Path.Combine(dir, version + ".bin");
            File.WriteAllText(file, "firmware " + version + " image");
            return file;
        }

        [Fact]
        public void Flashing_rom_lists_partial_data_flash_and_flash_conditions()
        {
            Adapter(1);
            var other = SimulatedBus.Attach(PartID.UCD9240, 89);
            Assert.Equal(RunStatus.Result.Fail, Run("Send_Any_Device_To_ROM2 address_to_include_or_exclude=+").End_Result);
            Pass("Send_Any_Device_To_ROM2 address_to_include_or_exclude=\"- 88\"");
            Assert.Equal(DeviceMode.Program, device.Mode);
            Assert.Equal(DeviceMode.ROM, other.Mode);
            Pass("Send_All_To_Program_Mode");
            Pass("Erase_Data_Flash");
            Pass("Send_Any_Device_To_ROM2 address_to_include_or_exclude=\"+ 88\"");
            Assert.Equal(DeviceMode.Program, other.Mode);
            Pass("Firmware_Download_via_Rom File_Name=" + Firmware("6.1.2") + " Data_Flash_Option=Partial Data_Flash_Option_Begin_Page=2 Data_Flash_Option_Final_Page=5");
            Assert.Equal(new[] { 2, 3, 4, 5 }, Enumerable.Range(0, 64).Where(i => device.Data_Flash_Pages[i]));
            Assert.Equal("6.1.2", device.Firmware.Version.ToString());
            Assert.Equal(RunStatus.Result.Aborted, Run("Firmware_Update FileLocation=" + Firmware("6.0.0") + " Version_Number=6.0.0").End_Result);
            Assert.Equal(RunStatus.Result.Aborted, Run("Firmware_Update FileLocation=" + Firmware("6.1.2") + " Condition_For_Flash=DeviceVersionDiffers Version_Number=6.1.2").End_Result);
            Pass("Firmware_Update FileLocation=" + Firmware("6.0.0") + " Condition_For_Flash=AllowAlways");
            Assert.Equal("6.0.0", device.Firmware.Version.ToString());
            Assert.Equal(DeviceMode.Program, device.Mode);
            var ucd9111 = SimulatedBus.Attach(PartID.UCD9111, 91);
            Pass("Send_Any_Device_To_ROM2 part_id=UCD9240 address_to_include_or_exclude=\"- 88\"");
            Assert.Equal(DeviceMode.ROM, other.Mode);
            Assert.Equal(DeviceMode.Program, ucd9111.Mode);
        }

        [Theory]
        [InlineData(1)]
        [InlineData(2)]
        public void Raw_bus_and_i2c_tasks_read_back_through_the_adapter(int adapter)
        {
            Adapter(adapter);
            Pass("Write_Word_General cmd_byte=0x22 hex_data=0x1234 address=0x30");
            Pass("Read_Word_General cmd_byte=0x22 expected_hex_value=0x3412 address=0x30");
            Pass("Write_Block cmd_byte=0x99 hex_data=0x0102030405");
            Pass("Read_Block cmd_byte=0x99 expected_hex_value=0x0102030405 program_mode=true");
            Pass("Write_I2C_General cmd_byte=0x10 hex_data=0xA1B2C3 address=0x50");
            Assert.Equal(RunStatus.Result.Fail, Run("Read_I2C_General cmd_byte=0x10 number_of_bytes=3 expected_hex_value=0xA1B2C4 address=0x50").End_Result);
            Pass("Write_Byte cmd_byte=0x21 data=0x34");
            var wrong = Run("Read_Byte_General cmd_byte=0x21 expected_value=0x35 address=88");
            Assert.Equal(RunStatus.Result.Fail, wrong.End_Result);
            Assert.Contains("0x34 does not equal", wrong.Message);
            Assert.Equal(RunStatus.Result.Fail, Run("Read_Byte cmd_byte=0x21 expected_value=0x34 program_mode=false").End_Result);
            Pass("Set_Control level=High");
            Assert.Equal(LogicLevel.High, SMBusAdapter.Adapter.Get_Control().Level);
            Pass("Send_ENABLE_ROM_Command pmbus_address=88");
            if (adapter == 1) // the device answers on the SAA adapter's bus; the reserved addresses NACK
            {
                Assert.Equal(DeviceMode.ROM, device.Mode);
                Assert.Equal(RunStatus.Result.Fail, Run("Send_ENABLE_ROM_Command pmbus_address=0 max_num_attempts=2").End_Result);
            }
        }

        [Fact]
        public void Prirovex_dual_adapter_flash_and_typed_serial()
        {
            var second = SimulatedBus.Attach(PartID.UCD9240, 89);
            Adapter(1);
            Pass("Send_Any_Device_To_ROM2 address_to_include_or_exclude=\"- 0\"");
            var unstrapped = Run("Dual_SAA_Adapter File_Name=" + Firmware("6.1.2") + " File_Name2=" + Firmware("7.0.0"));
            Assert.Contains("control pin 5 high", unstrapped.Message);
            Adapter(1, 0x10);
            Pass("Dual_SAA_Adapter File_Name=" + Firmware("6.1.2") + " File_Name2=" + Firmware("7.0.0"));
            Assert.Equal(new[] { "7.0.0", "6.1.2" }, new[] { device, second }.Select(d => d.Firmware.Version.ToString()).OrderByDescending(v => v));
            Answers("12345", "ABCD");
            Pass("Set_Serial_Number2 length=4");
            Assert.Equal("ABCD", Plugin.Serial_Number);
        }

        [Fact]
        public void Ucd9240_load_tests_instrumented_typed_and_without_instruments()
        {
            Assert.Contains("No DC load", Run("UCD9240_Test_All_Rails_DCLOAD duration_of_test_ms=0").Message);
            Answers("", "", "0.4", "0.4", "", "");
            Pass("UCD9240_Test_Rail_DCLOAD rail_num=2 current_A=8 instrumented=false num_of_pmbus_reads=1 num_of_meter_reads=2");
            Bench();
            var uncalibrated = Run("UCD9240_Test_Rail_DCLOAD rail_num=2 current_A=8 num_of_pmbus_reads=1 num_of_meter_reads=1");
            Assert.Contains("has failed the current load test", uncalibrated.Message);
            Pass("UCD9240_Test_All_Rails_DCLOAD rail1_current_A=30 rail2_current_A=20 rail3_current_A=10 rail4_current_A=5 duration_of_test_ms=0");
            Pass("Validate_Iout_Device_Reading_Any rail_num=1 number_of_samples=2 sample_interval_ms=1 expected_iout_A=0.4");
            Assert.Equal(RunStatus.Result.Fail, Run("Validate_Iout_Device_Reading_All_Rails expected_iout_A=0 current_variation_A=0.3").End_Result);
        }

        [Fact]
        public void Ucd91xx_vout_calibration_reads_the_console_and_evm_tests_write_results()
        {
            device = Plugin.Device = SimulatedBus.Attach(PartID.UCD9111, 91);
            SimulatedBench.Connect(device);
            var console = System.Console.In;
            System.Console.SetIn(new StringReader("\n"));
            try
            {
                Answers(device.Simulation.Vout(0).ToString("R", System.Globalization.CultureInfo.InvariantCulture), "1.0", "1.0", "1.0");
                Pass("Calibrate_Vout91XX");
            }
            finally { System.Console.SetIn(console); }
            Assert.Equal(1.0, device.Simulation.Vout(0), 6);
            Assert.Equal(1.0, device.Commands.READ_VOUT(0).Immediate.Value, 3);
            Answers(Enumerable.Repeat("\n0", 30).ToArray());
            var evm = Run("UCD9111_Tests");
            Assert.Equal("test has failed: 3, 4, 6", evm.Message);
            string html = File.ReadAllText(Path.Combine(dir, "Test_Results.html"));
            Assert.Contains("<td>#7</td><td>Verify voltage calibration</td>", html);
        }

        [Fact]
        public void Discrete_operation_mode_is_undone_and_undo_needs_it_first()
        {
            Assert.Equal(RunStatus.Result.Fail, Run("Undo_Configure_Discrete_Operation_Mode").End_Result);
            device.Commands.ON_OFF_CONFIG(1).Write_Force(0x16);
            device.Control_Line = false;
            Assert.False(device.Is_Configured_To_Regulate(1));
            Pass("Configure_Discrete_Operation_Mode");
            Assert.True(device.Is_Configured_To_Regulate(1));
            Pass("Undo_Configure_Discrete_Operation_Mode");
            Assert.Equal((byte)0x16, device.Commands.ON_OFF_CONFIG(1).Latest);
        }

        [Fact]
        public void Script_stops_at_a_failure_and_still_runs_cleanup()
        {
            var results = script.Run_Script(new[] { "Shutdown_Instrumentation", "# comment", "Validate_Vout_Device_Reading_Any rail_num=9", "Stop_Conversion sleep_msecs=0" });
            Assert.Equal(new[] { "Validate_Vout_Device_Reading_Any", "Shutdown_Instrumentation" }, results.Select(r => r.Task));
            Assert.Equal(RunStatus.Result.Fail, results[0].Status.End_Result);
        }
    }
}
