// Stands in for the factory host SDK's EquipmentAttribute (CALTERIX.Factory.Core): marks the
// constructor of an instrument driver so the host lists it in its equipment catalogue.
using System;

namespace CALTERIX.Factory.Core
{
    [AttributeUsage(AttributeTargets.Constructor)]
    public class EquipmentAttribute : Attribute
    {
        public enum EquipmentType { MultiMeter, Load, DCLoad, Power_Supply }

        public EquipmentType Type { get; }
        public string Version { get; }
        public string Change_Note { get; }

        public EquipmentAttribute(EquipmentType type, string version, string change_note)
        {
            Type = type;
            Version = version;
            Change_Note = change_note;
        }
    }
}
