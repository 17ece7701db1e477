using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using System.IO;
using CALTERIX.Factory.Core;
using static CALTERIX.Factory.Core.PluginTypes;
using CALTERIX.Factory.Core.ResultDataTypes;
using CALTERIX.Factory.Core.ScriptingSupport.FactoryScript;
using CALTERIX.Factory.Core.ScriptingSupport.TaskLibraries;
using CALTERIX.PMBus;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.CommandSets.TI.PowerConverters.UCD91XX;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.PMBus.ParameterControl.Base;
using CALTERIX.PMBus.Standard.Commands;
namespace CALTERIX.Factory.TaskLibrary
{		
	public class UCD9111
	{
	   
		/// <summary>
		/// All UCD9111 tests use the plugin's current device.
		/// </summary>
		public static PMBusDevice Current_Factory_Device
		{
			get { return Plugin.Device; }
		}
		public static RunStatus Calibrate_Vout91XX([DefaultValue(1)]double Vout_Setting_V,[DefaultValue(10)] double Trim_Range_Percent, [DefaultValue(10)]double Scale_Range_Percent, [DefaultValue(0.5)]double Trim_Tolerance_Percent, [DefaultValue(0.5)]double Scale_Tolerance_Percent)
		{
			return UCD9XXX.UCD91XX_Calibrate_Vout(Current_Factory_Device, Vout_Setting_V, Trim_Range_Percent, Scale_Range_Percent, Trim_Tolerance_Percent, Scale_Tolerance_Percent);
		}
		/// <summary>
		/// Per-thread static flag. Each test may only clear it; UCD9111_Tests sets it true at the
		/// start. Each thread running tests has its own copy of this flag.
		/// </summary>
		[ThreadStatic]
		public static bool Tests_Passed = true;
		/// <summary>
		/// Runs tests 1 to 7 in order and writes one HTML table row per result to Test_Results.html
		/// under the UUT's location. It returns Pass, or throws listing the failed test numbers.
		/// </summary>
		[Obsolete("No need for this anymore")]
		public static RunStatus UCD9111_Tests()
		{
			// so we start assuming that the tests did pass.
			
			Tests_Passed = true;

			// We will send output to stand alone iut file.
			Plugin.Test_File_Name = "Test_Results.html";

			// We will output to a location within the folder specific to this UUT, so each thread has its own save area:

			string test_file_location = Plugin.Test_File_Location;

			// We should delete any previous file.
			File.Create(test_file_location).Close();

			// Write html header in the file that is <table border=1><tr><th>Test No.</th><th>Test Name</th><th>Test conditions</th><th>Lower limit</th><th>Upper limit</th><th>Value</th><th>Result</th></tr>
			write_to_test_results("<table border=1><tr><th>Test No.</th><th>Test Name</th><th>Test conditions</th><th>Lower limit</th><th>Upper limit</th><th>Value</th><th>Result</th></tr>", test_file_location);

			// Run tests 1-7.
			test_no1(test_file_location);
			// The order matters: test 1 starts conversion, and test 5 expects the short left in
			// place by test 4.
			test_no2(test_file_location);
			test_no3(test_file_location);
			test_no4(test_file_location);
			test_no5(test_file_location);
			test_no6(test_file_location);
			test_no7(test_file_location);

			if (Tests_Passed)
			{
				return new RunStatus(RunStatus.Result.Pass);
			}
			else 
			{
				// Create a failure message by concatenating the test cases that failed.
				string message = string.Empty;
				// Builds a comma-separated list such as "2, 6". Failures recorded in
				// Plugin.Test_Cases_Failed before this run appear in the list too.
				foreach (string case_failed in Plugin.Test_Cases_Failed) {
					if (message.Equals(string.Empty))
					{
						message = case_failed;
					}
					else
					{
						message = message + ", " + case_failed;
					}
				}
				throw new FactoryScriptErrorException("test has failed: " + message);
			}
		}

		/// <summary>
		/// Checks Vout read over PMBus against 1 V ±10 mV in a single attempt with no prompt to the
		/// operator.
		/// </summary>
		private static void test_no7(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			int test_number = 7;
			string test_name = "Verify voltage calibration";
			List<string> instructions = new List<string>();
			instructions.Clear();
			instructions.Add("Set input voltage to 12 V.");
			instructions.Add("Set load current to 15 A.");
			instructions.Add("Vout is read through PMBus");
			double lower_limit = 0.990;
			double upper_limit = 1.010;
			string unit = "V";
			bool test_result = false;
			double read = Current_Factory_Device.Commands.READ_VOUT().Immediate.Value;
			Plugin.Log("Vout value is: " + read);
			// Both limits are inclusive.
			test_result = (lower_limit <= read) && (read <= upper_limit);
			if (!test_result)
			{
				Tests_Passed = false;
			}

			write_to_test_results(test_log_format(test_number, test_name, instructions, lower_limit, upper_limit, read, unit, test_result), file_path);
		}
		private static void test_no6(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			int number_of_attempts = 2;
			bool test_passed = false;
			// Up to two attempts; the loop stops once a read passes, and a row is written only for
			// the passing attempt or the last failed one.
			for (int i = 0; i < number_of_attempts; i++)
			{
				if (test_passed)
				{
					break;
				}
				int test_number = 6;
				string test_name = "Verify current calibration";
				List<string> instructions = new List<string>();
				instructions.Clear();
				instructions.Add("Set input voltage to 12 V.");
				instructions.Add("Set load current to 15 A.");
				instructions.Add("Press OK when finished.");
				double lower_limit = 14.6;
				double upper_limit = 15.4;
				string unit = "A";
				// The operator sets the conditions and confirms. Cancel aborts the whole test run.
				if (Plugin.Message("Test No: " + test_number + " " + test_name, UCD9111_Bullet_List_For_List_Of_Strings(instructions, true) + "\n\nExpected limits - lower: " + lower_limit + unit + " upper: " + upper_limit + unit, MessageBoxType.OK_Cancel, MessageBoxIconType.Question).Cancelled)
				{
					// if the user hits cancel then we cancel the test.
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_number);
				}
				// Iout is read over PMBus, not entered by hand, and is expected within 15 A ±0.4
				// A.
				double read = Current_Factory_Device.Commands.READ_IOUT().Immediate.Value;
				Plugin.Log("Iout value is: " + read);
				test_passed = (lower_limit <= read) && (read <= upper_limit);
				if (!test_passed)
				{
					// Attempts remaining after this one: on the first of two attempts this is 1,
					// so the operator is told; on the last attempt it is 0 and there is no prompt.
					int number_retries_left = number_of_attempts - 1 - i;
					if (number_retries_left > 0)
					{
						Plugin.Message("Test failed.", "This test just failed.  We will re-attempt this test " + number_retries_left + " more time(s), unless it passes.", MessageBoxType.OK, MessageBoxIconType.Asterisk);
					}
				}
				// write out to files when: 
				// test passes.
				// test fails and no more attempts are left.
				if (test_passed || (i == number_of_attempts - 1))
				{
					if (!test_passed)
					{
						Tests_Passed = false;
					}
					write_to_test_results(test_log_format(test_number, test_name, instructions, lower_limit, upper_limit, read, unit, test_passed), file_path);
				}
			}
		}
		/// <summary>
		/// Recovery after the short from test 4: clears the fault, restarts conversion and expects
		/// Vout back at 1 V ±10 mV.
		/// </summary>
		private static void test_no5(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			int number_of_attempts = 2;
			bool test_passed = false;
			for (int i = 0; i < number_of_attempts; i++)
			{
				if (test_passed)
				{
					break;
				}
				int test_number = 5;
				string test_name = "Restart output";
				List<string> instructions = new List<string>();
				instructions.Clear();
				instructions.Add("Remove short circuit between output connectors.");
				instructions.Add("Press OK when finished.");
				double lower_limit = 0.99;
				double upper_limit = 1.01;
				string unit = "V";
				if (Plugin.Message("Test No: " + test_number + " " + test_name, UCD9111_Bullet_List_For_List_Of_Strings(instructions, true) + "\n\nExpected limits - lower: " + lower_limit + unit + " upper: " + upper_limit + unit, MessageBoxType.OK_Cancel, MessageBoxIconType.Question).Cancelled)
				{
					// if the user hits cancel then we cancel the test.
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_number);
				}

				// if there is a OC fault condition it will remain till we clear it.
				UCD9XXX.UCD9XXX_Clear_Faults(Current_Factory_Device);
				Plugin.Log("Cleared faults/Logged Faults after short circuit was removed.");
				Plugin.Log(Current_Factory_Device.Status_Register_Summary(true));
				// We stop output and bring it back before reading.
				UCD9XXX.UCD9XXX_Stop_Conversion();
				// Conversion is stopped and then started again so Vout is read from a fresh start.
				UCD9XXX.UCD9XXX_start_conversion(Current_Factory_Device, 0);
				Plugin.Log("Started conversion on device.");
				Plugin.Log("Waited 2000ms to read vout accurately.");
				double read = Current_Factory_Device.Commands.READ_VOUT().Immediate.Value;
				Plugin.Log("Vout value is: " + read);
				if ((lower_limit <= read) && (read <= upper_limit))
				{
					test_passed = true;
				}
				else
				{
					test_passed = false;
				}
				// if the test did not pass then we give a prompt and continue iterating.
				if (!test_passed)
				{
					int number_retries_left = number_of_attempts - 1 - i;
					if (number_retries_left > 0)
					{
						Plugin.Message("Test failed.", "This test just failed.  We will re-attempt this test " + number_retries_left + " more time(s), unless it passes.", MessageBoxType.OK, MessageBoxIconType.Asterisk);
					}
				}
				// write out to files when: 
				// test passes.
				// test fails and no more attempts are left.
				if (test_passed || (i == number_of_attempts - 1))
				{
					if (!test_passed)
					{
						Tests_Passed = false;
					}
					write_to_test_results(test_log_format(test_number, test_name, instructions, lower_limit, upper_limit, read, unit, test_passed), file_path);
				}
			}
		}
		/// <summary>
		/// Writes two rows under test number 4: the output voltage entered by the operator at ±50
		/// mV, then the OC fault flag, which must be set to pass.
		/// </summary>
		private static void test_no4(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			int test_number = 4;
			string test_name = "Short circuit test";
			string test_case = "Vin =12V, Vset =1V, Iout =5A";
			List<string> instructions = new List<string>();
			instructions.Clear();
			instructions.Add("Set input voltage to 12 V.");
			instructions.Add("Set load current to 1 A.");
			instructions.Add("Short output on the output connectors.");
			instructions.Add("Measure and enter output voltage.");
			instructions.Add("Press OK when finished.");
			Plugin.Log("Expected: Output should be off(within limits) and OC fault triggered(red light). ");
			double lower_limit = -0.050;
			double upper_limit = 0.050;
			string unit = "V";
			// The fault flag is read only after the operator has entered the shorted output
			// reading.
			write_to_test_results(UCD9111_Test_Case_Check_Limits(test_number, test_name, test_case, instructions, lower_limit, upper_limit, unit), file_path);
			Boolean read = Current_Factory_Device.Commands.STATUS_IOUT().Immediate[StatusIout.ID.IOUT_OC_FAULT];
			Plugin.Log("OC_Fault is:" + (read ? "On" : "Off"));
			test_name = "Short circuit fault flag verification";
			// The limits are NaN and the value is a text, so the row shows "NaN" limits and an
			// empty unit.
			write_to_test_results(test_log_format(test_number, test_name, instructions, double.NaN, double.NaN, "OC_Fault is:" + (read ? "On" : "Off"), "", read), file_path);
			
			if (!read) 
			{
				Tests_Passed = false;
			}
		}
		/// <summary>
		/// Input voltage read over PMBus must be 12 V ±0.25 V.
		/// </summary>
		private static void test_no3(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			
			// initialize information read from the device and initialize boolean value to false.
			// number of times we will attempt this test if it fails.
			// go through all of the attempts or until we pass.
			// set up details for user
			// ask user to put necessary conditions in place.
			// check if cancel was pressed.

			//if test failed and numbers of attempts is above 1 output information and keep iterating.
			//if the test passed or we failed and this is the last attempt then we record the information in the 
			//summaries created, either pass or fail.
			int number_of_attempts = 2;
			bool test_passed = false;
			for (int i = 0; i < number_of_attempts; i++)
			{
				if (test_passed)
				{
					break;
				}
				int test_number = 3;
				string test_name = "Input voltage reading";
				List<string> instructions = new List<string>();
				instructions.Clear();
				instructions.Add("Set input voltage to 12 V.");
				instructions.Add("Set load current to 1 A.");
				instructions.Add("Press OK when finished.");
				double lower_limit = 11.750;
				double upper_limit = 12.250;
				string unit = "V";
				if (Plugin.Message("Test No: " + test_number + " " + test_name, UCD9111_Bullet_List_For_List_Of_Strings(instructions, true) + "\n\nExpected limits - lower: " + lower_limit + unit + " upper: " + upper_limit + unit, MessageBoxType.OK_Cancel, MessageBoxIconType.Question).Cancelled)
				{
					// if the user hits cancel then we cancel the test.
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_number);
				}
				double? read = Current_Factory_Device.Commands.READ_VIN().Immediate;
				// The read is nullable. A null compares false, so the attempt fails; on the last
				// attempt read.Value then throws.
				if ((lower_limit <= read) && (read <= upper_limit))
				{
					test_passed = true;
				}
				else
				{
					test_passed = false;
				}
				// if the test did not pass then we give a prompt and continue iterating.
				if (!test_passed)
				{
					int number_retries_left = number_of_attempts - 1 - i;
					if (number_retries_left > 0)
					{
						Plugin.Message("Test failed.", "This test just failed.  We will re-attempt this test " + number_retries_left + " more time(s), unless it passes.", MessageBoxType.OK, MessageBoxIconType.Asterisk);
					}
				}
				// write out to files when: 
				// test passes.
				// test fails and no more attempts are left.
				if (test_passed || (i == number_of_attempts - 1))
				{
					if (!test_passed)
					{
						Tests_Passed = false;
					}
					write_to_test_results(test_log_format(test_number, test_name, instructions, lower_limit, upper_limit, read.Value, unit, test_passed), file_path);
				}
			}
		}
		/// <summary>
		/// Load regulation is the change from 0 A to 20 A in Vout entered by the operator, in mV.
		/// For 1.002 V then 0.995 V, the change is -7 mV, which passes within ±10 mV.
		/// </summary>
		private static void test_no2(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			
			// number of times we will attempt this test if it fails.
			// go through all of the attempts or until we pass.
			int number_of_attempts = 2;
			bool test_passed = false;
			for (int i = 0; i < number_of_attempts; i++)
			{
				if (test_passed)
				{
					break;
				}
				int test_number = 2;
				string test_name = "Output regulation";
				double lower_limit = -10;
				double upper_limit = 10;
				string unit = "mV";
				List<string> instructions = new List<string>();
				instructions.Clear();
				instructions.Add("Set input voltage to 12 V.");
				instructions.Add("Set load current to 0 A.");
				instructions.Add("Measure and enter output voltage.");
				instructions.Add("Press OK when finished.");
				// first we get the no load output.
				Plugin.GetDoubleResult no_load_Vout = Plugin.Get_Double(UCD9111_Bullet_List_For_List_Of_Strings(instructions, true), "Test: " + test_number + ".a - " + test_name, "V");
				if (no_load_Vout.Cancelled)
				{
					// if the user hits cancel then we cancel the test.
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_number);
				}
				// then we get the full load output.
				instructions.Clear();
				instructions.Add("Set input voltage to 12 V.");
				instructions.Add("Set load current to 20 A.");
				instructions.Add("Measure and enter output voltage.");
				instructions.Add("Press OK when finished.");
				Plugin.GetDoubleResult full_load_Vout = Plugin.Get_Double(UCD9111_Bullet_List_For_List_Of_Strings(instructions, true), "Test: " + test_number + ".b - " + test_name, "V");
				if (full_load_Vout.Cancelled)
				{
					// if the user hits cancel then we cancel the test.
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_number);
				}
				// then we assess the situation.
				double voltage_change = (full_load_Vout.Value - no_load_Vout.Value)*1000;

				Plugin.Log("Change between voltage between 0A and 20A is: " + voltage_change + "mV");
				if ((lower_limit <= voltage_change) && (voltage_change <= upper_limit))
				{
					test_passed = true;
				}
				else {
					int number_retries_left = number_of_attempts - 1 - i;
					if (number_retries_left > 0){
						Plugin.Message("Test failed.", "This test just failed.  We will re-attempt this test " + number_retries_left + " more time(s), unless it passes.", MessageBoxType.OK, MessageBoxIconType.Asterisk);
					}
				}
				// finally we output the result.
				// write out to files when: 
				// test passes.
				// test fails and no more attempts are left.
				if (test_passed || (i == number_of_attempts - 1))
				{
					if (!test_passed)
					{
						Tests_Passed = false;
					}
					write_to_test_results(test_log_format(test_number, test_name, instructions, lower_limit, upper_limit, voltage_change, unit, test_passed), file_path);
				}
			}
		}
		/// <summary>
		/// Starts conversion and waits 1 s so the output is up before the operator measures
		/// peak-to-peak ripple within ±20 mV.
		/// </summary>
		private static void test_no1(string file_path)
		{
			// The conventions are as follows:
			// test_number = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.
			int test_number = 1;
			string test_name = "Output ripple";
			string test_case = string.Empty;
			List<string> instructions = new List<string>();
			instructions.Add("Set input voltage to 12 V.");
			instructions.Add("Set load current to 10 A.");
			instructions.Add("Use the probe to measure output peak to peak ripple at TP5, 20MHz Bandwidth, AC coupling.");
			instructions.Add("Enter measured value.");
			instructions.Add("Press OK when finished.");
			double lower_limit = -20;
			double upper_limit = 20;
			string unit = "mV";
			Current_Factory_Device.Start_Conversion();
			PMBusUtils.Pause(1000);
			write_to_test_results(UCD9111_Test_Case_Check_Limits(test_number, test_name, test_case, instructions, lower_limit, upper_limit, unit), file_path);
		}
		/// <summary>
		/// Opens and closes the file for each row, so rows written before an exception remain on
		/// disk.
		/// </summary>
		private static void write_to_test_results(string message, string file_name)
		{

			// We will append to the text from the test results html file we are creating
			StreamWriter w = File.AppendText(file_name);

			// Close out file.
			w.WriteLine(message);
			w.Close();

			// We will also log the files in the log
			Plugin.Log(message);

		}
		/// <summary>
		/// Asks the operator for a value up to twice and returns the row for the last value
		/// entered. A failure also clears Tests_Passed and records the test number.
		/// </summary>
		internal static string UCD9111_Test_Case_Check_Limits(int test_no, string test_name, string test_condition, List<string> test_instructions, double lower_limit, double upper_limit, string unit)
		{
			// The conventions are as follows:
			// test_no = number in loop devised by the user
			// test_case = string description of the test case.
			// instructions = List of strings of user instructions.
			// lower_limit = double that contains the expected result minus some error % this is the lower bound.
			// upper_limit = double that contains the expected result plus some error % this is the upper bound.
			// value =double that contains a parameter read device parameter or the value provided by user.
			// test_result = boolean that indicates whether the result fits between the upper and lower bounds.
			// unit - C#  string that contains the dimensions of the data being displayed.

			// number of times we will attempt this test if it fails.
			// go through all of the attempts or until we pass.
			int number_of_attempts = 2;
			Plugin.GetDoubleResult read = null;
			bool test_passed = false;
			for (int i = 0; i < number_of_attempts; i++)
			{
				if (test_passed)
				{
					break;
				}
				string title = "Test No: " + test_no + " " + test_name;
				read = Plugin.Get_Double("Test conditions:\n" + test_condition + "\n\n" + UCD9111_Bullet_List_For_List_Of_Strings(test_instructions, true) + "\n\nExpected limits - lower: " + lower_limit + unit + " upper: " + upper_limit + unit, title, unit);
				
				// if we cancel the task just break out of the task return status cancel.
				if (read.Cancelled) 
				{
					throw new FactoryScriptCancelledException("User clicked cancel on test number: " + test_no);
				}
				// check if result is within limits
				if ((lower_limit <= read.Value) && (read.Value <= upper_limit))
				{
					test_passed = true;
				}
				else
				{
					int number_retries_left = number_of_attempts - 1 - i;
					if (number_retries_left > 0)
					{
						Plugin.Message("Test failed.", "This test just failed.  We will re-attempt this test " + number_retries_left + " more time(s), unless it passes.", MessageBoxType.OK, MessageBoxIconType.Asterisk);
					}
				}
			}
			if (!test_passed) 
			{
				Tests_Passed = false;
			}
			// read is never null here, because the loop always runs at least once.
			return test_log_format(test_no, test_name, test_instructions, lower_limit, upper_limit, read.Value, unit, test_passed);
		}
		/// <summary>
		/// Builds one HTML table row. A failed result adds the test number to Test_Cases_Failed, so
		/// each call counts as one recorded result.
		/// </summary>
		internal static string test_log_format(int test_no, string test_name, List<string> test_instructions, double lower_limit, double upper_limit, object value, string unit, bool passed)
		{
			if (!passed)
			{
				Plugin.Test_Cases_Failed.Add(test_no.ToString());
			}
			// Newlines in the instruction text are not converted to HTML line breaks, so the
			// instructions appear on one line in the browser.
			return "<tr><td>#" + test_no + "</td><td>" + test_name + "</td><td>" + UCD9111_Bullet_List_For_List_Of_Strings(test_instructions, true) + "</td><td>" + lower_limit + " " + unit + "</td><td>" + upper_limit + " " + unit + "</td><td><b>" + value.ToString() + " " + unit + "</b></td><td>" + (passed ? "<font color='green'>Passed</font>" : "<font color='red'>Failed</font>") + "</td></tr>";
		}
		/// <summary>
		/// Numbers the items from 1, one per line. If there is no title and the list is empty, it
		/// returns null.
		/// </summary>
		internal static string UCD9111_Bullet_List_For_List_Of_Strings(List<string> list, bool show_title)
		{
			// We will transform the list into a numbered list.
			string s = null;
			if (show_title)
			{
				s = "Test instructions:\n";
			}
			for (int i = 0; i < list.Count; i++)
			{
				s = s + (i + 1) + ". " + list[i] + "\n";
			}
			return s;
		}
	}
}
