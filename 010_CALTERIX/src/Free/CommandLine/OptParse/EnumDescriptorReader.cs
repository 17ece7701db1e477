/*
 * Turns enum members into display text by reflection, returning a member's OptDescriptionAttribute
 * text when present and its name otherwise. Both methods skip the first entry of GetFields. For an
 * enum type, that entry is expected to be the instance field holding the underlying value rather
 * than a named member.
 */
using System;
using System.Reflection;

namespace Free.CommandLine.OptParse
{
    public sealed class EnumDescriptorReader
    {
        private EnumDescriptorReader()
        {
        }

        public static string GetEnumFieldDescription(Enum val)
        {
            var fields = val.GetType().GetFields();
            string selected = Enum.GetName(val.GetType(), val);
            // Matching is by name, so values that Enum.GetName cannot name, such as undefined
            // numbers, match nothing and yield "".
            for (int i = 0; i < fields.Length - 1; i++)
            {
                var field = fields[i + 1];
                if (field.Name.Equals(selected))
                {
                    var myDescAttr = Attribute.GetCustomAttribute(field, typeof(OptDescriptionAttribute)) as OptDescriptionAttribute;
                    if (myDescAttr != null)
                        return myDescAttr.Description;
                    if (field.Name.Equals(selected))
                        return field.Name;
                }
            }

            return "";
        }

        public static string[] GetEnumFieldDescriptions(Type enumType)
        {
            var fields = enumType.GetFields();
            // One slot per named member, in reflection order; e.g. members A and B, with B
            // described as "Bee", give {"A", "Bee"}.
            var descriptions = new string[fields.Length - 1];
            for (int i = 0; i < fields.Length - 1; i++)
            {
                var field = fields[i + 1];
                var myDescAttr = Attribute.GetCustomAttribute(field, typeof(OptDescriptionAttribute)) as OptDescriptionAttribute;
                if (myDescAttr != null)
                    descriptions[i] = myDescAttr.Description;
                else
                    descriptions[i] = field.Name;
            }

            return descriptions;
        }
    }
}
