/*
 * Finds USB HID devices matching one vendor and product ID pair and wraps each in a
 * USB2GPIODriver, reusing drivers kept from earlier calls. The constructor loads USB2GPIOv2.dll
 * from the entry assembly's folder. Discover() enumerates every HID device and passes the array to
 * Discover(devices), which builds the result list.
 */
using Hid;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace CALTERIX.SAA
{
    public class USB2GPIOFactory : IAdapterDriverFactory
    {
        /// <summary>
        /// A device is wrapped only when both this ID and the product ID match.
        /// </summary>
        protected const UInt16 HID_VENDOR_ID = 0x1CBE;
        protected const UInt16 HID_PRODUCT_ID = 0x0101;

        [DllImport("kernel32.dll")]
        public static extern IntPtr LoadLibrary(string dllToLoad);

        public class HidDeviceInfo
        {
            int interface_number;
        }

        /// <summary>
        /// Kept across Discover calls so a device found earlier gets back the same driver object.
        /// </summary>
        public USB2GPIODrivers Drivers = new USB2GPIODrivers();

        public USB2GPIOFactory()
        {
            ///Load USB2GPIOv2.dll
            Assembly asm = Assembly.GetEntryAssembly();
            // GetEntryAssembly can return null, and then no library is loaded.
            if (asm != null)
            {
                String strExeFilePath = Path.GetDirectoryName(asm.Location);

                String strPathDelimiter = @"\";
                String strUSB2GPIODll = strExeFilePath + strPathDelimiter + "USB2GPIOv2.dll";
                USB2GPIOFactory.LoadLibrary(strUSB2GPIODll);
            }
        }

        public IList<IAdapterDriver> Discover()
        {
            // Discover all HID devices in the system
            Hid.HidDevice[] devices = Hid.HidDeviceFactory.Enumerate();

            return Discover(devices);

        }

        public IList<IAdapterDriver> Discover(HidDevice[] devices)
        {
            IList<IAdapterDriver> lHidDrivers = new TIList<IAdapterDriver>();

            if (devices != null)
            {
                // Numbers new drivers from 1 on each call. It advances only when a driver is
                // created, so reused drivers take no number.
                int iDevice = 1;
                foreach (HidDevice aDevice in devices)
                {
                    if ((aDevice.VendorID == HID_VENDOR_ID) &&
                        (aDevice.ProductID == HID_PRODUCT_ID))
                    {
                        USB2GPIODriver d = Drivers.Find(aDevice);
                        if (d != null)
                        {
                            // A handle of zero or less counts as not connected. A failed Connect
                            // is swallowed, so the driver is still returned.
                            if (!(d.Handle > 0))
                            {
                                try
                                {
                                    d.Connect();
                                }
                                catch (Exception)
                                {
                                    //Do nothing.
                                }
                            }

                            lHidDrivers.Add(d);
                        }
                        else
                        {
                            USB2GPIODriver aDriver = new USB2GPIODriver(aDevice, iDevice);
                            if (aDriver != null)
                            {
                                lHidDrivers.Add(aDriver);
                                iDevice++;
                                // Registering the driver lets later calls find it instead of
                                // creating a duplicate.
                                Drivers.Add(aDriver);
                            }
                        }
                    }
                }
            }
            return lHidDrivers;
        }

    }
}
