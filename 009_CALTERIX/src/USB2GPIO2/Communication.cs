/*
 * Wraps the native adapter library's system calls in static methods that print their results to
 * the console. A static handle is set by Connectdevice from Sys_Open. The board wrappers here pass
 * that handle, and so do the I2C and PMBus command classes that derive from this class, so a
 * connect must succeed before any board call. Most wrappers call one native function and treat a
 * status of 0 as success. On any other status they print a message and pass the code to
 * GetErrorStatus, which looks up and prints the native text for it. Text results come back in
 * fixed-size unmanaged buffers that are read as ANSI strings and freed.
 */
using System;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2
{
    /// <summary>
    /// Holds the shared device handle and the native entry points. Its static constructor makes
    /// sure the driver is loaded before any of them is reached.
    /// </summary>
    public class Communication
    {
        /// <summary>
        /// Set by Connectdevice to the value Sys_Open returns, where a positive value means a
        /// device is open. Every board call here and in the derived command classes passes it. It
        /// starts at 0 and DisconnectDevice does not reset it.
        /// </summary>
        public static int handle;
        //Reference Dlls
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary")]
        static extern IntPtr LoadLibrary(String dllToLoad);
        /// <summary>
        /// These imports use the cdecl convention and return an int. For Sys_Open that int is the
        /// handle; for the others it is a status where 0 means success. Output text is written into
        /// buffers the caller allocates and passes as IntPtr.
        /// </summary>
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_GetUSB2GPIODLLVersion(IntPtr DLLVersion, IntPtr time, IntPtr date);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_FindUSB2GPIOControllers(ref int USB2GPIOControllerNumber);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_Open(int devIndex);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_GetDeviceInfo(int PAMBControllerIndex, IntPtr devInfo);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_GetUSB2GPIOBoardFirmwareId(int handle, IntPtr firmwareId, IntPtr time, IntPtr date);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_GetUSB2GPIOBoardName(int handle, IntPtr boardName);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_Close(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        internal static extern int Sys_SetUSB2GPIOBoardName(int handle, string boardName);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_SetToDFUMode(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int Sys_EnablePAMBBSL(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_EraseFlash(int handle, int eraseKey);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_SetPullUpResistorConfig(int handle, int resistorMask, int resistorSelect);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_GetPullUpResistorConfig(int handle, int resistorMask, ref int resistorSelect);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_SaveConfigurationsToFlash(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_GetConfigurationsfromFlash(int handle, ref int pecStatus, ref int busSpeedMode, ref int clockLowTimeoutms, ref int resistorselect, ref int alertInterruptEnableStatus, ref int controlLineStatus, IntPtr BoardName);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_LogEnable(Boolean Enable); 
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_GetErrorStatusMessage(int statusCode, IntPtr errorStatus);

        /// <summary>
        /// Runs once, before the first use of any static member. If loading fails, the runtime
        /// wraps the exception in a TypeInitializationException, and every later use of the type
        /// fails the same way.
        /// </summary>
        static Communication()
        {
            if (!DriverLoader.Loaded)
                if (!DriverLoader.Load())
                    throw new Exception("Unable to load driver");
        }
        //GetDLLVersion
        public static void GetDLLVersion()
        {
            string VersionString = "";
            string timeString = "";
            string dateString = "";

            // Buffers of 30, 20 and 20 bytes receive the version, time and date text. The native
            // side must stay within these sizes and null-terminate each string for PtrToStringAnsi
            // to read it.
            IntPtr pnt1 = Marshal.AllocHGlobal(30);
            IntPtr pnt2 = Marshal.AllocHGlobal(20);
            IntPtr pnt3 = Marshal.AllocHGlobal(20);
            int status = Sys_GetUSB2GPIODLLVersion(pnt1, pnt2, pnt3);
            VersionString = Marshal.PtrToStringAnsi(pnt1);
            timeString = Marshal.PtrToStringAnsi(pnt2);
            dateString = Marshal.PtrToStringAnsi(pnt3);

            // The strings are read on both paths, but they are printed only when the status is 0.
            if (status == 0)
            {
                Console.Write("DLL Version: ");
                Console.WriteLine(VersionString);
                Console.Write("Compiled Time: ");
                Console.WriteLine(timeString);
                Console.Write("Compiled Date: ");
                Console.WriteLine(dateString);
            }
            else
            {
                Console.WriteLine("Error getting DLL Version");
                GetErrorStatus(status);
            }
            // Freed after both branches, since neither one returns early.
            Marshal.FreeHGlobal(pnt1);
            Marshal.FreeHGlobal(pnt2);
            Marshal.FreeHGlobal(pnt3);
        }
        //GetFirmwareId
        public static string GetFirmwareId()
        {
            string VersionString = "";
            string timeString = "";
            string dateString = "";

            IntPtr pnt1 = Marshal.AllocHGlobal(30);
            IntPtr pnt2 = Marshal.AllocHGlobal(20);
            IntPtr pnt3 = Marshal.AllocHGlobal(20);
            // Uses the shared handle, so a device must have been opened by Connectdevice first.
            int status = Sys_GetUSB2GPIOBoardFirmwareId(handle, pnt1, pnt2, pnt3);
            VersionString = Marshal.PtrToStringAnsi(pnt1);
            timeString = Marshal.PtrToStringAnsi(pnt2);
            dateString = Marshal.PtrToStringAnsi(pnt3);

            if (status == 0)
            {
                Console.Write("Firmware Id: ");
                Console.WriteLine(VersionString);
                Console.Write("Compiled Time: ");
                Console.WriteLine(timeString);
                Console.Write("Compiled Date: ");
                Console.WriteLine(dateString);
            }
            else
            {
                Console.WriteLine("Error getting Firmware Id");
                string errorstring = GetErrorStatus(status);
                // A nonzero status is raised as an exception carrying the native error text, where
                // the other wrappers only print it.
                throw new Exception("Error getting Firmware Id: " + errorstring);
            }
            Marshal.FreeHGlobal(pnt1);
            Marshal.FreeHGlobal(pnt2);
            Marshal.FreeHGlobal(pnt3);
            // Only the firmware id text is returned; time and date are printed and then dropped.
            return VersionString;
        }
        //FindPAMBoards
        public static int FindPAMBoards()
        {
            int numberOfDevices = 0;
            // The native call reports through numberOfDevices how many controllers it found.
            int status = Sys_FindUSB2GPIOControllers(ref numberOfDevices);

            string DeviceInfo;

            if (status == 0)
            {
                if (numberOfDevices > 0)
                {
                    Console.WriteLine("\nSelecting the Device...");
                    // Device info indexes run from 1 to numberOfDevices, so with 2 devices the
                    // loop queries 1 and 2 and prints them as "1. ..." and "2. ...".
                    for (int i=1; i<=numberOfDevices; i++)
                    {
                        DeviceInfo = "";
                        // A 200-byte buffer receives each device's description text and is freed
                        // on every pass.
                        IntPtr pnt1 = Marshal.AllocHGlobal(200);
                        // status is overwritten here, so after the loop it holds the result of the
                        // last device-info query, which becomes the return value.
                        status = Sys_GetDeviceInfo(i, pnt1);
                        DeviceInfo = Marshal.PtrToStringAnsi(pnt1);
                        Console.WriteLine(i.ToString() + ". " + DeviceInfo);
                        Marshal.FreeHGlobal(pnt1);
                    }
                }
                else
                {
                    // -1 is returned when the search succeeds but finds zero devices. A failed
                    // search skips this block and returns its own native status below.
                    return -1;
                }
            }
            return status;
        }
        //Connect Device
        public static bool Connectdevice(int devIndex)
        {
            int status;
            // Any handle left from an earlier connection is closed first; on the first call handle
            // is still 0. A nonzero close status is only reported, not treated as a failure.
            status = Sys_Close(handle);
            if (status == 0)
            {
                Console.WriteLine("Old device context closed.");
            }
            else
            {
                Console.WriteLine("Old device doesn't exists.");
            }
            // Sys_Open returns the handle itself. A value above 0 counts as an open device, and
            // anything else is treated as an error code.
            handle = Sys_Open(devIndex);
            if (handle > 0)
            {
                Console.WriteLine("Device Opened Successfully");
                return true;
            }
            else
            {
                Console.WriteLine("Error: Device is not opened");
                // The failed value is passed to GetErrorStatus as the error code. It also stays
                // stored in handle, so later calls use it until a connect succeeds.
                GetErrorStatus(handle);
                return false;
            }
        }
        //Disconnect Device
        public static void DisconnectDevice()
        {
            // The close status is ignored and handle keeps its value, so the next Connectdevice
            // calls Sys_Close on it again.
            Sys_Close(handle);
        }
        //GetBoardName
        public static void GetBoardName()
        {
            string boardName = "";
            // 21 bytes hold the name text. The buffer is read and freed before status is checked,
            // and the name is printed only on success.
            IntPtr pnt3 = Marshal.AllocHGlobal(21);
            int status = Sys_GetUSB2GPIOBoardName(handle, pnt3);
            boardName = Marshal.PtrToStringAnsi(pnt3);
            Marshal.FreeHGlobal(pnt3);

            if (status == 0)
            {
                Console.Write("Board Name: ");
                Console.WriteLine(boardName);
            }
            else
            {
                Console.WriteLine("Error getting Board Name");
                GetErrorStatus(status);
            }
        }
        //SetBoardName
        public static void SetBoardName(string boardName)
        {
            int status = Sys_SetUSB2GPIOBoardName(handle, boardName);
            if (status == 0)
            {
                Console.WriteLine("Set Board Name Success!");
            }
            else
            {
                Console.WriteLine("Error setting Board Name");
                GetErrorStatus(status);
            }
        }
        //SetBSLMode
        public static void SetBSLMode()
        {
            // The native call behind this method is Sys_SetToDFUMode.
            int status = Sys_SetToDFUMode(handle);
            if (status == 0)
            {
                Console.WriteLine("Set to DFU Mode Success!");
            }
            else
            {
                Console.WriteLine("Error Enterring DFU Mode");
                GetErrorStatus(status);
            }
        }
        //EnablePAMBBSL
        public static void EnablePAMBBSL()
        {
            int status = Sys_EnablePAMBBSL(handle);
            if (status == 0)
            {
                Console.WriteLine("Enable PAMB BSL Mode Success!");
            }
            else
            {
                Console.WriteLine("Error enabling PAMB BSL!");
                GetErrorStatus(status);
            }
        }
        //SaveConfigurationsToFlash
        public static void SaveConfigurationsToFlash()
        {
            int status = Sys_SaveConfigurationsToFlash(handle);
            if (status == 0)
            {
                Console.WriteLine("Save to FLASH Success!");
            }
            else
            {
                Console.WriteLine("Error storing to FLASH");
                GetErrorStatus(status);
            }
        }
        //GetConfigfromFlash
        public static void GetConfigfromFlash()
        {
            // Locals passed by ref must be definitely assigned, so each setting starts at 0.
            int pecStatus = 0;
            int busSpeedMode = 0;
            int clockLowTimeoutms = 0;
            int resistorselect = 0;
            int alertInterruptEnableStatus = 0;
            int controlLineStatus = 0;
            IntPtr BoardName = Marshal.AllocHGlobal(21);
            // A single native call fills all six settings and the board name.
            int status = Sys_GetConfigurationsfromFlash(handle, ref pecStatus, ref busSpeedMode, ref clockLowTimeoutms, ref resistorselect, ref alertInterruptEnableStatus, ref controlLineStatus, BoardName);

            if (status == 0)
            {
                Console.Write("PEC status: ");
                // For pecStatus, and for alertInterruptEnableStatus below, 0 prints Disable and
                // any other value prints Enable.
                if (pecStatus == 0)
                {
                    Console.WriteLine("Disable");
                }
                else
                {
                    Console.WriteLine("Enable");
                }
                Console.Write("Bus Speed: ");
                // busSpeedMode 0 maps to 100 KBPS and 1 maps to 400 KBPS. Any other value, such as
                // 2 or -1, prints 1 MBPS.
                if (busSpeedMode == 0)
                {
                    Console.WriteLine("100 KBPS");
                }
                else if (busSpeedMode == 1)
                {
                    Console.WriteLine("400 KBPS");
                }
                else
                {
                    Console.WriteLine("1 MBPS");
                }
                Console.Write("Clock Low Timeout: " + clockLowTimeoutms.ToString());
                Console.WriteLine(" ms");
                // X2 gives at least two upper-case hex digits, so 0x5 prints as 05 and 0x1A3
                // prints as 1A3.
                Console.WriteLine("Resistor Condifuguration:0x" + resistorselect.ToString("X2"));
                if (alertInterruptEnableStatus == 0)
                {
                    Console.WriteLine("Alert Interrupt: Disable");
                }
                else
                {
                    Console.WriteLine("Alert Interrupt: Enable");
                }
                Console.WriteLine("Control line value:" + controlLineStatus.ToString("X2"));
                string boardName = Marshal.PtrToStringAnsi(BoardName);
                Console.Write("Board Name: ");
                Console.WriteLine(boardName);
            }
            else
            {
                Console.WriteLine("Error getting Configurations from flash");
                GetErrorStatus(status);
            }
            // Freed after both branches.
            Marshal.FreeHGlobal(BoardName);
        }
        //EraseFlash
        public static void EraseFlash(int eraseKey)
        {
            // eraseKey is passed through unchanged, and which values are accepted is decided on
            // the native side.
            int status = Sys_EraseFlash(handle, eraseKey);
            if (status == 0)
            {
                Console.WriteLine("Erase FLASH Success!");
            }
            else
            {
                Console.WriteLine("Error erasing FLASH");
                GetErrorStatus(status);
            }
        }
        //SetPullupResistorConfig
        public static int SetPullupResistorConfig(int resistorMask,int resisitorConfig)
        {
            // The status is also returned so callers can act on it, unlike the void wrappers.
            int status = Sys_SetPullUpResistorConfig(handle, resistorMask, resisitorConfig);

            if (status == 0)
            {
                Console.WriteLine("Pull up resistor configuring Success!");
            }
            else
            {
                Console.WriteLine("Error configuring pull up resistor");
                GetErrorStatus(status);
            }
            return status;
        }
        //GetPullupResistorConfig
        public static int GetPullupResistorConfig(int resistorMask, out int resisitorConfig)
        {
            // An out parameter must be assigned before it can be passed by ref, so it starts at 0.
            resisitorConfig = 0;
            int status = Sys_GetPullUpResistorConfig(handle, resistorMask, ref resisitorConfig);

            if (status == 0)
            {
                Console.WriteLine("Pull up resistor configuring Success!");
                Console.WriteLine("Resistor Condifuguration:0x" + resisitorConfig.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error configuring pull up resistor");
                GetErrorStatus(status);
            }
            return status;
        }
        //LogEnable
        public static void LogEnable(int isTrue)
        {
            // The argument is decremented before conversion, and Convert.ToBoolean treats any
            // nonzero int as true. An argument of 1 becomes 0 and passes false; 2 becomes 1 and
            // passes true.
            isTrue--;
            int status = Sys_LogEnable(Convert.ToBoolean(isTrue));
            if (status == 0)
            {
                Console.WriteLine("Log Enable Success!");
            }
            else
            {
                Console.WriteLine("Error Log Enable");
                GetErrorStatus(status);
            }
        }
        //GetErrorStatus
        public static string GetErrorStatus(int errorCode)
        {
            // 100 bytes receive the message text for errorCode.
            IntPtr errorStatusptr = Marshal.AllocHGlobal(100);
            // On a successful lookup the text is printed and returned. GetFirmwareId embeds that
            // return value in its exception message.
            if (Sys_GetErrorStatusMessage(errorCode, errorStatusptr) == 0)
            {
                string errorString = Marshal.PtrToStringAnsi(errorStatusptr);
                Marshal.FreeHGlobal(errorStatusptr);
                Console.WriteLine(errorString);
                return (errorString);
            }
            else
            {
                // When the lookup itself fails, the fixed text "No Error Status" is printed and
                // returned in place of a message.
                Console.WriteLine("No Error Status");
                return "No Error Status";
            }
        }
    }
}
