using System;
using CALTERIX.Factory.Core.TaskAttributes;

namespace CALTERIX.Factory.CustomerTypes
{
    /// <summary>
    /// Which entry of a project file configures the current device: the one with its part ID at any
    /// address, the one with its part ID and address, or the one at a given address.
    /// Public fields and a parameterless constructor keep the type serializable.
    /// </summary>
    [Serializable]
    public class ConfigValue
    {
        public ConfigOption Config_Option;

        /// <summary>Used with Specific_Address.</summary>
        public int Specific_Address;

        public ConfigValue() { }

        public ConfigValue(ConfigOption config_option, int specific_address)
        {
            Config_Option = config_option;
            Specific_Address = specific_address;
        }

        public override string ToString()
        {
            return Config_Option == ConfigOption.Specific_Address ? Config_Option + ":" + Specific_Address : Config_Option.ToString();
        }

        [Serializable]
        public enum ConfigOption { Any_Address_MatchAll_Part_IDs, Matching_Address_Only, Specific_Address }
    }

    /// <summary>Edits a ConfigValue as text: an option name, with ":address" after Specific_Address (e.g. Specific_Address:88).</summary>
    public class ConfigValueEditor : TaskPropertyEditor
    {
        public override string Text_Form { get { return "Any_Address_MatchAll_Part_IDs, Matching_Address_Only or Specific_Address:<address>"; } }

        public override object Parse_Text(string text)
        {
            string[] parts = text.Split(':');
            var option = (ConfigValue.ConfigOption)Enum.Parse(typeof(ConfigValue.ConfigOption), parts[0].Trim(), true);
            if (option == ConfigValue.ConfigOption.Specific_Address && parts.Length < 2)
                throw new FormatException("Specific_Address needs an address, e.g. Specific_Address:88");
            return new ConfigValue(option, parts.Length > 1 ? int.Parse(parts[1].Trim()) : 0);
        }

        public override string To_Text(object value) { return value.ToString(); }
    }
}
