/*
 * Holds a device-address list and a mode that says whether only those addresses are sent to or all
 * others are, and formats both as a short summary string.
 */
using System;
using System.Collections.Generic;

namespace CALTERIX.Factory.TaskLibrary
{
    [Serializable]
    public class AddressesToIncludeOrExclude
    {
        public AddressMode Address_Mode;

        /// <summary>
        /// Device addresses to be included or excluded ACCORDING to the Address_Mode
        /// </summary>
        public byte[] Addresses;

        public AddressesToIncludeOrExclude() { }
        
        public AddressesToIncludeOrExclude
            (AddressMode address_mode, params byte[] addresses)
        {
            this.Address_Mode = address_mode;
            // Copying into a new array keeps later changes to the caller's array from altering
            // this instance.
            this.Addresses = new byte[addresses.Length];
            addresses.CopyTo(this.Addresses, 0);
        }

        public override string ToString()
        {
            string s = string.Empty;

            // A mode value outside the two named members leaves the prefix empty.
            switch (Address_Mode)
            {
                case AddressMode.Only_Send_These_Addresses:
                    s = "+";
                    break;
                case AddressMode.Send_All_Except_These_Addresses:
                    s = "-";
                    break;
            }

            if (Addresses == null || Addresses.Length == 0)
            {
                s += " (None)";
            }
            else
            {
                for (int i = 0; i < Addresses.Length; i++)
                {
                    s += " " + Addresses[i] + ",";
                }

                if (Addresses.Length > 0)
                {
                    // Example: Only_Send_These_Addresses with 3 and 7 builds "+ 3, 7," and the
                    // trailing comma is dropped, giving "+ 3, 7".
                    s = s.Remove(s.Length - 1); //Remove the comma
                }
            }
            return s;
        }

        [Serializable]
        public enum AddressMode
        { Only_Send_These_Addresses, Send_All_Except_These_Addresses }
    }
}
