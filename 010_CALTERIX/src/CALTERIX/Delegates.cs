/*
 * Holds three delegate types for callbacks with no arguments, a sender, or a sender plus
 * arguments.
 */
namespace CALTERIX
{
    public class Delegates
    {
        public Delegates()
        { }
        public delegate void VoidVoid();
        public delegate void VoidPlusSender(object sender);
        public delegate void VoidPlusSenderPlusArgs(object sender, params object[] args);
    }
}
