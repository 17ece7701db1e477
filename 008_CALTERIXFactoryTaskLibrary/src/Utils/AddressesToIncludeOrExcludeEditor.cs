using System;
using System.Linq;
using CALTERIX.Factory.Core.TaskAttributes;

namespace CALTERIX.Factory.TaskLibrary.Utils
{
    /// <summary>
    /// Edits an AddressesToIncludeOrExclude as text: "+" (only these addresses) or "-" (all except
    /// these), then the addresses, decimal or 0x hex, separated by commas or spaces (e.g. "+ 88, 0x5A");
    /// the same form ToString gives.
    /// </summary>
    public class AddressesToIncludeOrExcludeEditor : TaskPropertyEditor
    {
        public override string Text_Form { get { return "+ or - followed by addresses, e.g. \"+ 88, 90\""; } }

        public override object Parse_Text(string text)
        {
            text = text.Trim();
            if (text.Length == 0 || (text[0] != '+' && text[0] != '-'))
                throw new FormatException("Start with + (only these addresses) or - (all except these): " + text);
            var mode = text[0] == '+' ? AddressesToIncludeOrExclude.AddressMode.Only_Send_These_Addresses
                                      : AddressesToIncludeOrExclude.AddressMode.Send_All_Except_These_Addresses;
            byte[] addresses = text.Substring(1).Replace("(None)", "").Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(a => a.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? Convert.ToByte(a.Substring(2), 16) : byte.Parse(a))
                .ToArray();
            return new AddressesToIncludeOrExclude(mode, addresses);
        }

        public override string To_Text(object value) { return value.ToString(); }
    }
}
