/*
 * Drives one channel of a Chroma 6310 DC load by writing text commands to GPIBVISA_Device; for
 * measurements it reads the reply back and parses it as a double. Most methods write CHAN with
 * Channel first, but Set_Load_Current and Set_Load_Current_Mode do not, so they act on whichever
 * channel the instrument last had selected. The only state is voltageRange, which
 * Configure_Load_Voltage writes and Measure_Voltage replays.
 */
using System.Threading;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;
using SCPI = CALTERIX.Factory.Instrumentation.Commands.SCPI;

namespace CALTERIX.Factory.Instrumentation.Loads
{
    /// <summary>
    /// Support for the Chroma 6310 series DC Loads.
    /// </summary>
    public class Chroma6310X : Load
    {
        /// <summary>
        /// Holds only L or H, since Configure_Load_Voltage is its sole writer and picks between
        /// those two constants.
        /// </summary>
        private string voltageRange = ChromaLoad.CHROMA_LOW_OR_LEVEL;

        [Equipment(EquipmentAttribute.EquipmentType.DCLoad, "1.0.1", "There was a bug affecting setting the channel in headless mode for this Load.")]
        public Chroma6310X()
        {
        }

        /// <summary>
        /// The channel is reselected before the query so the reply comes from this load's channel.
        /// The range last set by Configure_Load_Voltage is resent, or low if none was set.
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
            // double.Parse uses the current culture and throws FormatException if the reply is not
            // a number.
            return double.Parse(GPIBVISA_Device.ReadString());
        }

        /// <summary>
        /// Selects the channel, sends MEAS:CURR?, then parses and logs the reply; unlike
        /// Measure_Voltage, it sends no range command first.
        /// </summary>
        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.CURR + SCPI.QUESTION);
            var current = double.Parse(GPIBVISA_Device.ReadString());
            Plugin.Log_Instrumentation("Measured current: " + current);
            return current;
        }

        public override void Activate_Load()
        {
            //    :/CHAN 1 (Channel selection)
            //    :/LOAD ON (Load input on)

            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            // The word ON comes from SCPI, not the 1 used by the ARPS class, so the command is
            // LOAD ON.
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.ON);
            Plugin.Log_Instrumentation("Load on channel: " + Channel + " has been activated.");
        }

        public override void Deactivate_Load()
        {
            //    :/CHAN 1 (Channel selection)
            //    :/LOAD OFF (Load input off)
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            // Sends LOAD OFF to the channel just selected; unlike Activate_Load, nothing is
            // logged.
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.OFF);
        }

        /// <summary>
        /// Writes one static level: level_low true sends CURR:STAT:L1 and false sends L2, so false
        /// with 2.5 gives CURR:STAT:L2 2.5. No CHAN is written, so the target is the channel last
        /// selected.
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
            // Every call blocks the calling thread for a fixed 1000 ms, whatever the size of the
            // current step.
            Thread.Sleep(1000);
        }

        /// <summary>
        /// Writes the same values twice, first in CCL mode and then in CCH mode. Each pass sends L2
        /// (CCHigh) before L1 (CCLow), then rise and fall, and the load is left in CCH mode on
        /// return.
        /// </summary>
        public override void Configure_Load(double CCLow, double CCHigh, double rise_time, double fall_time)
        {
            //Table F.5 Load PSU Configuration
            var CCL_Low = CCLow;
            var CCL_High = CCHigh;
            var CCL_Rise_Time = rise_time;
            var CCL_Fall_Time = fall_time;

            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_MODE + " " + ChromaLoad.CHROMA_CCL);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL+"2 "+CCL_High);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL+"1 "+CCL_Low);
            // Rise and fall are divided by 10 only in this CCL pass: a rise_time of 50 is sent
            // here as 5 and in the CCH pass as 50.
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_RISE + " " + CCL_Rise_Time/10);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_FALL+ " " + CCL_Fall_Time/10);

            var CCH_Low = CCLow;
            var CCH_High = CCHigh;
            var CCH_Rise_Time = rise_time;
            var CCH_Fall_Time = fall_time;

            // Switches the mode for the second pass without writing CHAN again, relying on the
            // selection made at the start.
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_MODE + " " + ChromaLoad.CHROMA_CCH);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL+"2 "+CCH_High);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_LOW_OR_LEVEL+"1 "+CCH_Low);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_RISE + " " + CCH_Rise_Time);
            GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + ChromaLoad.CHROMA_FALL+ " " + CCH_Fall_Time);
        }

        /// <summary>
        /// For example, 12, true, false sends CONF:VOLT:ON 12, CONF:VOLT:RANG H and CONF:VOLT:LATC
        /// OFF, after selecting the channel.
        /// </summary>
        public override void Configure_Load_Voltage(double voltage_on, bool voltage_range_high, bool voltage_latch_on)
            //SCPI format to Chroma 6310 Array Supported DC Electronic Loads
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + SCPI.ON + " " + voltage_on);

            var range = voltage_range_high ? ChromaLoad.CHROMA_HIGH : ChromaLoad.CHROMA_LOW_OR_LEVEL;
            // Because the assignment comes before the write, the new range is kept even if the
            // write below throws.
            voltageRange = range;
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + ChromaLoad.CHROMA_RANGE + " " + range);

            var latch = voltage_latch_on ? SCPI.ON : SCPI.OFF;
            GPIBVISA_Device.Write(SCPI.CONFIGURE + SCPI.COLON + SCPI.VOLTAGE + SCPI.COLON + ChromaLoad.CHROMA_LATCH + " " + latch);
        }

        /// <summary>
        /// Only the non-dynamic cases write anything: low selects MODE CCL, otherwise MODE CCH, and
        /// with dynamic true nothing is sent. No CHAN is written, so the mode applies to the
        /// channel last selected.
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
