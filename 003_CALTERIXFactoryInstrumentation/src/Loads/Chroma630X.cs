/*
 * Drives one channel of a multi-channel electronic load over a GPIB/VISA connection. It writes
 * text commands and, for measurements, reads one reply string and parses it as a double. Most
 * methods first write a channel select built from the inherited Channel value, so the call acts on
 * that channel regardless of which channel was selected before. Set_Load_Current, Set_Rise_Time,
 * Set_Fall_Time and Set_Load_Current_Mode write no channel select, so they act on whatever channel
 * the device currently has selected. Static current levels A and B are written by Configure_Load
 * and Set_Load_Current, and the mode commands choose between them.
 */
using System.Threading;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Instrumentation.Commands;

namespace CALTERIX.Factory.Instrumentation.Loads
{
    public class Chroma630X : Load
    {
        /// <summary>
        /// default constructor for instantiating a Chroma 630X-series load.  is an ethernet instrument.  Command set can be found
        /// at http://www.chroma.com.tw/download/the-download-of-driver-and-sample.  Download the most up to date manual.
        ///    http://www.chroma.com.tw/search/search_the.aspx?catid=32&amp;Keywords=68100   Note that look for the manual will probably
        /// be different when you visit this page by the time you get here.
        /// </summary>
        [Equipment(EquipmentAttribute.EquipmentType.Load, "1.0.0", "")]
        public Chroma630X()
        {
            
        }
        /// <summary>
        /// Writes the channel select, then the voltage query, and reads exactly one reply. The raw
        /// reply is logged before parsing, so a bad reply still shows up in the log. A reply that
        /// is not a plain number makes double.Parse throw FormatException, and nothing here catches
        /// it.
        /// </summary>
        public override double Measure_Voltage()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.MEASURE + ":" +SCPI.VOLTAGE + "?");
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured voltage: " + returned_reading);
            return double.Parse(returned_reading);
        }

        /// <summary>
        /// Same select, query, log and parse sequence as Measure_Voltage, using the current query.
        /// </summary>
        public override double Measure_Current()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(SCPI.MEASURE + SCPI.COLON + SCPI.CURR + SCPI.QUESTION);
            string returned_reading = GPIBVISA_Device.ReadString();
            Plugin.Log_Instrumentation("Measured current: " + returned_reading);
            return double.Parse(returned_reading);
        }

        /// <summary>
        /// Selects the channel and turns its input on; Deactivate_Load below writes the same pair
        /// with OFF and logs nothing.
        /// </summary>
        public override void Activate_Load()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.ON);
            Plugin.Log_Instrumentation("Load on channel: " +  Channel + " has been activated.");
        }
        public override void Deactivate_Load()
        {
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_CHANNEL + " " + Channel);
            GPIBVISA_Device.Write(ChromaLoad.CHROMA_LOAD + " " + SCPI.OFF);
        }
        public override void Set_Load_Current(bool level_low, double current)
        {
            // The range command is sent before the level and carries the same value as the
            // setpoint, e.g. current 2.5 sends the range command with 2.5 and then the level
            // command with 2.5.
            GPIBVISA_Device.Write("CURR:RANG " + current);
            // level_low true writes static level A and false writes level B, e.g. (true, 0.5) sets
            // level A to 0.5 and leaves B as it was.
            if (level_low)
            {
                GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + "A " + current);
            }
            else
            {
                GPIBVISA_Device.Write(SCPI.CURR + SCPI.COLON + SCPI.STAT + SCPI.COLON + "B " + current);
            }
            Plugin.Log_Instrumentation("Set load current to: " + current);
            Plugin.Log_Instrumentation("Sleeping for 1000 ms to allow for load to ramp to new setpoint.");
            // Blocks the calling thread for one second on every call, so a sequence of n setpoint
            // changes costs at least n seconds.
            Thread.Sleep(1000);

        }
        public override void Configure_Load(double CCLow, double CCHigh, double rise_time, double fall_time)
        {
            double ccLow = CCLow;
            double ccHigh = CCHigh;
            double riseTime = rise_time;
            double fallTime = fall_time;
            GPIBVISA_Device.Write("CHAN " + Channel);
            // Mode A is selected before the two level writes and mode B after them, so the load is
            // left in mode B when the method returns; level B (CCHigh) is written before level A
            // (CCLow).
            GPIBVISA_Device.Write("MODE:CURR:A");
            GPIBVISA_Device.Write("CURR:STAT:B " + ccHigh);											//Set current to value.
            GPIBVISA_Device.Write("CURR:STAT:A " + ccLow);												//Set current to value.
            GPIBVISA_Device.Write("MODE:CURR:B");
            // The slew values are the last writes, made after mode B has been selected.
            GPIBVISA_Device.Write("CURR:SLEW:STAT:RISE " + riseTime);					//Set load current rise time
            GPIBVISA_Device.Write("CURR:SLEW:STAT:FALL " + fallTime);					//Set load current fall time
        }
        public override void Configure_Load_Voltage(double voltage_on, bool voltage_range_high, bool voltage_latch_on)
        {
            GPIBVISA_Device.Write("CHAN " + Channel);
            GPIBVISA_Device.Write("COND:VOLT:ON " + voltage_on);
            // voltage_range_high true picks the high-range constant and false the low one; the
            // range is written after the turn-on voltage.
            string range = voltage_range_high ? ChromaLoad.CHROMA_HIGH : ChromaLoad.CHROMA_LOW_OR_LEVEL;
            GPIBVISA_Device.Write("COND:VOLT:RANG " + range);
        }
        /// <summary>
        /// Writes the same rise-slew command as Configure_Load, so the rise value can be changed
        /// without rewriting levels, mode or fall time.
        /// </summary>
        public void Set_Rise_Time(double rise_time)
        {
            GPIBVISA_Device.Write("CURR:SLEW:STAT:RISE " + rise_time);
        }
        public void Set_Fall_Time(double fall_time)
        {
            GPIBVISA_Device.Write("CURR:SLEW:STAT:FALL " + fall_time);
        }
        /// <summary>
        /// Only dynamic false writes anything: low picks mode A and otherwise mode B. With dynamic
        /// true the method sends no command, and the device mode stays as it was.
        /// </summary>
        public override void Set_Load_Current_Mode(bool low, bool dynamic)
        {
            if (low)
            {
                if (!dynamic)
                {
                    GPIBVISA_Device.Write("MODE:CURR:A");
                }
            }
            else
            {
                if (!dynamic)
                {
                    GPIBVISA_Device.Write("MODE:CURR:B");
                }
            }
        }
    }
}
