/*
 * Stores a label string, fixed at construction, that may be applied several times to one property
 * or field and is inherited.
 */
using System;

namespace Free.CommandLine.OptParse
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true, Inherited = true)]
    public class OptArgumentLabelAttribute : Attribute
    {
        private string _Label;

        public OptArgumentLabelAttribute(string label)
        {
            _Label = label;
        }

        public string Label
        {
            get { return _Label; }
        }
    }
}
