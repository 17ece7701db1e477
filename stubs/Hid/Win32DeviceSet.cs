// Stands in for the HID library's Win32 device set (Hid.Win32.Win32DeviceSet): the open handle
// to one physical device, its interfaces, report exchange and attach/detach notification. Reports
// go to the simulated device behind the path instead of the Win32 HID API.
using System;
using System.Collections.Generic;
using Hid.Simulation;

namespace Hid.Win32
{
    public class Win32DeviceSet : HidDevice, IDisposable
    {
        private static readonly List<Win32DeviceSet> Open_Sets = new List<Win32DeviceSet>();

        private readonly SimulatedHidDevice Simulated;
        private readonly List<HidDevice> Unallocated = new List<HidDevice>();
        private readonly Dictionary<int, HidDevice> Allocated = new Dictionary<int, HidDevice>();
        private bool Disposed;

        public event EventHandler<DeviceChangeEventArgs> DeviceChange;

        internal Win32DeviceSet(SimulatedHidDevice device)
            : base(device.Pathname, device.VendorID, device.ProductID)
        {
            Simulated = device;
            // The simulated adapters have one HID interface each.
            Unallocated.Add(new HidDevice(device.Pathname, device.VendorID, device.ProductID));
            lock (Open_Sets) Open_Sets.Add(this);
        }

        /// <summary>
        /// Interfaces of this device not yet given a slot with AddDevice.
        /// </summary>
        public HidDevice[] UnallocatedDevices { get { return Unallocated.ToArray(); } }

        public void AddDevice(int slot, HidDevice device)
        {
            if (!Unallocated.Remove(device)) throw new ArgumentException("the interface is not an unallocated interface of " + Pathname);
            Allocated[slot] = device;
        }

        public bool Is_Attached { get { return !Disposed && Simulated.Is_Attached; } }

        /// <summary>
        /// Sends one 64-byte report through the interface in the slot and returns the 64-byte
        /// reply. A device that gives no reply (detached, or a report it does not know) ends in a
        /// TimeoutException, as the wait for the reply would.
        /// </summary>
        public byte[] WriteRead(int slot, byte[] report, int timeout)
        {
            if (Disposed) throw new ObjectDisposedException(Pathname);
            if (!Allocated.ContainsKey(slot)) throw new InvalidOperationException("no interface in slot " + slot + " of " + Pathname);
            if (report == null || report.Length != 64) throw new ArgumentException("a report has 64 bytes");
            var reply = Simulated.Is_Attached ? Simulated.Answer(report) : null;
            if (reply == null) throw new TimeoutException("no reply from " + Pathname);
            return reply;
        }

        /// <summary>
        /// Tells every open set of the device about the change. Handlers may dispose their set
        /// and open a new one, so a copy of the list is walked.
        /// </summary>
        internal static void Raise_Change(SimulatedHidDevice device, ChangeID change)
        {
            Win32DeviceSet[] sets;
            lock (Open_Sets) sets = Open_Sets.ToArray();
            foreach (var set in sets)
            {
                var handler = set.DeviceChange;
                if (set.Simulated == device && !set.Disposed && handler != null)
                    handler(set, new DeviceChangeEventArgs { Change = change });
            }
        }

        public void Dispose()
        {
            Disposed = true;
            lock (Open_Sets) Open_Sets.Remove(this);
        }
    }
}
