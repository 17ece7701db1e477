/*
 * Holds a three-part version number in public fields and formats it as dotted text; Major 1, Minor
 * 4, Patch 0 gives "1.4.0", and the parameterless constructor gives "0.0.0".
 */
namespace CALTERIX.SAA
{   
    public class AdapterVersion
    {
        public int Major;

        public int Minor;

        public int Patch;

        public override string ToString()
        {
            return Major.ToString() + "." + Minor.ToString() + "." + Patch.ToString();
        }

        public AdapterVersion () {}

        public AdapterVersion(int major, int minor, int patch)
        {
            this.Major = major;
            this.Minor = minor;
            this.Patch = patch;
        }
    }
}
