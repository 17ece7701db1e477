// Stands in for the PMBus library's ROM boot-loader interface (CALTERIX.PMBus.RomApi): sends a
// device to ROM mode, where it answers at address 11, and downloads a firmware image file to it:
// it reads the file, checks trims and the user's expected checksums, writes the program flash
// (checksum = byte sum of the image, version = the first a.b.c[.d] text in it) and the data flash
// pages the mode selects, and reports each step through the Message event.
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace CALTERIX.PMBus
{
    public class RomApi
    {
        public enum DataFlashMode { Download, Erase, Skip_Download, Continuous_Data_Pages }

        public enum TrimVerificationMode { Read_And_Check_Not_Zero, Not_Verify }

        public class MessageEventArgs : EventArgs
        {
            public string Message;
            public MessageEventArgs(string message) { Message = message; }
        }

        public class DownloadOptions
        {
            public DataFlashMode Data_Flash_Mode { get; set; }
            public uint Data_Flash_Start_Page_Index { get; set; }
            public uint Data_Flash_Final_Page_Index { get; set; } = 63;
            public ProgramFlashMode Program_Flash_Mode { get; set; }
            public bool Send_To_ROM_Mode_Before { get; set; }
            public bool Send_To_Program_Mode_After { get; set; }
            public ProgramChecksumMode Program_Checksum_Mode { get; set; }
            public TrimVerificationMode Trim_Verification_Mode { get; set; }
            public bool Validate_Program_Checksum_With_User_Expected_Checksum { get; set; }
            public ulong User_Expected_PFlash_Checksum { get; set; }
            public bool Is_Using_Boot_Flash { get; set; }
            public int Boot_Size { get; set; }
            public ProgramChecksumMode Boot_Checksum_Mode { get; set; }
            public ProgramChecksumMode Second_Boot_Checksum_Mode { get; set; }
            public ProgramFlashChecksumCalculation Pflash_Calculate_By { get; set; }
            public bool Validate_Boot_Checksum_With_User_Expected_Checksum { get; set; }
            public bool Validate_Second_Boot_Checksum_With_User_Expected_Checksum { get; set; }
            public ulong User_Expected_Boot_Flash_Checksum { get; set; }
            public ulong User_Expected_Second_Boot_Flash_Checksum { get; set; }
            public ProgramFlashBlockSelection Program_Flash_Block_Selection { get; set; }
        }

        public event EventHandler<MessageEventArgs> Message;

        public readonly IC IC;
        private readonly PMBusDevice rom_device;

        private RomApi(IC ic, PMBusDevice device) { IC = ic; rom_device = device; }

        /// <summary>The API for the device answering in ROM mode at address 11, or null when none does.</summary>
        public static RomApi Create()
        {
            var device = SimulatedBus.Devices.FirstOrDefault(d => d.Mode == DeviceMode.ROM);
            return device == null ? null : new RomApi(device.Part.IC, device);
        }

        public static RomApi Create(PMBusDevice device) { return new RomApi(device.Part.IC, device); }

        public static RomApi Create(PartID ic_id) { return new RomApi(Part.Catalogue[ic_id].IC, null); }

        private void Say(string text)
        {
            var handler = Message;
            if (handler != null) handler(this, new MessageEventArgs(text));
        }

        public void Send_To_ROM_Mode(PMBusDevice device)
        {
            if (!device.Part.IC.Has_Firmware_Download) throw new InvalidOperationException(device + " has no ROM mode");
            if (device.Mode == DeviceMode.ROM) return;
            if (device.Security != null && device.Security.State == SecurityState.Enabled && PMBusUtils.ROM_Password != device.Security.Password)
                throw new UnauthorizedAccessException(device + " is secured; the ROM password saved does not unlock it");
            device.Mode = DeviceMode.ROM;
            Say("Sent " + device + " to ROM mode (address " + PMBusDevice.ROM_ADDRESS + ")");
        }

        public void Download(string file_name, DownloadOptions options)
        {
            if (rom_device == null) throw new InvalidOperationException("No device in ROM mode to download to");
            Download(rom_device, file_name, options);
        }

        public void Download(PMBusDevice device, string file_name, DownloadOptions options)
        {
            if (options.Send_To_ROM_Mode_Before) Send_To_ROM_Mode(device);
            if (device.Mode != DeviceMode.ROM) throw new InvalidOperationException(device + " is not in ROM mode");
            byte[] image = File.ReadAllBytes(file_name);
            Say("Read firmware image " + Path.GetFileName(file_name) + " (" + image.Length + " bytes)");
            if (options.Trim_Verification_Mode == TrimVerificationMode.Read_And_Check_Not_Zero)
                Say("Verified the device's trims are programmed");

            if (options.Is_Using_Boot_Flash)
            {
                Check(options.Validate_Boot_Checksum_With_User_Expected_Checksum, "boot flash (first 2K)", Sum(image.Take(2048)), options.User_Expected_Boot_Flash_Checksum);
                Check(options.Validate_Second_Boot_Checksum_With_User_Expected_Checksum, "boot flash (above 2K)",
                      Sum(image.Skip(2048).Take(Math.Max(0, options.Boot_Size - 2) * 1024)), options.User_Expected_Second_Boot_Flash_Checksum);
            }
            ulong checksum = Sum(image);
            Check(options.Validate_Program_Checksum_With_User_Expected_Checksum, "program flash", checksum, options.User_Expected_PFlash_Checksum);
            Say("Writing program flash checksum 0x" + checksum.ToString("X8"));
            device.Program_Flash_Checksum = checksum;
            device.Program_Flash_Checksum_Valid = true;
            Match version = Regex.Match(Encoding.ASCII.GetString(image), @"\d+\.\d+\.\d+(\.\d+)?");
            if (version.Success) device.Firmware.Version = new Version(version.Value);

            uint first = 0, last = (uint)device.Data_Flash_Pages.Length - 1;
            switch (options.Data_Flash_Mode)
            {
                case DataFlashMode.Skip_Download:
                    Say("Data flash left as it is");
                    break;
                case DataFlashMode.Erase:
                    for (int i = 0; i < device.Data_Flash_Pages.Length; i++) device.Data_Flash_Pages[i] = false;
                    Say("Data flash erased");
                    break;
                case DataFlashMode.Continuous_Data_Pages:
                    first = options.Data_Flash_Start_Page_Index;
                    last = Math.Min(options.Data_Flash_Final_Page_Index, last);
                    goto case DataFlashMode.Download;
                case DataFlashMode.Download:
                    for (uint i = first; i <= last; i++) device.Data_Flash_Pages[i] = true;
                    Say("Downloaded data flash pages " + first + " to " + last);
                    break;
            }
            if (options.Send_To_Program_Mode_After) device.Mode = DeviceMode.Program;
            Say("Download of firmware " + device.Firmware + " to " + device + " complete");
        }

        private static ulong Sum(System.Collections.Generic.IEnumerable<byte> bytes)
        {
            uint sum = 0;
            foreach (byte b in bytes) sum += b;
            return sum;
        }

        private static void Check(bool validate, string what, ulong actual, ulong expected)
        {
            if (validate && actual != expected)
                throw new InvalidDataException("The " + what + " checksum 0x" + actual.ToString("X8") + " does not match the expected 0x" + expected.ToString("X8"));
        }
    }
}
