/*
 * Stores a name string, fixed at construction; several may be stacked on one property or field,
 * and they are inherited.
 */
using System;

namespace Free.CommandLine.OptParse
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true, Inherited = true)]
    public class OptLongNameAttribute : Attribute
    {
        private string _name;

        public OptLongNameAttribute(string name)
        {
            _name = name;
        }

        public string Name
        {
            get { return _name; }
        }
    }
}
