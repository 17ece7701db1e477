// Stands in for the factory host SDK's script exceptions (CALTERIX.Factory.Core): a task throws
// FactoryScriptErrorException to fail the script and FactoryScriptCancelledException when the
// operator cancels.
using System;

namespace CALTERIX.Factory.Core
{
    public class FactoryScriptErrorException : Exception
    {
        public FactoryScriptErrorException(string message) : base(message) { }
        /// <summary>The message's {} placeholders take the arguments in turn (StringUtils.Format).</summary>
        public FactoryScriptErrorException(string format, params object[] args) : base(StringUtils.Format(format, args)) { }
    }

    public class FactoryScriptCancelledException : Exception
    {
        public FactoryScriptCancelledException(string message) : base(message) { }
    }
}
