#region using directives

using System.Threading;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

#endregion using directives

namespace CALTERIX.Factory.Instrumentation.Loads
{
    /// <summary>
    /// Support for the Chroma 6360 series DC Loads.
    /// </summary>
    public class Chroma6360X : Load
    {
        private string voltageRange = ChromaLoad.CHROMA_LOW_OR_LEVEL;

        [Equipment(EquipmentAttribute.EquipmentType.DCLoad, "1.0.0", null)]
        public Chroma6360X()
        {
        }

        /// <summary>
        /// Channel is selected before every query so the reading comes from this load's channel.
        /// The range last set by Configure_Load_Voltage is then resent, or low if none was set.
        /// </summary>
        public override double Measure_Voltage()
        {
            //    :/CHAN 1 (Channel selection)
            //    :/CONF:VOLT:RANG L (Load in leve(voltage low range))
            //    :/MEAS:VOLT? (Starts DVM input and read Voltage value)
            //!    :/CONF:VOLT:RANG H (Load to high level(voltage high range))
            //?    :/CONF:VOLT:LATC

            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + ChromaLoad.CHROMA_RANGE + " " + voltageRange);
            GPIBVISA_Device.Write(SCPI.MEASURE + ":" + SCPI.VOLTAGE + "?");
            // double.Parse uses the current culture and throws if the reply is empty or not
            // numeric. No exception is caught here.
            return double.Parse(GPIBVISA_Device.ReadString());
        }

        /// <summary>
        /// Unlike Measure_Voltage, this does not resend the voltage range. It reads the current
        /// from the channel selected just before.
        /// </summary>
        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.CURR + SCPI.QUESTION);
            var current = double.Parse(GPIBVISA_Device.ReadString());
            Plugin.Log_Instrumentation("Measured current: " + current);
            return current;
        }

        /// <summary>
        /// Each call reselects the channel first, because the instrument applies LOAD to whichever
        /// channel was last selected.
        /// </summary>
        public override void Activate_Load()
        {
            //    :/CHAN 1 (Channel selection)
            //    :/LOAD ON (Load input on)

            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.ON);

            // Only activation is logged; Deactivate_Load writes nothing to the log.
            Plugin.Log_Instrumentation("Load on channel: " + Channel + " has been activated.");
        }

        public override void Deactivate_Load()
        {
            //    :/CHAN 1 (Channel selection)
            //    :/LOAD OFF (Load input off)
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.OFF);
        }

        /// <summary>
        /// level_low picks which of the two static levels is written: L1 when true, L2 when false.
        /// No channel or mode is sent here, so the value goes to whatever channel and mode were
        /// last set.
        /// </summary>
        public override void Set_Load_Current(bool level_low, double current)
        {
            //    :/CURR:STAT:L1 {value} (Load CCL(Low level) current setting)
            if (level_low)
                GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON +
                                      ChromaLoad.CHROMA_LOW_OR_LEVEL + "1 " + current);
            else
                GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON +
                                      ChromaLoad.CHROMA_LOW_OR_LEVEL + "2 " + current);
            Plugin.Log_Instrumentation("Set load current to: " + current);
            // Ramp time.
            Plugin.Log_Instrumentation("Sleeping for 1000 ms to allow for load to ramp to new setpoint.");
            // Blocks the calling thread for a fixed 1000 ms on every call, whatever size of step
            // is requested.
            Thread.Sleep(1000);
        }

        /// <summary>
        /// Programs both constant-current modes with the same two levels. The CCL block runs first
        /// and the CCH block second, so the load is left in CCH mode when this returns.
        /// </summary>
        public override void Configure_Load(double CCLow, double CCHigh, double rise_time, double fall_time)
        {
            //Table F.5 Load PSU Configuration
            var CCL_Low = CCLow;
            var CCL_High = CCHigh;
            var CCL_Rise_Time = rise_time;
            var CCL_Fall_Time = fall_time;

            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            // With these arguments this writes a MODE command before the CCL block's levels.
            Set_Load_Current_Mode(true, false);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL + "2 " + CCL_High);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL + "1 " + CCL_Low);
            // In the CCL block, rise and fall times are sent divided by 10; in the CCH block they
            // are sent unchanged. For example, rise_time 2 is sent as 0.2 here and as 2 further
            // down.
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_RISE + " " + CCL_Rise_Time / 10);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_FALL + " " + CCL_Fall_Time / 10);

            var CCH_Low = CCLow;
            var CCH_High = CCHigh;
            var CCH_Rise_Time = rise_time;
            var CCH_Fall_Time = fall_time;

            // Mode is switched before the level writes, because STAT levels apply to the mode that
            // is currently active.
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_MODE + " " + ChromaLoad.CHROMA_CCH);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL + "2 " + CCH_High);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL + "1 " + CCH_Low);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_RISE + " " + CCH_Rise_Time);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_FALL + " " + CCH_Fall_Time);
        }

        /// <summary>
        /// Sends the voltage threshold, the range and the latch setting in that order, all after
        /// selecting the channel.
        /// </summary>
        public override void Configure_Load_Voltage(double voltage_on, bool voltage_range_high, bool voltage_latch_on)
        //SCPI format to Chroma 6310 Array Supported DC Electronic Loads
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + SCPI.ON + " " + voltage_on);

            // Low range is sent as "L", the same token that Configure_Load and Set_Load_Current
            // use for the level prefix.
            var range = voltage_range_high ? ChromaLoad.CHROMA_HIGH : ChromaLoad.CHROMA_LOW_OR_LEVEL;
            voltageRange = range;
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + ChromaLoad.CHROMA_RANGE + " " + range);

            var latch = voltage_latch_on ? SCPI.ON : SCPI.OFF;
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + ChromaLoad.CHROMA_LATCH + " " + latch);
        }

        /// <summary>
        /// When dynamic is true, nothing is written in either branch. The load keeps its previous
        /// mode.
        /// </summary>
        public override void Set_Load_Current_Mode(bool low, bool dynamic)
        {
            //    :MODE CCH (CCH mode operation)
            //    :MODE CCL (CCL mode operation)

            if (low)
            {
                if (!dynamic)
                {
                    GPIBVISA_Device.Write(ChromaLoad.CHROMA_MODE + " " + ChromaLoad.CHROMA_CCL);
                }
            }
            else
            {
                if (!dynamic)
                {
                    GPIBVISA_Device.Write(ChromaLoad.CHROMA_MODE + " " + ChromaLoad.CHROMA_CCH);
                }
            }
        }
    }
}
