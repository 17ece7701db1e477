// Opens each 003 driver on a simulated instrument placed at the GPIB address given on the command
// line, runs its operations and prints what the instrument answered.
//   usage: InstrumentsExample.exe <gpib-address> [volts=5] [amps=1]
using System;
using System.Globalization;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Core.Instrumentation.Simulation;
using CALTERIX.Factory.Instrumentation.Loads;
using CALTERIX.Factory.Instrumentation.MultiMeters;
using CALTERIX.Factory.Instrumentation.Oscilloscopes;
using CALTERIX.Factory.Instrumentation.PowerSupplies;

namespace InstrumentsExample
{
    public static class Program
    {
        private static int address;
        private static double volts, amps;

        public static int Main(string[] args)
        {
            if (args.Length < 1 || !int.TryParse(args[0], out address))
            {
                Console.Error.WriteLine("usage: InstrumentsExample.exe <gpib-address> [volts=5] [amps=1]");
                return 2;
            }
            volts = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 5;
            amps = args.Length > 2 ? double.Parse(args[2], CultureInfo.InvariantCulture) : 1;
            Plugin.Instrumentation_Log = Console.Error;
            SimulatedBench.Voltage_V = volts;
            SimulatedBench.Current_A = amps / 4;

            Console.WriteLine("Supplies feed " + SimulatedBench.Supply_Load_Ohm + " ohm; set " + volts + " V, limit " + amps + " A:");
            Supply(Open(new Agilent6032(), new SimulatedScpiSupply("HP,6032A,0,SIM", 60, 50)));
            Supply(Open(new Agilent6032ARPS(), new SimulatedArpsSupply("HP 6032A ARPS", 60, 50)));
            Supply(Open(new Chroma62012p(), new SimulatedScpiSupply("CHROMA,62012P-100-50,0,SIM", 100, 50)));
            Supply(Open(new GenericGPIBDCSource { Set_Voltage_V_Command = "VOLT", Set_Current_A_Command = "CURR",
                Measure_Voltage_V_Command = "MEAS:VOLT?", Measure_Current_A_Command = "MEAS:CURR?", Configure_Output_Command = "OUTP:STAT" },
                new SimulatedScpiSupply("GENERIC,SCPI SUPPLY,0,SIM", 60, 50)));

            Console.WriteLine("Loads on channel 2 of a " + volts + " V rail; low level " + amps / 2 + " A, high level " + amps + " A:");
            Load(new Chroma630X());
            Load(new Chroma6310X());
            Load(new Chroma6360X());

            Console.WriteLine("Meters on the bench (" + volts + " V, " + SimulatedBench.Current_A + " A, " + SimulatedBench.Temperature_C + " C):");
            var hp = Open(new HP34401A(), new SimulatedMeter("HEWLETT-PACKARD,34401A,0,SIM"));
            Console.WriteLine("  HP34401A: " + hp.Measure_Voltage() + " V, " + hp.Measure_Current() + " A, measures temperature: " + hp.Is_Measuring_Temperature);
            var meter = Open(new GenericGPIBMutliMeter { Measure_Voltage_V_Command = "MEAS:VOLT:DC?", Measure_Current_A_Command = "MEAS:CURR:DC?",
                Measure_Temperature_C_Command = "MEAS:TEMP?" }, new SimulatedMeter("GENERIC,DMM,0,SIM"));
            Console.WriteLine("  GenericGPIBMutliMeter: " + meter.Measure_Voltage() + " V, " + meter.Measure_Current() + " A, " + meter.Measure_Temperature() + " C");

            var scope = Open(new TektronixDPO4104(), new SimulatedInstrument("TEKTRONIX,DPO4104,C000001,SIM"));
            Console.WriteLine("  TektronixDPO4104: " + scope.Instrument_Name());
            return 0;
        }

        private static T Open<T>(T driver, SimulatedInstrument instrument) where T : GPIBVisaInstrumentationDevice
        {
            SimulatedBench.Instruments[address] = instrument;
            driver.Initialize_Device(0, address);
            return driver;
        }

        private static void Supply(DCsource source)
        {
            string name = source.GetType().Name + " (" + source.Instrument_Name() + ") at GPIB0::" + address;
            try
            {
                source.Set_Power(volts, amps);
            }
            catch (FactoryInstrumentationException e)
            {
                Console.WriteLine("  " + name + ": " + e.Message);
                return;
            }
            source.Turn_Output_On(true);
            Console.WriteLine("  " + name + ": output on, measured " + source.Measure_Voltage() + " V, " + source.Measure_Current() + " A");
            source.Turn_Output_On(false);
            Console.WriteLine("  " + name + ": output off, measured " + source.Measure_Voltage() + " V");
        }

        private static void Load(Load load)
        {
            var sim = new SimulatedChromaLoad("CHROMA,6310A,0,SIM", 4);
            Open(load, sim);
            load.Channel = 2;
            load.Configure_Load(amps / 2, amps, 1, 1);
            load.Configure_Load_Voltage(SimulatedBench.Voltage_V / 2, false, true);
            load.Set_Load_Current_Mode(true, false);
            load.Set_Load_Current(true, amps / 2);
            load.Activate_Load();
            string low = load.Measure_Current() + " A";
            load.Set_Load_Current_Mode(false, false);
            load.Set_Load_Current(false, amps);
            string high = load.Measure_Current() + " A";
            string input = load.Measure_Voltage() + " V";
            load.Deactivate_Load();
            Console.WriteLine("  " + load.GetType().Name + " at GPIB0::" + address + ": low " + low + ", high " + high + ", input " + input
                + ", off " + load.Measure_Current() + " A");
        }
    }
}
