/*
 * Finds attached HID devices whose vendor and product IDs both match this class's two constants,
 * wraps each in an SAADriver and returns them as adapter drivers.
 */
using Hid;
using System.Collections;
using System.Collections.Generic;

namespace CALTERIX.SAA
{
  public class SAADriverFactory : IAdapterDriverFactory
  {
    protected const ushort HID_VENDOR_ID = 1105;
    protected const ushort HID_PRODUCT_ID = 24320;

    public IList<IAdapterDriver> Discover()
    {
      // Enumerates the live devices and passes them to the array overload, which does the
      // filtering.
      return this.Discover(HidDeviceFactory.Enumerate());
    }

    public IList<IAdapterDriver> Discover(HidDevice[] devices)
    {
      TIList<IAdapterDriver> adapters = new TIList<IAdapterDriver>();
      // A null array gives an empty list instead of an exception.
      if (devices != null)
      {
        foreach (HidDevice device in devices)
        {
          if (device.VendorID == HID_VENDOR_ID && device.ProductID == HID_PRODUCT_ID)
          {
            SAADriver newAdapter = new SAADriver(device);
            adapters.Add(newAdapter);
          }
        }
      }
      return adapters;
    }
  }
}
