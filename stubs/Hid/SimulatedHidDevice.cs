// Stands in for the USB HID devices the SMBus adapter drivers look for, which can't be had here:
// the USB-TO-GPIO2 board (VID 0x1CBE, PID 0x0101), whose HID side only names it, and the SAA
// adapter (SimulatedSaaAdapter). Attach and Detach play plugging the cable in and out.
using System;
using Hid.Win32;

namespace Hid.Simulation
{
    public class SimulatedHidDevice
    {
        /// <summary>
        /// The board's bus I/O goes through its native library (the libUSB2GPIOv2 stand-in), so
        /// its HID interface answers no report. It is absent when USB2GPIO_BOARDS is "0", as the
        /// native stand-in's board is.
        /// </summary>
        public static readonly SimulatedHidDevice USB2GPIO_Board = new SimulatedHidDevice(
            @"\\?\hid#vid_1cbe&pid_0101#SIM00001#{4d1e55b2-f16f-11cf-88cb-001111000030}", 0x1CBE, 0x0101,
            Environment.GetEnvironmentVariable("USB2GPIO_BOARDS") != "0");

        public static readonly SimulatedSaaAdapter SAA_Adapter = new SimulatedSaaAdapter();

        public static readonly SimulatedHidDevice[] All = { SAA_Adapter, USB2GPIO_Board };

        public SimulatedHidDevice(string pathname, ushort vendor_id, ushort product_id, bool attached)
        {
            Pathname = pathname;
            VendorID = vendor_id;
            ProductID = product_id;
            Is_Attached = attached;
        }

        public string Pathname { get; private set; }
        public ushort VendorID { get; private set; }
        public ushort ProductID { get; private set; }
        public bool Is_Attached { get; private set; }

        public void Detach()
        {
            if (!Is_Attached) return;
            Is_Attached = false;
            Win32DeviceSet.Raise_Change(this, HidDevice.ChangeID.Detached);
        }

        public void Attach()
        {
            if (Is_Attached) return;
            Is_Attached = true;
            Win32DeviceSet.Raise_Change(this, HidDevice.ChangeID.Attached);
        }

        /// <summary>
        /// Returns the 64-byte reply to a 64-byte report, or null when the device gives none.
        /// </summary>
        protected internal virtual byte[] Answer(byte[] report)
        {
            return null;
        }
    }
}
