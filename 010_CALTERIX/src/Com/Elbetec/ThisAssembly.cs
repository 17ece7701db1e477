namespace Com.Elbetec
{
    public class ThisAssembly
    {

#if Mono_Compiled
        public const bool Mono_Compiled = true;
#else
        public const bool Mono_Compiled = false;
#endif

    }

}
