/*
 * Finds adapters by enumerating HID devices that match one fixed vendor and product ID pair,
 * wrapping each match in its own SAADriver and returning them all in one list.
 */
using System.Collections.Generic;

namespace CALTERIX.SAA
{
    public class SAADriverFactory : IAdapterDriverFactory
    {
        protected const ushort HID_VENDOR_ID = 1105; //0x0451
        protected const ushort HID_PRODUCT_ID = 24320; //0x5F00

        public IList<IAdapterDriver> Discover()
        {
            var allAdapters = new TIList<IAdapterDriver>();
            var hidEnum = Hid.HidDeviceFactory.Enumerate(HID_VENDOR_ID, HID_PRODUCT_ID);
            foreach (Hid.HidDevice hidDevice in hidEnum)
            {
                var driver = new SAADriver(hidDevice);
                allAdapters.Add(driver);
            }
            // When no device matches, the loop adds nothing and the caller gets an empty list, not
            // null.
            return allAdapters;
        }
    }
}
