// Stands in for the PMBus device's side of the bus: the simulated SAA adapter (stubs/Hid) hands
// each transaction at the device's address here. A command code reaches the command that has it,
// in the encoding the command objects use (numbers in LINEAR16 with exponent -9, low byte first on
// the bus), on the page PAGE selects (PAGE 0xFF writes every page); a send byte of 0xFD
// (ENABLE_ROM) sends the device to ROM mode. A code the part lacks, a refused write, or any command
// in ROM mode throws, which the adapter answers with a NACK.
using System;
using System.Linq;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.Commands;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.PMBus.Standard;

namespace CALTERIX.PMBus
{
    public partial class PMBusDevice : Hid.Simulation.ISimulatedBusDevice
    {
        private const byte ENABLE_ROM = 0xFD;

        private PMBusCommand<object> Bus_Command(byte code)
        {
            if (Mode == DeviceMode.ROM) throw new InvalidOperationException(this + " is in ROM mode");
            CommandID id = Part.Command_Set.Commands.First(c => StandardCodes.Code_Of(c) == code);
            return new PMBusCommand<object>(this, id, 0, CommandSet.Is_Telemetry(id) ? DeviceCommands.ALL_PHASES : 0);
        }

        /// <summary>The page PAGE selects for a paged command, 0 for the others.</summary>
        private int Bus_Page(CommandID id) { return CommandSet.Is_Paged(id) ? (byte)Read_Value(CommandID.PAGE, 0, 0, false) : 0; }

        void Hid.Simulation.ISimulatedBusDevice.Send_Byte(byte code)
        {
            if (code == ENABLE_ROM) RomApi.Create(this).Send_To_ROM_Mode(this);
            else Bus_Command(code).Execute();
        }

        void Hid.Simulation.ISimulatedBusDevice.Write(byte code, byte[] data)
        {
            var command = Bus_Command(code);
            object value = command.Decode(data);
            int selected = Bus_Page(command.ID);
            foreach (int page in selected == 0xFF ? Pages.Select(p => p.Index) : new[] { selected })
                if (!Write_Value(command.ID, page, command.Phase, value, true)) throw new InvalidOperationException(command.ID + " refused the write");
        }

        byte[] Hid.Simulation.ISimulatedBusDevice.Read(byte code)
        {
            var command = Bus_Command(code);
            byte[] bytes = command.Encode(Read_Value(command.ID, Bus_Page(command.ID), command.Phase, true));
            return CommandSet.Data_Type(command.ID) == CommandDataType.Number ? bytes.Reverse().ToArray() : bytes;
        }
    }
}
