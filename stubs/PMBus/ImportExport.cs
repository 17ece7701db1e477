// Stands in for the PMBus library's project files and configuration import/export
// (CALTERIX.PMBus.ImportExport): a project is plain XML,
//   <Project><Device Part="UCD9240" Address="88" Num_Outputs="4">
//     <Parameter ID="VOUT_COMMAND" Page="0" Phase="0" Value="1.2"/> ...</Device></Project>
// holding each configuration value (numbers, bytes, text) of a device; it is validated against a
// device (which rows differ), written to it, and the device's values export to a text table.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using CALTERIX.PMBus.Commands;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.PMBus.CommandSets;

namespace CALTERIX.PMBus.ImportExport
{
    public class ProjectData
    {
        public class Parameter
        {
            public CommandID ID;
            public int Page, Phase;
            public string Value;
        }

        public class DeviceData
        {
            public PartID Part_ID;
            public int Address;
            public int Num_Outputs;
            public readonly List<Parameter> Parameters = new List<Parameter>();
        }

        public readonly List<DeviceData> Devices = new List<DeviceData>();

        internal static bool Is_Configuration(CommandID id)
        {
            var type = CommandSet.Data_Type(id);
            return (type == CommandDataType.Number || type == CommandDataType.Byte || type == CommandDataType.Text)
                   && !CommandSet.Is_Telemetry(id) && id != CommandID.DEVICE_ID && id != CommandID.PAGE;
        }

        internal static string To_Text(object value)
        {
            if (value is double) return ((double)value).ToString("R", CultureInfo.InvariantCulture);
            if (value is byte) return "0x" + ((byte)value).ToString("X2");
            return (string)value ?? "";
        }

        internal static object From_Text(CommandID id, string text)
        {
            switch (CommandSet.Data_Type(id))
            {
                case CommandDataType.Number: return double.Parse(text, CultureInfo.InvariantCulture);
                case CommandDataType.Byte: return Convert.ToByte(text, 16);
                default: return text;
            }
        }

        /// <summary>Adds the device with every configuration value it holds now.</summary>
        public void Add(PMBusDevice device)
        {
            var data = new DeviceData { Part_ID = device.Part_ID, Address = device.Address, Num_Outputs = device.Num_Outputs };
            foreach (CommandID id in Enum.GetValues(typeof(CommandID)))
            {
                if (!device.Commands.Has_Command(id) || !Is_Configuration(id)) continue;
                foreach (var page in CommandSet.Is_Paged(id) ? device.Pages : device.Pages.Take(1))
                    for (int phase = 0; phase < (CommandSet.Is_Phased(id) ? page.Num_Phases : 1); phase++)
                        data.Parameters.Add(new Parameter { ID = id, Page = page.Index, Phase = phase, Value = To_Text(device.Read_Value(id, page.Index, phase, false)) });
            }
            Devices.Add(data);
        }

        public void Save(string path)
        {
            new XElement("Project", Devices.Select(d => new XElement("Device",
                new XAttribute("Part", d.Part_ID), new XAttribute("Address", d.Address), new XAttribute("Num_Outputs", d.Num_Outputs),
                d.Parameters.Select(p => new XElement("Parameter", new XAttribute("ID", p.ID), new XAttribute("Page", p.Page),
                    new XAttribute("Phase", p.Phase), new XAttribute("Value", p.Value))))))
                .Save(path);
        }

        public static ProjectData Restore(string path)
        {
            var project = new ProjectData();
            foreach (var d in XElement.Load(path).Elements("Device"))
            {
                var data = new DeviceData
                {
                    Part_ID = (PartID)Enum.Parse(typeof(PartID), (string)d.Attribute("Part")),
                    Address = (int)d.Attribute("Address"),
                    Num_Outputs = (int)d.Attribute("Num_Outputs")
                };
                foreach (var p in d.Elements("Parameter"))
                    data.Parameters.Add(new Parameter
                    {
                        ID = (CommandID)Enum.Parse(typeof(CommandID), (string)p.Attribute("ID")),
                        Page = (int?)p.Attribute("Page") ?? 0, Phase = (int?)p.Attribute("Phase") ?? 0, Value = (string)p.Attribute("Value")
                    });
                project.Devices.Add(data);
            }
            return project;
        }

        public DeviceData Find(PartID part_id) { return Devices.FirstOrDefault(d => d.Part_ID == part_id); }
        public DeviceData Find(PartID part_id, int address) { return Devices.FirstOrDefault(d => d.Part_ID == part_id && d.Address == address); }
        public DeviceData Find(int address) { return Devices.FirstOrDefault(d => d.Address == address); }
    }

    public static class ProjectDataParameterImport
    {
        public enum WriteMode { WriteAll, WriteDifferences, Current_Configuration_Not_in_ROM }

        public enum WriteReadBackMode { None, ReadAfterWrite }

        public class OtherStatusEventArgs : EventArgs { public string Msg; }
        public class WriteSuccessEventArgs : EventArgs { public string Msg; }
        public class WriteErrorEventArgs : EventArgs { public string Msg; }

        public static event EventHandler<OtherStatusEventArgs> OtherStatus;
        public static event EventHandler<WriteSuccessEventArgs> WriteSuccess;
        public static event EventHandler<WriteErrorEventArgs> WriteError;

        public class ParameterImportRow
        {
            public string ID;
            public CommandID Command;
            public int Page, Phase;
            public object Value;
            /// <summary>Whether the row is to be written; validation sets it where the device differs.</summary>
            public bool Import;
        }

        public class ParameterImportRows : List<ParameterImportRow>
        {
            public int Num_To_Import { get { return this.Count(r => r.Import); } }
        }

        public class ValidateResult
        {
            public readonly ParameterImportRows Valid_Rows = new ParameterImportRows();
            public readonly List<string> Warnings = new List<string>();
        }

        public class WriteOptions
        {
            public PMBusDevice Device;
            public int Num_Pages_In_Import;
            public ParameterImportRows Import_Rows;
            public bool Store_To_Flash_On_Success;
            public WriteMode Write_Mode = WriteMode.WriteDifferences;
            public WriteReadBackMode Validate_Writes_With_Readback = WriteReadBackMode.ReadAfterWrite;
            public bool Skip_OPERATION;
            public bool Dont_Perform_Device_Reset;
            public bool Restore_Configuration_Snapshot = true;
        }

        public class WriteStats
        {
            public int Num_Written, Num_To_Write, Num_Errors;
            public readonly List<string> Error_Messages = new List<string>();
        }

        /// <summary>One row per project value the device has; values the device lacks become warnings.</summary>
        public static ValidateResult Validate(ProjectData.DeviceData data, PMBusDevice device)
        {
            var result = new ValidateResult();
            foreach (var p in data.Parameters)
            {
                if (!device.Commands.Has_Command(p.ID) || !ProjectData.Is_Configuration(p.ID))
                    result.Warnings.Add(p.ID + " is not a configuration command of " + device.Part_Name + "; skipped");
                else if (p.Page >= device.Num_Outputs)
                    result.Warnings.Add(p.ID + " page " + (p.Page + 1) + " does not exist on " + device + "; skipped");
                else
                {
                    object value = ProjectData.From_Text(p.ID, p.Value);
                    string name = p.ID + (CommandSet.Is_Paged(p.ID) ? "[page " + (p.Page + 1) + (CommandSet.Is_Phased(p.ID) ? ", phase " + (p.Phase + 1) : "") + "]" : "");
                    result.Valid_Rows.Add(new ParameterImportRow
                    {
                        ID = name, Command = p.ID, Page = p.Page, Phase = p.Phase, Value = value,
                        Import = !Equals(device.Read_Value(p.ID, p.Page, p.Phase, false), value)
                    });
                }
            }
            return result;
        }

        /// <summary>Writes the rows the mode selects; stores (and restarts from) the new configuration when all went well and storing was asked.</summary>
        public static WriteStats Write(WriteOptions options)
        {
            var stats = new WriteStats();
            var device = options.Device;
            var rows = options.Import_Rows.Where(r => options.Write_Mode == WriteMode.WriteAll || r.Import)
                                          .Where(r => !(options.Skip_OPERATION && r.Command == CommandID.OPERATION)).ToList();
            stats.Num_To_Write = rows.Count;
            var readback = device.Validate_Writes_With_Readback;
            device.Validate_Writes_With_Readback = options.Validate_Writes_With_Readback == WriteReadBackMode.ReadAfterWrite ? ValidateWrites.Always : ValidateWrites.Never;
            try
            {
                foreach (var row in rows)
                {
                    string error = null;
                    try
                    {
                        if (!device.Write_Value(row.Command, row.Page, row.Phase, row.Value, true)) error = row.ID + ": the device refused the write";
                    }
                    catch (Exception e) { error = row.ID + ": " + e.Message; }
                    if (error == null)
                    {
                        stats.Num_Written++;
                        WriteSuccess?.Invoke(null, new WriteSuccessEventArgs { Msg = "Wrote " + row.ID + " = " + ProjectData.To_Text(row.Value) });
                    }
                    else
                    {
                        stats.Num_Errors++;
                        stats.Error_Messages.Add(error);
                        WriteError?.Invoke(null, new WriteErrorEventArgs { Msg = error });
                    }
                }
            }
            finally { device.Validate_Writes_With_Readback = readback; }
            if (stats.Num_Errors == 0 && options.Store_To_Flash_On_Success)
            {
                device.Store_Default(null, null);
                OtherStatus?.Invoke(null, new OtherStatusEventArgs { Msg = "Stored the configuration of " + device + " to data flash" });
                if (!options.Dont_Perform_Device_Reset) device.Reset_And_Wait(true);
            }
            return stats;
        }
    }

    public class DeviceImporter
    {
        public enum WarnAction { Continue_And_Log, Abort }

        public class MessageEventArgs : EventArgs
        {
            public bool Is_Error;
            public string Message;
        }

        public class ProjectImportOptions
        {
            public PMBusDevice Device;
            public string Filename;
            public WarnAction Input_Warning_Action;
            public bool Store_To_Flash_On_Success;
            public ProjectDataParameterImport.WriteMode Write_Mode;
            public ProjectDataParameterImport.WriteReadBackMode Validate_Writes_With_Readback;
        }

        public event EventHandler<MessageEventArgs> Message;

        private void Say(string text, bool is_error)
        {
            Message?.Invoke(this, new MessageEventArgs { Message = text, Is_Error = is_error });
        }

        /// <summary>Writes the device's entry of the project file to the device.</summary>
        public ProjectDataParameterImport.WriteStats Import_Project(ProjectImportOptions options)
        {
            var project = ProjectData.Restore(options.Filename);
            var data = project.Find(options.Device.Part_ID, options.Device.Address) ?? project.Find(options.Device.Part_ID);
            if (data == null) throw new InvalidDataException(options.Filename + " has no entry for " + options.Device);
            var validation = ProjectDataParameterImport.Validate(data, options.Device);
            foreach (var warning in validation.Warnings)
            {
                if (options.Input_Warning_Action == WarnAction.Abort) throw new InvalidDataException(warning);
                Say(warning, false);
            }
            var stats = ProjectDataParameterImport.Write(new ProjectDataParameterImport.WriteOptions
            {
                Device = options.Device, Num_Pages_In_Import = data.Num_Outputs, Import_Rows = validation.Valid_Rows,
                Store_To_Flash_On_Success = options.Store_To_Flash_On_Success, Write_Mode = options.Write_Mode,
                Validate_Writes_With_Readback = options.Validate_Writes_With_Readback
            });
            foreach (var error in stats.Error_Messages) Say(error, true);
            Say("Imported " + stats.Num_Written + " of " + stats.Num_To_Write + " values to " + options.Device, false);
            return stats;
        }
    }

    public class DeviceExporter
    {
        public class TextPrefs
        {
            public LineOutputFormat Format = LineOutputFormat.Tab;
        }

        private readonly PMBusDevice device;

        public DeviceExporter(PMBusDevice device) { this.device = device; }

        /// <summary>One line per value: command, page, phase, value.</summary>
        public void Export_Text(TextPrefs prefs, string path)
        {
            var project = new ProjectData();
            project.Add(device);
            var output = new LineOutput(path, prefs.Format);
            try
            {
                output.Write_Header("Command", "Page", "Phase", "Value");
                foreach (var p in project.Devices[0].Parameters) output.Write_Params(p.ID, p.Page + 1, p.Phase + 1, p.Value);
            }
            finally { output.Close(); }
        }
    }
}
