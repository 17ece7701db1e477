// Stands in for the HID library's device description and enumeration (Hid.HidDevice,
// Hid.HidDeviceFactory). No USB HID device can be had here: enumeration lists the simulated
// adapters of SimulatedHidDevice.All that are attached.
using System;
using System.IO;
using System.Linq;
using Hid.Simulation;
using Hid.Win32;

namespace Hid
{
    /// <summary>
    /// One HID interface, named by its device path.
    /// </summary>
    public class HidDevice
    {
        public HidDevice(string pathname, ushort vendor_id, ushort product_id)
        {
            Pathname = pathname;
            VendorID = vendor_id;
            ProductID = product_id;
        }

        public string Pathname { get; private set; }
        public ushort VendorID { get; private set; }
        public ushort ProductID { get; private set; }

        /// <summary>
        /// The drivers name the same two changes differently; the aliases let each keep its names.
        /// </summary>
        public enum ChangeID
        {
            Attached,
            Detached,
            Attach = Attached,
            Reattached = Attached,
            Detach = Detached
        }

        public class DeviceChangeEventArgs : EventArgs
        {
            public ChangeID Change;
        }
    }

    public static class HidDeviceFactory
    {
        /// <summary>
        /// Opens every attached device; each call returns new device objects.
        /// </summary>
        public static HidDevice[] Enumerate()
        {
            return SimulatedHidDevice.All.Where(d => d.Is_Attached).Select(d => (HidDevice)new Win32DeviceSet(d)).ToArray();
        }

        /// <summary>
        /// Opens the device at a path, attached or not; an unknown path throws IOException.
        /// </summary>
        public static HidDevice CreateDevice(string pathname)
        {
            var device = SimulatedHidDevice.All.FirstOrDefault(d => d.Pathname == pathname);
            if (device == null) throw new IOException("no HID device at " + pathname);
            return new Win32DeviceSet(device);
        }
    }
}
