// Stands in for the factory host SDK's FactoryInstrumentationException (CALTERIX.Factory.Core):
// what a driver throws when an instrument reports an error.
using System;

namespace CALTERIX.Factory.Core
{
    public class FactoryInstrumentationException : Exception
    {
        public FactoryInstrumentationException(string message) : base(message) { }
        public FactoryInstrumentationException(string message, Exception inner) : base(message, inner) { }
    }
}
