using System;
using System.IO;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Core.Instrumentation.Simulation;
using CALTERIX.Factory.Instrumentation.Loads;
using CALTERIX.Factory.Instrumentation.MultiMeters;
using CALTERIX.Factory.Instrumentation.Oscilloscopes;
using CALTERIX.Factory.Instrumentation.PowerSupplies;
using Xunit;

public class DriverTests
{
    private readonly StringWriter log = new StringWriter();

    public DriverTests()
    {
        Plugin.Instrumentation_Log = log;
        SimulatedBench.Voltage_V = 5;
        SimulatedBench.Supply_Load_Ohm = 10;
    }

    private static T Open<T>(T driver, SimulatedInstrument instrument) where T : GPIBVisaInstrumentationDevice
    {
        SimulatedBench.Instruments[7] = instrument;
        driver.Initialize_Device(0, 7);
        return driver;
    }

    private static DCsource Source(string name)
    {
        switch (name)
        {
            case "ARPS": return Open(new Agilent6032ARPS(), new SimulatedArpsSupply("HP 6032A", 60, 50));
            case "Chroma": return Open(new Chroma62012p(), new SimulatedScpiSupply("CHROMA,62012P", 120, 12));
            case "Generic": // the configurable command strings, here in the Chroma spelling
                return Open(new GenericGPIBDCSource { Set_Voltage_V_Command = "SOUR:VOLT", Set_Current_A_Command = "SOUR:CURR",
                    Measure_Voltage_V_Command = "MEAS:VOLT?", Measure_Current_A_Command = "MEAS:CURR?", Configure_Output_Command = "CONF:OUTP" },
                    new SimulatedScpiSupply("ANY", 60, 5));
            default: return Open(new Agilent6032(), new SimulatedScpiSupply("HP,6032A", 60, 50));
        }
    }

    [Theory, InlineData("Agilent"), InlineData("ARPS"), InlineData("Chroma"), InlineData("Generic")]
    public void Dc_source_sets_power_switches_output_once_and_measures(string name)
    {
        DCsource source = Source(name);
        source.Set_Power(5, 1);
        source.Turn_Output_On(true);
        Assert.Equal(5, source.Measure_Voltage());
        Assert.Equal(0.5, source.Measure_Current());
        source.Turn_Output_On(true);
        Assert.Contains("already on", log.ToString());
        source.Turn_Output_On(false);
        Assert.Equal(0, source.Measure_Voltage());
        source.Turn_Output_On(false);
        Assert.Contains("already off", log.ToString());
    }

    [Theory, InlineData("Agilent"), InlineData("ARPS")]
    public void Instrument_error_answer_raises_FactoryInstrumentationException(string name)
    {
        Assert.Throws<FactoryInstrumentationException>(() => Source(name).Set_Power(100, 1));
    }

    [Theory, InlineData(typeof(Chroma630X)), InlineData(typeof(Chroma6310X)), InlineData(typeof(Chroma6360X))]
    public void Load_on_its_channel_sinks_the_level_of_the_chosen_mode(Type type)
    {
        var sim = new SimulatedChromaLoad("CHROMA,6310A", 4);
        var load = Open((Load)Activator.CreateInstance(type), sim);
        load.Channel = 2;
        load.Configure_Load(1, 3, 2, 2);
        load.Configure_Load_Voltage(4, true, false);
        Assert.Equal("H", sim.Channels[2].Voltage_Range);
        load.Set_Load_Current_Mode(true, false);
        load.Set_Load_Current(true, 1.5);
        load.Activate_Load();
        Assert.Equal(1.5, load.Measure_Current());
        Assert.Equal(5, load.Measure_Voltage());
        Assert.Equal("H", sim.Channels[2].Voltage_Range);
        load.Set_Load_Current_Mode(false, true); // dynamic: the mode stays
        Assert.Equal(1.5, load.Measure_Current());
        load.Set_Load_Current_Mode(false, false);
        load.Set_Load_Current(false, 2.5);
        Assert.Equal(2.5, load.Measure_Current());
        Assert.False(sim.Channels[1].On);
        load.Deactivate_Load();
        Assert.Equal(0, load.Measure_Current());
    }

    [Fact]
    public void Meters_read_the_bench()
    {
        SimulatedBench.Voltage_V = 3.3;
        SimulatedBench.Current_A = 0.25;
        SimulatedBench.Temperature_C = 41.5;
        var hp = Open(new HP34401A(), new SimulatedMeter("HEWLETT-PACKARD,34401A"));
        Assert.Equal(3.3, hp.Measure_Voltage());
        Assert.Equal(0.25, hp.Measure_Current());
        Assert.False(hp.Is_Measuring_Temperature);
        var generic = Open(new GenericGPIBMutliMeter { Measure_Voltage_V_Command = "MEAS:VOLT?", Measure_Current_A_Command = "MEAS:CURR?",
            Measure_Temperature_C_Command = "MEAS:TEMP?" }, new SimulatedMeter("FLUKE,45"));
        Assert.Equal(3.3, generic.Measure_Voltage());
        Assert.Equal(0.25, generic.Measure_Current());
        Assert.Equal(41.5, generic.Measure_Temperature());
    }

    [Fact]
    public void Scope_names_itself()
    {
        Assert.Equal("TEKTRONIX,DPO4104", Open(new TektronixDPO4104(), new SimulatedInstrument("TEKTRONIX,DPO4104")).Instrument_Name());
    }
}
