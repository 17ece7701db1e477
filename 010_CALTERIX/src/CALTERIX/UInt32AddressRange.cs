/*
 * Represents an inclusive range of 32-bit addresses that can be built from a "start-end" string,
 * from a start and size, or from explicit endpoints. It can then be used to test whether an
 * address falls inside it and to report its size.
 */
using System;
using Com.Elbetec;
using System.Text.RegularExpressions;

namespace CALTERIX;

[Serializable]
/// <summary>
///
/// Specialized range to hold addresses
///
/// Takes - account overflow but not inverted ranges (hi to lo)
///
/// </summary>
public class UInt32AddressRange {
    public UInt32 Start_Address;
    public UInt32 End_Address;
    /// <summary>
    ///
    /// return length including both endpoints
    ///
    /// </summary>
    public UInt32 Size {
        // Counts both endpoints: 0x200 to 0x2FF gives 0xFF + 1 = 256.
        get { return End_Address - Start_Address + 1; }
    }

    public UInt32AddressRange () {}

    public UInt32AddressRange (string range_string) {
        // The first group is greedy, so the text splits at its last hyphen: "0x200-0x2FF" yields
        // "0x200" and "0x2FF".
        Match match = Regex.Match (range_string, "(.+)-(.+)");
        if (!match.Success) throw (new TIException ("'{}' was not in expected 0x200-0x2FF style input", range_string));
        try {
            // Each endpoint is parsed in its own try block, so the error message says which one
            // failed.
            Start_Address = BitUtils.To_UInt32 (match.Result ("$1"));
        } catch (Exception e) {
            throw new TIException ("error parsing start address: {}", e.Message);
        }
        try {
            End_Address = BitUtils.To_UInt32 (match.Result ("$2"));
        } catch (Exception e) {
            throw new TIException ("error parsing end address: {}", e.Message);
        }
    }

    public static UInt32AddressRange From_Size  (UInt32 start_address, UInt32 size) {
        var ret = new UInt32AddressRange ();
        ret.Set_From_Size (start_address, size);
        return ret;
    }

    public static UInt32AddressRange From_Range (UInt32 start_address, UInt32 end_address) {
        var ret = new UInt32AddressRange ();
        ret.Set_From_Range (start_address, end_address);
        return ret;
    }

    /// <summary>
    ///
    /// return whether `address` is between or equal to the startig and endign address ranges
    ///
    /// </summary>
    public bool Is_Valid_Address (UInt32 address) {
        // Both ends are inclusive, matching how Size counts them.
        return (address >= Start_Address && address <= End_Address);
    }

    public void Set_From_Size (UInt32 start_address, UInt32 size) {
        Start_Address = start_address;
        // This is the inverse of Size: start 0x200 with size 256 gives End 0x2FF.
        End_Address = start_address + size - 1;
    }

    public void Set_From_Range (UInt32 start_address, UInt32 end_address) {
        Start_Address = start_address;
        End_Address = end_address;
    }

    public override string ToString () {
        return StringUtils.Format ("Start:0x{:X8}, End:0x{:X8}, Size:{}", Start_Address, End_Address, Size, StringUtils.Pluralize ((double) Size, "byte", true));
    }

} // ===============================================================================================
