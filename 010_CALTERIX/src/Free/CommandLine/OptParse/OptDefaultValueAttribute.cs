/*
 * Exposes each DefaultValueAttribute constructor form under this name, so a default can be given
 * as a primitive, a string, an object, or a type plus a string. No AttributeUsage is declared
 * here, so the base class's usage applies.
 */
using System;
using System.ComponentModel;

namespace Free.CommandLine.OptParse
{
    public class OptDefaultValueAttribute : DefaultValueAttribute
    {
        public OptDefaultValueAttribute(bool value) : base(value)
        {
        }

        public OptDefaultValueAttribute(byte value) : base(value)
        {
        }

        public OptDefaultValueAttribute(char value) : base(value)
        {
        }

        public OptDefaultValueAttribute(double value) : base(value)
        {
        }

        public OptDefaultValueAttribute(float value) : base(value)
        {
        }

        public OptDefaultValueAttribute(int value) : base(value)
        {
        }

        public OptDefaultValueAttribute(long value) : base(value)
        {
        }

        public OptDefaultValueAttribute(object value) : base(value)
        {
        }

        public OptDefaultValueAttribute(short value) : base(value)
        {
        }

        public OptDefaultValueAttribute(string value) : base(value)
        {
        }

        /// <summary>
        /// The base class converts the string into the given type when the attribute is built.
        /// </summary>
        public OptDefaultValueAttribute(Type type, string value) : base(type, value)
        {
        }
    }
}
