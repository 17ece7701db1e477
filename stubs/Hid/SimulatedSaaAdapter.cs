// Stands in for the SAA USB adapter (HID VID 0x0451, PID 0x5F00), its firmware and the SMBus
// devices on its bus, none of which can be had here. It answers the 64-byte reports SAADriver
// sends: byte 0 is the request ID, the reply's byte 0 the response ID (0x80 + request, 0xFF for
// the test program), byte 1 ACK (0) or NACK (1) or a setting, data from byte 2.
// The bus: every address from 0x08 to 0x77 holds a register device; the reserved addresses
// (0x00-0x07, 0x78-0x7F) NACK. Each (address, page, command) holds the bytes last written to it,
// which reads return (zeros past its length). Command 0x00 is PMBus PAGE and selects the page of
// the other commands; block write 0x05 (PAGE_PLUS_WRITE) and block process call 0x06
// (PAGE_PLUS_READ) name the page and command in their first two bytes. A process call writes the
// register and reads it back. Send byte and I2C writes set the device's register pointer, which
// receive byte and reads without a command read.
// A device whose STATUS_BYTE (0x78) is nonzero pulls SMBALERT# low. A device simulated elsewhere
// (Bus_Device, a PMBus device) answers send byte, write/read byte and word and block write/read at
// its address in place of the register device; setting the control lines tells Control_Lines_Set.
// The adapter: 8 KiB EEPROM that holds the firmware image sent to it, control lines, GPIO,
// pull-ups, bus speed, PEC and parallel mode (firmware 1.0.14 and later only).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Hid.Simulation
{
    /// <summary>A device simulated outside this library on the adapter's bus; a member that throws NACKs.</summary>
    public interface ISimulatedBusDevice
    {
        void Send_Byte(byte command);
        void Write(byte command, byte[] data);
        byte[] Read(byte command);
    }

    public class SimulatedSaaAdapter : SimulatedHidDevice
    {
        public const int EEPROM_SIZE = 8 * 1024;
        private const byte PAGE = 0x00, PAGE_PLUS_WRITE = 0x05, PAGE_PLUS_READ = 0x06, STATUS_BYTE = 0x78;

        public SimulatedSaaAdapter()
            : base(@"\\?\hid#vid_0451&pid_5f00#SAA00001#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x0451, 0x5F00, true)
        {
            for (int i = 0; i < EEPROM_SIZE; i++) Eeprom[i] = 0xFF;
        }

        public Version Firmware_Version = new Version(1, 0, 11);

        public readonly byte[] Eeprom = new byte[EEPROM_SIZE];
        public byte Control_Lines, Gpio, Bus_Speed;
        public bool Pec_Enabled, Parallel_Mode;
        /// <summary>
        /// SDA, SCL and alert pull-ups as SMBusAdapter.ResistorValue codes: 0 open drain, 1 2.2 kOhm.
        /// </summary>
        public readonly byte[] Pull_Ups = { 1, 1, 1 };

        /// <summary>The device simulated elsewhere at an address, or null for the register device.</summary>
        public Func<int, ISimulatedBusDevice> Bus_Device = address => null;
        public event Action<byte> Control_Lines_Set;

        private readonly Dictionary<int, byte[]> Registers = new Dictionary<int, byte[]>();
        private readonly Dictionary<int, byte> Pointers = new Dictionary<int, byte>();
        private byte[] Block96_Part1;

        public static bool Is_Device_Address(int address)
        {
            return address >= 0x08 && address <= 0x77;
        }

        protected internal override byte[] Answer(byte[] r)
        {
            var reply = new byte[64];
            byte id = r[0];
            reply[0] = id == 127 ? (byte)0xFF : (byte)(0x80 | id);
            int a = r[1] >> 1;
            var device = id >= 1 && id <= 9 && id != 2 && id != 7 ? Bus_Device(a) : null;
            if (device != null) return Answer(device, id, r, reply);
            switch (id)
            {
                case 0: // version
                    reply[1] = (byte)Firmware_Version.Major; reply[2] = (byte)Firmware_Version.Minor; reply[3] = (byte)Firmware_Version.Build;
                    break;
                case 1: // send byte: [addr W][cmd]
                    if (Ack(a, reply)) Pointers[a] = r[2];
                    break;
                case 2: // receive byte: [addr R]
                    if (Ack(a, reply)) reply[2] = Read(a, Pointer(a), 1)[0];
                    break;
                case 3: // write byte: [addr W][cmd][data]
                case 4: // write word: [addr W][cmd][lo][hi]
                    if (Ack(a, reply)) Write(a, r[2], Slice(r, 3, id == 3 ? 1 : 2));
                    break;
                case 5: // read byte: [addr W][cmd][addr R]
                case 6: // read word
                    if (Ack(a, reply)) Array.Copy(Read(a, r[2], id == 5 ? 1 : 2), 0, reply, 2, id == 5 ? 1 : 2);
                    break;
                case 7: // process call: [addr W][cmd][lo][hi][addr R]
                    if (!Ack(a, reply)) break;
                    Write(a, r[2], Slice(r, 3, 2));
                    Array.Copy(Read(a, r[2], 2), 0, reply, 2, 2);
                    break;
                case 8: // block write: [addr W][cmd][count][data...]
                    if (!Ack(a, reply) || !Count_Fits(r[3], 60, reply)) break;
                    var block = Slice(r, 4, r[3]);
                    if (r[2] == PAGE_PLUS_WRITE && block.Length >= 2) Write(a, block[0], block[1], Slice(block, 2, block.Length - 2));
                    else Write(a, r[2], block);
                    break;
                case 9: // block read: [addr W][cmd][addr R] -> [count][data...]
                    if (Ack(a, reply)) Reply_Block(Stored(a, Page(a, r[2]), r[2]), reply);
                    break;
                case 10: // block write block read process call: [addr W][cmd][count][addr R][data...]
                    if (!Ack(a, reply) || !Count_Fits(r[3], 59, reply)) break;
                    var written = Slice(r, 5, r[3]);
                    if (r[2] == PAGE_PLUS_READ && written.Length == 2)
                        Reply_Block(Stored(a, written[0], written[1]), reply);
                    else
                    {
                        Write(a, r[2], written);
                        Reply_Block(Stored(a, Page(a, r[2]), r[2]), reply);
                    }
                    break;
                case 11: // group command: its record layout belongs to firmware up to 1.0.5 and is not known here
                    reply[1] = 1;
                    break;
                case 12: // set control: [levels of control lines 1-5 in bits 0-4]
                    Control_Lines = (byte)(r[1] & 0x1F);
                    reply[1] = Control_Lines;
                    Control_Lines_Set?.Invoke(Control_Lines);
                    break;
                case 15: // poll signal lines: control lines in bits 0-4, SMBALERT# in bit 5
                    reply[1] = (byte)(Control_Lines | (Alert_Asserted() ? 0 : 0x20));
                    break;
                case 17: // PEC mode
                    Pec_Enabled = r[1] != 0;
                    break;
                case 18: // 96-byte block write in two parts: [addr W][cmd][part][48 or 50 bytes]
                    if (!Ack(a, reply)) break;
                    if (r[3] == 1) Block96_Part1 = Slice(r, 4, 48);
                    else if (r[3] == 2 && Block96_Part1 != null)
                    {
                        var all = new byte[98];
                        Block96_Part1.CopyTo(all, 0);
                        Array.Copy(r, 4, all, 48, 50);
                        Write(a, r[2], all);
                        Block96_Part1 = null;
                    }
                    else reply[1] = 1;
                    break;
                case 19: // 96-byte block read in two parts: [addr W][cmd][addr R][part] -> [part][48 bytes]
                    if (!Ack(a, reply)) break;
                    if (r[4] != 1 && r[4] != 2) { reply[1] = 1; break; }
                    reply[2] = r[4];
                    Array.Copy(Read(a, r[2], 96), (r[4] - 1) * 48, reply, 3, 48);
                    break;
                case 20: // I2C write: [addr W][cmd][count][data...]
                    if (!Ack(a, reply) || !Count_Fits(r[3], 60, reply)) break;
                    Pointers[a] = r[2];
                    Write(a, r[2], Slice(r, 4, r[3]));
                    break;
                case 21: // I2C read: [addr W][cmd][addr R][count] -> [data...]
                    if (!Ack(a, reply) || !Count_Fits(r[4], 62, reply)) break;
                    Pointers[a] = r[2];
                    Array.Copy(Read(a, r[2], r[4]), 0, reply, 2, r[4]);
                    break;
                case 22: // GPIO: [read mask][write data] -> [levels of the read pins]
                    Gpio = (byte)((Gpio & r[1]) | (r[2] & ~r[1]));
                    reply[2] = (byte)(Gpio & r[1]);
                    break;
                case 23: // parallel mode
                    if (Firmware_Version < new Version(1, 0, 14)) reply[1] = 1;
                    else Parallel_Mode = r[1] != 0;
                    break;
                case 24: // EEPROM write: [address hi][address lo][count][data...]
                case 25: // EEPROM read: [address hi][address lo][count] -> [data...]
                    int address = r[1] << 8 | r[2], count = r[3];
                    if (count < 1 || count > 32 || address + count > EEPROM_SIZE) { reply[1] = 1; break; }
                    if (id == 24) Array.Copy(r, 4, Eeprom, address, count);
                    else Array.Copy(Eeprom, address, reply, 2, count);
                    break;
                case 26: // pull-ups: [SDA][SCL][alert]
                    Array.Copy(r, 1, Pull_Ups, 0, 3);
                    break;
                case 27: // bus speed: 0 100 kHz, 1 400 kHz
                    Bus_Speed = r[1];
                    reply[1] = Bus_Speed;
                    break;
                case 28: // generic I2C write: [count][addr W][cmd][data...]
                    if (!Count_Fits(r[1], 62, reply) || r[1] < 2 || !Ack(r[2] >> 1, reply)) break;
                    Pointers[r[2] >> 1] = r[3];
                    if (r[1] > 2) Write(r[2] >> 1, r[3], Slice(r, 4, r[1] - 2));
                    break;
                case 29: // generic I2C read: [write count][written bytes...], [62] addr R, [63] read count
                    int target = r[62] >> 1, read_count = r[63];
                    if (!Count_Fits(read_count, 62, reply) || !Ack(target, reply)) break;
                    if (r[1] >= 2) Pointers[target] = r[3];
                    Array.Copy(Read(target, Pointer(target), read_count), 0, reply, 2, read_count);
                    break;
                case 127: // test program: the bus idles high only with SDA and SCL pulled up
                    reply[1] = (byte)(Pull_Ups[0] == 0 || Pull_Ups[1] == 0 ? 1 : 0);
                    break;
                default: // a report the firmware does not know gets no reply
                    return null;
            }
            return reply;
        }

        private static byte[] Answer(ISimulatedBusDevice device, byte id, byte[] r, byte[] reply)
        {
            try
            {
                switch (id)
                {
                    case 1: device.Send_Byte(r[2]); break;
                    case 3: case 4: device.Write(r[2], Slice(r, 3, id == 3 ? 1 : 2)); break;
                    case 5: case 6:
                        var value = device.Read(r[2]);
                        Array.Copy(value, 0, reply, 2, Math.Min(value.Length, id == 5 ? 1 : 2));
                        break;
                    case 8: if (Count_Fits(r[3], 60, reply)) device.Write(r[2], Slice(r, 4, r[3])); break;
                    case 9: Reply_Block(device.Read(r[2]), reply); break;
                }
            }
            catch (Exception) { reply[1] = 1; }
            return reply;
        }

        private bool Alert_Asserted()
        {
            return Registers.Any(r => (r.Key & 0xFF) == STATUS_BYTE && r.Value.Any(b => b != 0));
        }

        private static bool Ack(int address, byte[] reply)
        {
            reply[1] = (byte)(Is_Device_Address(address) ? 0 : 1);
            return reply[1] == 0;
        }

        private static bool Count_Fits(int count, int max, byte[] reply)
        {
            if (count <= max) return true;
            reply[1] = 1;
            return false;
        }

        private static byte[] Slice(byte[] bytes, int start, int count)
        {
            var result = new byte[count];
            Array.Copy(bytes, start, result, 0, count);
            return result;
        }

        private static int Key(int address, int page, int command)
        {
            return address << 16 | page << 8 | command;
        }

        /// <summary>
        /// PAGE itself has no page; every other command lives on the page PAGE selects.
        /// </summary>
        private byte Page(int address, byte command)
        {
            return command == PAGE ? (byte)0 : Read(address, PAGE, 1)[0];
        }

        private byte Pointer(int address)
        {
            byte pointer;
            return Pointers.TryGetValue(address, out pointer) ? pointer : (byte)0;
        }

        private byte[] Stored(int address, byte page, byte command)
        {
            byte[] value;
            return Registers.TryGetValue(Key(address, page, command), out value) ? value : new byte[0];
        }

        private byte[] Read(int address, byte command, int count)
        {
            var value = Stored(address, Page(address, command), command);
            var result = new byte[count];
            Array.Copy(value, result, Math.Min(count, value.Length));
            return result;
        }

        private void Write(int address, byte command, byte[] value)
        {
            Write(address, Page(address, command), command, value);
        }

        private void Write(int address, byte page, byte command, byte[] value)
        {
            Registers[Key(address, page, command)] = value;
        }

        private static void Reply_Block(byte[] value, byte[] reply)
        {
            int count = Math.Min(value.Length, 61);
            reply[2] = (byte)count;
            Array.Copy(value, 0, reply, 3, count);
        }
    }
}
