/*
 * Reuses DescriptionAttribute for text that EnumDescriptorReader reads from enum members.
 */
using System.ComponentModel;

namespace Free.CommandLine.OptParse
{
    public class OptDescriptionAttribute : DescriptionAttribute
    {
        public OptDescriptionAttribute(string description) : base(description)
        {
        }
    }
}
