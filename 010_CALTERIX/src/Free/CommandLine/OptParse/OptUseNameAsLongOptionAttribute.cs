/*
 * Stores one bool, fixed at construction and read through UseName, allowed at most once per
 * property or field and inherited by derived members.
 */
using System;

namespace Free.CommandLine.OptParse
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false, Inherited = true)]
    public class OptUseNameAsLongOptionAttribute : Attribute
    {
        private bool _useName;

        public OptUseNameAsLongOptionAttribute(bool useName)
        {
            _useName = useName;
        }

        public bool UseName
        {
            get { return _useName; }
        }
    }
}
