using System.IO;

namespace CALTERIX.SAA.Properties
{
    /// <summary>
    /// The library's binary resources, embedded under their own names (see the resource ItemGroup
    /// in CALTERIX.csproj). Each property returns a fresh copy of the bytes, or null when the
    /// resource is not embedded.
    /// </summary>
    internal static class Resources
    {
        /// <summary>USB2GPIOv2.dll for 64-bit processes.</summary>
        internal static byte[] USB2GPIOv264 => Get("USB2GPIOv264");

        /// <summary>USB2GPIOv2.dll for 32-bit processes.</summary>
        internal static byte[] USB2GPIOv232 => Get("USB2GPIOv232");

        /// <summary>
        /// The SAA adapter's firmware images, which can't be had: blank placeholders (8 KiB of
        /// 0xFF, an erased EEPROM) that SAADriver's download and verify run on.
        /// </summary>
        internal static byte[] usb_saa_v1_0_10_bin => Blank_SAA_Firmware();
        internal static byte[] usb_saa_v1_0_11_bin => Blank_SAA_Firmware();
        internal static byte[] usb_saa_v1_0_13_bin => Blank_SAA_Firmware();
        internal static byte[] usb_saa_v1_0_14_bin => Blank_SAA_Firmware();

        private static byte[] Blank_SAA_Firmware()
        {
            byte[] image = new byte[8 * 1024];
            for (int i = 0; i < image.Length; i++) image[i] = 0xFF;
            return image;
        }

        private static byte[] Get(string name)
        {
            using (Stream s = typeof(Resources).Assembly.GetManifestResourceStream(name))
            {
                if (s == null)
                {
                    return null;
                }
                MemoryStream m = new MemoryStream();
                s.CopyTo(m);
                return m.ToArray();
            }
        }
    }
}
