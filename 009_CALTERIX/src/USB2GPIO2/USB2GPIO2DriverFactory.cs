using System.Linq;
using Hid;

namespace CALTERIX.SAA {
	/// <summary>
	/// The drivers USB2GPIOFactory has made, one per board, so that discovering again reuses the
	/// driver of a board it already knows.
	/// </summary>
	public class USB2GPIODrivers : TIList<USB2GPIODriver> {
		/// <summary>
		/// The driver of the board at the device's path, or null.
		/// </summary>
		public USB2GPIODriver Find(HidDevice device) {
			return this.FirstOrDefault(driver => driver.USB_Pathname == device.Pathname);
		}
	}
}
