/*
 * Marks a property or field, at most once, with an OptValType fixed at construction. ValueType is
 * optional, is set as a named argument and stays null otherwise.
 */
using System;

namespace Free.CommandLine.OptParse
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false, Inherited = true)]
    public class OptDefAttribute : Attribute
    {
        private OptValType _optionValueType;
        private Type _valueType;

        public OptDefAttribute(OptValType optionValueType)
        {
            _optionValueType = optionValueType;
        }

        public Type ValueType
        {
            get { return _valueType; }
            set { _valueType = value; }
        }

        public OptValType OptionValueType
        {
            get { return _optionValueType; }
        }
    }
}
