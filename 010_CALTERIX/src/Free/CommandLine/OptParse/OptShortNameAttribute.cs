/*
 * Stores a single char name, fixed at construction; several may be stacked on one property or
 * field, and they are inherited.
 */
using System;

namespace Free.CommandLine.OptParse
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true, Inherited = true)]
    public class OptShortNameAttribute : Attribute
    {
        private char _name;

        public OptShortNameAttribute(char name)
        {
            _name = name;
        }

        public char Name
        {
            get { return _name; }
        }
    }
}
