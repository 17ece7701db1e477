/*
 * Trims a converter's output voltage over PMBus in one correction pass. It clears VOUT_TRIM,
 * starts conversion and waits for the rail to rise. It then measures the output from an instrument
 * or an operator entry and writes target minus measured into VOUT_TRIM. A second measurement gives
 * the percent error. The task passes if that error is within percent_pass, and otherwise throws.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.ScriptingSupport.FactoryScript;
using static CALTERIX.Factory.Core.PluginTypes;
using CALTERIX.PMBus;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.CommandSets.TI.PowerConverters.STP40XXX;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.SAA;


namespace CALTERIX.Factory.TaskLibrary
{
    public class TPS40XXX
    {
        

		
		[TaskAttribute(TaskAttribute.TaskType.Misc,"1.0.0","Task to calibrate vout for TPS40420 device")]
		public static RunStatus TPS4042X_Calibrate_Vout(
			  [DefaultValue(200)] int ton_rise_pad_time_ms
			, [DefaultValue(false)] bool instrumented
			, double target_output_voltage_V
			, [DefaultValue(5)] double percent_pass)
		{
			Plugin.Log("First start by clearing out vout_trim by setting it to 0.0");
			// Zeroing the trim first makes the first reading untrimmed, so the difference written
			// later is the whole correction needed.
			Plugin.Device.Commands.VOUT_TRIM().Write_Force(0.0);
			Plugin.Device.Start_Conversion();
			Plugin.Log("Allowing rail to rise to output voltage by waiting TON_RISE + the pad time(" + ton_rise_pad_time_ms + " ms) inputted in the task.");			
			// The wait is the latest TON_RISE value plus the pad, truncated to int. For example,
			// TON_RISE 5 and a pad of 200 gives a 205 ms pause.
			PMBusUtils.Pause((int)(Plugin.Device.Commands.TON_RISE().Latest.Value+ton_rise_pad_time_ms));
			
		
			// When instrumented is false, the dialog asks the operator to type the measured value
			// in volts.
			double measured_Vout = Plugin.Instruments.Measure_Output_Voltage(0, instrumented, new NonInstrumentedGetDoubleDialog("Enter measured output voltage","Output voltage measurement ...","V"));
			Plugin.Log("We will now compare the measured value to the target output voltage of: "+target_output_voltage_V + " V");
			double difference_V = target_output_voltage_V-measured_Vout;
			double percent_diff = 0.0;
			Plugin.Log("writing difference (target-measurement= " +  difference_V +" V) to Vout_Trim");
			// The full error replaces the trim rather than adding to it, which is valid only
			// because the trim was zeroed. For example, a target of 1.2 V and a reading of 1.18 V
			// writes 0.02.
			Plugin.Device.Commands.VOUT_TRIM().Write_Force(difference_V);
			measured_Vout = Plugin.Instruments.Measure_Output_Voltage(0, instrumented, new NonInstrumentedGetDoubleDialog("Enter measured output voltage", "Output voltage measurement ...", "V"));
			difference_V = target_output_voltage_V - measured_Vout;
			Plugin.Log("target: "+target_output_voltage_V+" V, measured: "+measured_Vout + " V, Difference = "+difference_V + " V.");
			// The error is relative to the target. For example, a target of 1.2 V and a reading of
			// 1.194 V gives 0.5%. A zero target yields Infinity or NaN, and both fail the check
			// below.
			percent_diff = (difference_V/target_output_voltage_V)*100;
			Plugin.Log("Percent difference (target-measured)/target x 100 = " + percent_diff + " %");
			string summary = string.Empty;
			// Abs treats overshoot and undershoot alike, and an error exactly equal to
			// percent_pass passes.
			if (Math.Abs(percent_diff) <= percent_pass)
			{
				summary = "The percent difference of: " + percent_diff +"% is within the percent pass tolerance of: " + percent_pass +"%";
				Plugin.Log_Summary(summary);
			}
			else
			{
				// Failure is thrown, not returned, and the last trim value stays written to the
				// device.
				throw new FactoryScriptErrorException("The percent difference of: " + percent_diff + "% is larger than the percent pass tolerance of: " + percent_pass + "%");
			}
			return new RunStatus(RunStatus.Result.Pass, summary);
		} 

    }
}
