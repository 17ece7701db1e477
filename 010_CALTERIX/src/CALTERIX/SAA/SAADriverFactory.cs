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
      return this.Discover(HidDeviceFactory.Enumerate());
    }

    public IList<IAdapterDriver> Discover(HidDevice[] devices)
    {
      TIList<IAdapterDriver> elleNix = new TIList<IAdapterDriver>();
      // A null device array yields an empty list instead of an exception.
      if (devices != null)
      {
        foreach (HidDevice device in devices)
        {
          // The literal numbers here repeat HID_VENDOR_ID and HID_PRODUCT_ID, so editing the
          // constants alone does not change which devices match.
          if ((int) device.VendorID == 1105 && (int) device.ProductID == 24320)
          {
            SAADriver newAdapter = new SAADriver(device);
            elleNix.Add((IAdapterDriver) newAdapter);
          }
        }
      }
      return (IList<IAdapterDriver>) elleNix;
    }
  }
}
