// Runs the factory task library (008) as the factory-script host would, on a simulated PMBus
// device on the simulated bus and simulated GPIB instruments on the bench.
//   TaskRunner.exe list [filter]
//   TaskRunner.exe run <Task> [Name=value ...] [options]
//   TaskRunner.exe script <file> [options]        (one task a line: Task Name=value ...; # comments)
// options: --part UCD9240 (device part)  --address 88 (its PMBus address; 88,89 puts one such device at
//          each, the first is the current device)  --fast (no pauses)
//          --saa-control 10 (hex: the SAA adapter's control lines 1-5 as strapped on the rig, bit 4 = line 5)
//          --adapter 1 (the SMBus adapter the tasks use: 1 SAA, 2 USB-TO-GPIO2 board)
//          --bench (supply, Agilent SCPI at GPIB 5; Chroma load at 7; meter at 22; bench temperature 25 C)
// Dialogs and typed readings are answered from standard input: Enter = OK/default, c = cancel.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.Instrumentation.Simulation;
using CALTERIX.Factory.Core.ScriptingSupport.FactoryScript;
using CALTERIX.Factory.TaskLibrary;
using CALTERIX.PMBus;

namespace TaskRunner
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var options = args.Where(a => a.StartsWith("--")).ToList();
            var words = args.Where(a => !a.StartsWith("--") && !Is_Option_Value(args, a)).ToList();
            if (words.Count == 0)
            {
                Console.Error.WriteLine("usage: TaskRunner.exe list [filter] | run <Task> [Name=value ...] | script <file>  [--part P] [--address A] [--adapter N] [--saa-control HEX] [--fast] [--bench]");
                return 2;
            }
            var script = new FactoryScript(typeof(Manufacturing).Assembly);
            if (words[0] == "list")
            {
                foreach (var task in script.Tasks.Where(t => words.Count < 2 || t.Describe().IndexOf(words[1], StringComparison.OrdinalIgnoreCase) >= 0))
                    Console.WriteLine(task.Describe());
                return 0;
            }

            PartID part = (PartID)Enum.Parse(typeof(PartID), Option(args, "--part", "UCD9240"), true);
            byte[] addresses = Option(args, "--address", "88").Split(',').Select(byte.Parse).ToArray();
            if (options.Contains("--fast")) PMBusUtils.Pause_Scale = 0;
            Hid.Simulation.SimulatedHidDevice.SAA_Adapter.Control_Lines = Convert.ToByte(Option(args, "--saa-control", "0"), 16);
            CALTERIX.SAA.SMBusAdapter.Discover();
            PMBusDevice.Exceptions_On_SAA_Error = true;
            CALTERIX.SAA.SMBusAdapter.Default_Adapter_Num = int.Parse(Option(args, "--adapter", "1"));
            foreach (byte address in addresses.Reverse()) Plugin.Device = SimulatedBus.Attach(part, address);
            Plugin.Run_Directory = Directory.GetCurrentDirectory();
            SimulatedBench.Instruments[5] = new SimulatedScpiSupply("HP,6032A,0,SIM", 60, 50);
            SimulatedBench.Instruments[7] = new SimulatedChromaLoad("CHROMA,63103,0,SIM", 4);
            SimulatedBench.Instruments[22] = new SimulatedMeter("GENERIC,DMM,0,SIM");
            SimulatedBench.Connect(Plugin.Device);
            if (options.Contains("--bench"))
            {
                Plugin.Instruments.Initialize_Board(0);
                Plugin.Instruments.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.Power_Supply, 5);
                Plugin.Instruments.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.DC_Load, 7);
                Plugin.Instruments.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.Multimeter, 22);
            }
            Console.WriteLine("Device: " + Plugin.Device.ToString(DeviceFormat.Medium));

            IEnumerable<string> lines = words[0] == "script" ? File.ReadAllLines(words[1]) : new[] { string.Join(" ", words.Skip(1).Select(Quote)) };
            var results = script.Run_Script(lines);
            foreach (var result in results) Console.WriteLine("RunStatus " + result);
            return results.All(r => r.Status.End_Result == RunStatus.Result.Pass || r.Status.End_Result == RunStatus.Result.Skipped) ? 0 : 1;
        }

        private static string Quote(string word)
        {
            int eq = word.IndexOf('=');
            return eq > 0 && word.Contains(' ') ? word.Substring(0, eq + 1) + "\"" + word.Substring(eq + 1) + "\"" : word;
        }

        private static bool Is_Option_Value(string[] args, string word)
        {
            int i = Array.IndexOf(args, word);
            return i > 0 && (args[i - 1] == "--part" || args[i - 1] == "--address" || args[i - 1] == "--adapter" || args[i - 1] == "--saa-control");
        }

        private static string Option(string[] args, string name, string fallback)
        {
            int i = Array.IndexOf(args, name);
            return i >= 0 && i + 1 < args.Length ? args[i + 1] : fallback;
        }
    }
}
