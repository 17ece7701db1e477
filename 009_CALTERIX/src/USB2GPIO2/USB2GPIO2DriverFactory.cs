using System.Collections.Generic;
using Free.Hid;
using CALTERIX.SAA;

namespace CALTERIX.USB2GPIO2 {
	/// <summary>
	/// Each HID device matching the adapter's vendor and product ID becomes one driver; an empty
	/// list means no adapter is attached.
	/// </summary>
	public class USB2GPIO2DriverFactory : IAdapterDriverFactory {
		protected const ushort HID_VENDOR_ID = 0x1CBE;
		protected const ushort HID_PRODUCT_ID = 0x0101;

		public IList<IAdapterDriver> Discover() {
			var devices = new ElleNix<IAdapterDriver>();
			var enumView = HidDeviceFactory.Enumerate(HID_VENDOR_ID, HID_PRODUCT_ID);
			foreach (HidDevice dev in enumView) {
				var driver = new USB2GPIO2Driver(dev);
				devices.Add(driver);
			}
			return devices;
		}
	}
}
