// Stands in for the power stage, sensors and fans around a PMBus controller (what a real device
// measures): each rail's true output voltage and the readings the device reports, from its
// configuration and the part-to-part errors of its sensing, so calibration has real errors to
// remove. The load current, input voltage and ambient temperature come from the bench the host
// connects (the hooks); with nothing connected there is no load, 12 V in and 25 °C.
using System;
using System.Linq;
using CALTERIX.PMBus.Parts.UCD91XX.Commands;
using CALTERIX.PMBus.Standard.Commands;

namespace CALTERIX.PMBus
{
    public class SimulatedHardware
    {
        private readonly PMBusDevice device;

        /// <summary>Current the load draws from a rail (page index), in A.</summary>
        public Func<int, double> Load_Current_A = page => 0;
        public Func<double> Input_Voltage_V = () => 12;
        public Func<double> Ambient_Temperature_C = () => 25;

        /// <summary>The true divider ratios and sensor errors of this unit, per page.</summary>
        public double[] True_Scale_Loop, True_Scale_Monitor, True_Iout_Gain;
        public double Vout_Offset_Error_V = 0.01, Monitor_Offset_Error_V = -0.005, Iout_Offset_Error_A = 0.2, Temperature_Error_C = 3;
        public double True_Vin_Scale = 0.103;
        public double Max_Fan_Speed_RPM = 9000;

        public SimulatedHardware(PMBusDevice device)
        {
            this.device = device;
            int n = device.Num_Outputs;
            True_Scale_Loop = Enumerable.Range(0, n).Select(p => Default(CommandID.VOUT_SCALE_LOOP, p) * 1.02).ToArray();
            True_Scale_Monitor = Enumerable.Range(0, n).Select(p => Default(CommandID.VOUT_SCALE_MONITOR, p) * 0.99).ToArray();
            True_Iout_Gain = Enumerable.Range(0, n).Select(p => 2.1).ToArray();
        }

        private double Default(CommandID id, int page)
        {
            return device.Commands.Has_Command(id) ? device.Number(id, page) : 1.0;
        }

        private double Configured(CommandID id, int page, double absent, int phase = 0)
        {
            return device.Commands.Has_Command(id) ? device.Number(id, page, phase) : absent;
        }

        /// <summary>The rail's true output: the loop regulates the command through its configured divider against the true one.</summary>
        public double Vout(int page)
        {
            if (!device.Is_Configured_To_Regulate(page)) return 0;
            double command = device.Number(CommandID.VOUT_COMMAND, page);
            return command * Configured(CommandID.VOUT_SCALE_LOOP, page, 1) / (device.Commands.Has_Command(CommandID.VOUT_SCALE_LOOP) ? True_Scale_Loop[page] : 1.02)
                   + Vout_Offset_Error_V + Configured(CommandID.VOUT_CAL_OFFSET, page, 0) + Configured(CommandID.VOUT_TRIM, page, 0);
        }

        public double Reported_Vout(int page)
        {
            return Vout(page) * True_Scale_Monitor[page] / Configured(CommandID.VOUT_SCALE_MONITOR, page, True_Scale_Monitor[page])
                   + Monitor_Offset_Error_V + Configured(CommandID.VOUT_CAL_MONITOR, page, 0);
        }

        public double Load_Current(int page) { return device.Is_Configured_To_Regulate(page) ? Load_Current_A(page) : 0; }

        /// <summary>Current sensed in one phase (the load shares among the enabled phases), or in all phases for phase 255.</summary>
        public double Reported_Iout(int page, int phase)
        {
            if (phase == Commands.DeviceCommands.ALL_PHASES)
                return Enumerable.Range(0, device.Pages[page].Num_Phases).Sum(f => Reported_Iout(page, f));
            if (!device.Is_Phase_Enabled(page, phase)) return 0;
            double phase_current = Load_Current(page) / device.Num_Enabled_Phases(page);
            double gain = Configured(CommandID.IOUT_CAL_GAIN, page, True_Iout_Gain[page], phase), offset = Configured(CommandID.IOUT_CAL_OFFSET, page, 0, phase);
            // UCD91XX parts add the offset to the sensed signal before the gain; the others add it to the reading.
            if (device.Part.Is_UCD91XX) return (phase_current * True_Iout_Gain[page] + Iout_Offset_Error_A + offset) / gain;
            return phase_current * True_Iout_Gain[page] / gain + Iout_Offset_Error_A + offset;
        }

        public double Reported_Temperature_2(int page, int phase)
        {
            if (phase == Commands.DeviceCommands.ALL_PHASES)
                return Enumerable.Range(0, device.Pages[page].Num_Phases).Average(f => Reported_Temperature_2(page, f));
            return Ambient_Temperature_C() + Temperature_Error_C + Configured(CommandID.TEMPERATURE_CAL_OFFSET, page, 0, phase);
        }

        public double Reported_Temperature_1()
        {
            var cal = (UCD91XXRemoteTemperatureCalibration)device.Read_Value(CommandID.REMOTE_TEMP_CAL, 0, 0, false);
            return (Ambient_Temperature_C() + Temperature_Error_C) * cal.Gain + cal.Offset;
        }

        public double Reported_Vin()
        {
            return Input_Voltage_V() * True_Vin_Scale / Configured(CommandID.VIN_SCALE, 0, True_Vin_Scale);
        }

        /// <summary>An installed fan turns at its duty cycle of full speed.</summary>
        public double Fan_Speed_RPM(int fan)
        {
            var config = (FansConfig)device.Read_Value(CommandID.FAN_CONFIG_1_2, 0, 0, false);
            if (!config[fan].Installed) return 0;
            return device.Number(fan == 0 ? CommandID.FAN_COMMAND_1 : CommandID.FAN_COMMAND_2, 0) / 100 * Max_Fan_Speed_RPM;
        }
    }
}
