// Stands in for the PMBus library's bus scanner (CALTERIX.PMBus.PMBusScanner): probes every
// address of the simulated bus and lists the devices that answer, with their DEVICE_ID; a device
// found in ROM mode at address 11 can be told to run its program (Execute_Program_11).
using System;
using System.Collections.Generic;
using System.Linq;

namespace CALTERIX.PMBus
{
    public class PMBusScanner
    {
        public class ScanMessageEventArgs : EventArgs
        {
            public string Message;
            public ScanMessageEventArgs(string message) { Message = message; }
        }

        public class FoundDevice
        {
            public byte Address;
            public PartID Part_ID;
            public string Device_ID;
        }

        public class FoundList : List<FoundDevice> { }

        public event EventHandler<ScanMessageEventArgs> ScanMessage;
        public bool Scan_For_DEVICE_ID;
        public bool Execute_Program_11;

        private void Say(string text)
        {
            var handler = ScanMessage;
            if (handler != null) handler(this, new ScanMessageEventArgs(text));
        }

        public FoundList Scan()
        {
            var found = new FoundList();
            foreach (var device in SimulatedBus.Devices.Where(d => d.Mode == DeviceMode.ROM))
            {
                Say("Device in ROM mode at address " + PMBusDevice.ROM_ADDRESS + (Execute_Program_11 ? "; executing its program" : ""));
                if (Execute_Program_11) device.Mode = DeviceMode.Program;
            }
            for (int address = 1; address < 128; address++)
            {
                var device = SimulatedBus.Devices.FirstOrDefault(d => d.Address == address && d.Mode == DeviceMode.Program);
                if (device == null) continue;
                var entry = new FoundDevice { Address = device.Address, Part_ID = device.Part_ID };
                if (Scan_For_DEVICE_ID) entry.Device_ID = device.Commands.DEVICE_ID().Latest;
                found.Add(entry);
                Say("Found " + device.Part_Name + " at address " + address + (entry.Device_ID != null ? ", DEVICE_ID " + entry.Device_ID : ""));
            }
            return found;
        }
    }

    public static class PMBusUtils
    {
        /// <summary>The password that lets a secured device be sent from program to ROM mode.</summary>
        public static string ROM_Password;

        /// <summary>Scales every pause; the simulated device settles at once, so a host may shorten waits.</summary>
        public static double Pause_Scale = 1.0;

        public static void Pause(int milliseconds)
        {
            int ms = (int)(milliseconds * Pause_Scale);
            if (ms > 0) System.Threading.Thread.Sleep(ms);
        }
    }

    public static class PMBusAPI
    {
        /// <summary>Command codes that replace the standard ones, for parts whose firmware moved a command.</summary>
        public static readonly Dictionary<CommandID, byte> Override_Command_Dictionary = new Dictionary<CommandID, byte>();

        /// <summary>The passwords of the customer feature modes this installation knows.</summary>
        public static readonly Dictionary<string, CustomerFeatureMode> Customer_Feature_Passwords = new Dictionary<string, CustomerFeatureMode>();

        public static CustomerFeatureMode Customer_Feature_Mode { get; private set; }

        public static CustomerFeatureMode Enable_Customer_Feature_Mode(string password)
        {
            CustomerFeatureMode mode;
            if (password != null && Customer_Feature_Passwords.TryGetValue(password, out mode)) Customer_Feature_Mode = mode;
            else mode = CustomerFeatureMode.None;
            return mode;
        }
    }
}
