using System;
using CALTERIX.Comm;

namespace CALTERIX.Memory
{
    /// <summary>
    /// Good programming practices ensure that the memory map innards of most
    /// comm modules is private. This may have a negative impact on interface
    /// modules which are trying to interact with the map. This class provides
    /// access to innards of the memory map without breaking information hiding.
    /// It also makes it easy to create new comm module instances with this
    /// memory map.
    /// 
    /// The intention is that this class will be sub-classed by comm module
    /// instances that wish to be dynamically loaded at runtime.
    /// </summary>
    public abstract class EasyMemoryMap<TRootVariables> where TRootVariables : class
    {
        /// <summary>
        /// Subclasses must assign these fields. The public getters return null until they do.
        /// </summary>
        protected DeviceMemory _Memory;
        protected CMemoryMap _Memory_Map;
        protected TRootVariables _Variables;
        protected IMemoryDriver _Memory_Driver;

        public DeviceMemory Memory { get { return _Memory; } }
        public CMemoryMap Memory_Map { get { return _Memory_Map; } }
        public IMemoryDriver Memory_Driver { get { return _Memory_Driver; } }
        public TRootVariables Variables { get { return _Variables; } }

        /// <summary>
        /// Flushes only the locations queued in the write set to the device.
        /// </summary>
        public void Write_Pending()
        {
            this.Memory.Write(WriteMode.ToWriteSet, true);
        }

        /// <summary>
        /// Loads values from a file into the map.
        /// </summary>
        public void Import(string filename)
        {
            Memory_Map.Import(filename);
        }
    }
}
