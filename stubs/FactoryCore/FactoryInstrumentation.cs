// Stands in for the factory host SDK's instrumentation facade (CALTERIX.Factory.Core.IFactoryInstrumentation,
// FactoryInstrumentationType, NonInstrumentedMessage, NonInstrumentedGetDoubleDialog and
// CALTERIX.Factory.Core.Configuration): it opens one driver per unit type (power supply, DC load,
// multimeter; which driver class is a setting) on the GPIB board and address a task gives, and
// forwards the tasks' calls to it. A call made with instrumented = false shows the operator its
// prompt instead and takes the value typed.
using System;
using System.Collections.Generic;
using CALTERIX.Factory.Core.Configuration;
using CALTERIX.Factory.Core.Instrumentation;
using CALTERIX.Factory.Core.Instrumentation.Simulation;

namespace CALTERIX.Factory.Core
{
    public static class FactoryInstrumentationType
    {
        public enum FactoryInstrumentationUnitType { Power_Supply, DC_Load, Multimeter }
    }

    /// <summary>What the operator is told to do in place of an instrument.</summary>
    public class NonInstrumentedMessage
    {
        public readonly string Message, Title;
        public NonInstrumentedMessage(string message, string title) { Message = message; Title = title; }

        public void Show()
        {
            if (Plugin.Message(Title, Message, PluginTypes.MessageBoxType.OKCancel).Cancelled)
                throw new FactoryScriptCancelledException("User cancelled on \"" + Title + "\"");
        }
    }

    /// <summary>The reading the operator is asked for in place of an instrument's.</summary>
    public class NonInstrumentedGetDoubleDialog
    {
        public readonly string Message, Title, Unit;
        public NonInstrumentedGetDoubleDialog(string message, string title, string unit) { Message = message; Title = title; Unit = unit; }

        public double Get()
        {
            var result = Plugin.Get_Double(Message, Title, Unit);
            if (result.Cancelled) throw new FactoryScriptCancelledException("User cancelled on \"" + Title + "\"");
            return result.Value;
        }
    }

    public interface IFactoryInstrumentation
    {
        void Initialize_Board(int board_address);
        void Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType type, int device_address);
        void Set_Input_Power(double voltage_V, double current_limit_A, bool instrumented, NonInstrumentedMessage message);
        void Turn_Input_Power_On(bool instrumented);
        void Turn_Input_Power_Off(bool instrumented);
        double Measure_Input_Voltage(bool instrumented, NonInstrumentedGetDoubleDialog dialog);
        double Measure_Output_Voltage(int rail, bool instrumented, NonInstrumentedGetDoubleDialog dialog);
        double Measure_Output_Current(int rail, bool instrumented, NonInstrumentedGetDoubleDialog dialog);
        double Measure_Temperature(int rail, int phase, bool instrumented, NonInstrumentedGetDoubleDialog dialog);
        void Configure_Load(double low_current_A, double high_current_A, int channel, double rise_A_per_us, double fall_A_per_us);
        void Configure_Load_Voltage(int channel, double voltage_on_V, bool voltage_range_high, bool voltage_latch_on);
        void Set_Load_Current_Mode(bool low, bool dynamic = false);
        void Set_Load_Current(bool low, double current_A, bool instrumented, NonInstrumentedMessage message);
        void Activate_Load(int channel, bool instrumented, NonInstrumentedMessage message);
        void Deactivate_Load(int channel, bool instrumented, NonInstrumentedMessage message);
        void Shutdown();
    }

    public class FactoryInstrumentation : IFactoryInstrumentation
    {
        private int? board;
        private DCsource supply;
        private Load load;
        private MultiMeter meter;

        public void Initialize_Board(int board_address)
        {
            if (board_address < 0) throw new FactoryInstrumentationException("GPIB board " + board_address + " does not exist");
            board = board_address;
            Plugin.Log_Instrumentation("GPIB board " + board_address + " initialized");
        }

        public void Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType type, int device_address)
        {
            if (!board.HasValue) throw new FactoryInstrumentationException("Initialize the GPIB board before the " + type);
            Type driver_type = Type.GetType(InstrumentationSettings.Driver_Type_Names[type], true);
            var driver = (GPIBVisaInstrumentationDevice)Activator.CreateInstance(driver_type);
            InstrumentationSettings.Apply_Properties(type, driver);
            driver.Initialize_Device(board.Value, device_address);
            switch (type)
            {
                case FactoryInstrumentationType.FactoryInstrumentationUnitType.Power_Supply: supply = (DCsource)driver; break;
                case FactoryInstrumentationType.FactoryInstrumentationUnitType.DC_Load: load = (Load)driver; break;
                case FactoryInstrumentationType.FactoryInstrumentationUnitType.Multimeter: meter = (MultiMeter)driver; break;
            }
            Plugin.Log_Instrumentation(type + " " + driver_type.Name + " at GPIB" + board + "::" + device_address + ": " + driver.Instrument_Name());
        }

        private static T Need<T>(T unit, string what) where T : class
        {
            if (unit == null) throw new FactoryInstrumentationException("No " + what + " is initialized; run its GPIB config task first");
            return unit;
        }

        public void Set_Input_Power(double voltage_V, double current_limit_A, bool instrumented, NonInstrumentedMessage message)
        {
            if (instrumented) Need(supply, "power supply").Set_Power(voltage_V, current_limit_A);
            else message.Show();
        }

        public void Turn_Input_Power_On(bool instrumented)
        {
            if (instrumented) Need(supply, "power supply").Turn_Output_On(true);
            else new NonInstrumentedMessage("Turn the input power on. Press OK when done.", "Input power on").Show();
        }

        public void Turn_Input_Power_Off(bool instrumented)
        {
            if (instrumented) Need(supply, "power supply").Turn_Output_On(false);
            else new NonInstrumentedMessage("Turn the input power off. Press OK when done.", "Input power off").Show();
        }

        public double Measure_Input_Voltage(bool instrumented, NonInstrumentedGetDoubleDialog dialog)
        {
            return instrumented ? Need(supply, "power supply").Measure_Voltage() : dialog.Get();
        }

        public double Measure_Output_Voltage(int rail, bool instrumented, NonInstrumentedGetDoubleDialog dialog)
        {
            if (!instrumented) return dialog.Get();
            SimulatedBench.Probe_Rail(rail);
            return Need(meter, "multimeter").Measure_Voltage();
        }

        /// <summary>Read by the load on the rail's channel, or by the meter when there is no load.</summary>
        public double Measure_Output_Current(int rail, bool instrumented, NonInstrumentedGetDoubleDialog dialog)
        {
            if (!instrumented) return dialog.Get();
            SimulatedBench.Probe_Rail(rail);
            if (load == null) return Need(meter, "DC load or multimeter").Measure_Current();
            load.Channel = rail;
            return load.Measure_Current();
        }

        public double Measure_Temperature(int rail, int phase, bool instrumented, NonInstrumentedGetDoubleDialog dialog)
        {
            if (!instrumented) return dialog.Get();
            SimulatedBench.Probe_Rail(rail);
            return Need(meter, "multimeter").Measure_Temperature();
        }

        public void Configure_Load(double low_current_A, double high_current_A, int channel, double rise_A_per_us, double fall_A_per_us)
        {
            Need(load, "DC load").Channel = channel;
            load.Configure_Load(low_current_A, high_current_A, rise_A_per_us, fall_A_per_us);
        }

        public void Configure_Load_Voltage(int channel, double voltage_on_V, bool voltage_range_high, bool voltage_latch_on)
        {
            Need(load, "DC load").Channel = channel;
            load.Configure_Load_Voltage(voltage_on_V, voltage_range_high, voltage_latch_on);
        }

        public void Set_Load_Current_Mode(bool low, bool dynamic = false) { Need(load, "DC load").Set_Load_Current_Mode(low, dynamic); }

        /// <summary>Sets the level on the channel named last.</summary>
        public void Set_Load_Current(bool low, double current_A, bool instrumented, NonInstrumentedMessage message)
        {
            if (instrumented) Need(load, "DC load").Set_Load_Current(low, current_A);
            else message.Show();
        }

        public void Activate_Load(int channel, bool instrumented, NonInstrumentedMessage message)
        {
            if (!instrumented) { message.Show(); return; }
            Need(load, "DC load").Channel = channel;
            load.Activate_Load();
        }

        public void Deactivate_Load(int channel, bool instrumented, NonInstrumentedMessage message)
        {
            if (!instrumented) { message.Show(); return; }
            Need(load, "DC load").Channel = channel;
            load.Deactivate_Load();
        }

        /// <summary>Turns the supply's output off and lets go of every instrument.</summary>
        public void Shutdown()
        {
            if (supply != null) supply.Turn_Output_On(false);
            supply = null; load = null; meter = null; board = null;
            Plugin.Log_Instrumentation("Instrumentation shut down");
        }
    }
}

namespace CALTERIX.Factory.Core.Configuration
{
    /// <summary>Which driver class (assembly-qualified name) the host opens for each unit type.</summary>
    public static class InstrumentationSettings
    {
        public static readonly Dictionary<FactoryInstrumentationType.FactoryInstrumentationUnitType, string> Driver_Type_Names =
            new Dictionary<FactoryInstrumentationType.FactoryInstrumentationUnitType, string>
            {
                { FactoryInstrumentationType.FactoryInstrumentationUnitType.Power_Supply, "CALTERIX.Factory.Instrumentation.PowerSupplies.Agilent6032, CALTERIX.Factory.Instrumentation" },
                { FactoryInstrumentationType.FactoryInstrumentationUnitType.DC_Load, "CALTERIX.Factory.Instrumentation.Loads.Chroma6310X, CALTERIX.Factory.Instrumentation" },
                { FactoryInstrumentationType.FactoryInstrumentationUnitType.Multimeter, "CALTERIX.Factory.Instrumentation.MultiMeters.GenericGPIBMutliMeter, CALTERIX.Factory.Instrumentation" },
            };

        /// <summary>Property values of the drivers, as the host's instrument property grid holds them.</summary>
        public static readonly Dictionary<FactoryInstrumentationType.FactoryInstrumentationUnitType, Dictionary<string, string>> Driver_Properties =
            new Dictionary<FactoryInstrumentationType.FactoryInstrumentationUnitType, Dictionary<string, string>>
            {
                { FactoryInstrumentationType.FactoryInstrumentationUnitType.Multimeter, new Dictionary<string, string> { { "Measure_Temperature_C_Command", "MEAS:TEMP?" } } },
            };

        /// <summary>Like the property grid: unset properties take their [DefaultValue], then the settings above apply.</summary>
        public static void Apply_Properties(FactoryInstrumentationType.FactoryInstrumentationUnitType type, object driver)
        {
            foreach (System.ComponentModel.PropertyDescriptor p in System.ComponentModel.TypeDescriptor.GetProperties(driver))
            {
                var default_value = (System.ComponentModel.DefaultValueAttribute)p.Attributes[typeof(System.ComponentModel.DefaultValueAttribute)];
                if (!p.IsReadOnly && default_value != null && p.GetValue(driver) == null) p.SetValue(driver, default_value.Value);
            }
            Dictionary<string, string> values;
            if (Driver_Properties.TryGetValue(type, out values))
                foreach (var kv in values) System.ComponentModel.TypeDescriptor.GetProperties(driver)[kv.Key].SetValue(driver, kv.Value);
        }
    }
}
