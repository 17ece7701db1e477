using System;
using System.IO;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2
{
    /// <summary>
    /// Script helpers over the board's script, transfer and receive FIFO memories, on the same
    /// static handle as Communication. Memory types are 1 script, 2 transfer, 3 receive FIFO and,
    /// for a reset, 4 all. Each reports its result on the console.
    /// </summary>
    class Script_Commands : Communication
    {
        //Reference Dlls
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_WriteScriptBuffer(int handle, string scriptName, int memoryType, int memoryOffset, IntPtr writeData, int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_GetScriptName(int handle, IntPtr scriptName);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_GetScriptExecStatus(int handle, ref int execStatus, ref int frameIndex);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_StartScriptExec(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_StopScriptExec(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_ResumeScriptExec(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_ResumeScriptExecFromNextFrame(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_ReadScriptBuffer(int handle, int memoryType, int memoryOffset, IntPtr readData, int NumberOfBytes, int timeoutms, ref int NumberOfBytesRead);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_InitiateReadReceiveFIFO(int handle, int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_GetNumberOfBytesInReceiveFIFOReadBuffer(int handle, ref int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_GetDataReadFromReceiveFIFO(int handle, IntPtr readData, int NumberOfBytes, ref int NumberOfBytesRead);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_ClearReceiveFIFOReadBuffer(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_SetMaxSizeReceiveFIFOReadBuffer(int handle, int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_ResetScriptBuffer(int handle, int memoryType);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_SetScriptBufferSize(int handle, int scriptSize, int transferSize, int receiveSize);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Script_GetScriptBufferSize(int handle, ref int scriptSize, ref int transferSize, ref int receiveSize);

        /// <summary>
        /// Loads the driver before any script call into USB2GPIOv2.dll, in the same way as the
        /// other command classes.
        /// </summary>
        static Script_Commands()
        {
            if (!DriverLoader.Loaded)
                if (!DriverLoader.Load())
                    throw new Exception("Unable to load driver");
        }
        //ScriptBufferWrite
        public static int ScriptBufferWrite(string scriptName, int memoryType, int memoryOffset, string filePath)
        {
            byte[] data = File.ReadAllBytes(filePath);
            IntPtr pnt1 = Marshal.AllocHGlobal(data.Length);
            Marshal.Copy(data, 0, pnt1, data.Length);
            int status = Script_WriteScriptBuffer(handle, scriptName, memoryType, memoryOffset, pnt1, data.Length);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("Script Write Success!");
                Console.WriteLine("Number of Bytes Written: " + data.Length.ToString());
            }
            else
            {
                Console.WriteLine("Error writing script buffer");
                GetErrorStatus(status);
            }
            return status;
        }
        //GetScriptName
        public static void GetScriptName()
        {
            IntPtr pnt1 = Marshal.AllocHGlobal(33);
            int status = Script_GetScriptName(handle, pnt1);
            string scriptName = Marshal.PtrToStringAnsi(pnt1);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.Write("Script Name: ");
                Console.WriteLine(scriptName);
            }
            else
            {
                Console.WriteLine("Error getting Script Name");
                GetErrorStatus(status);
            }
        }
        //ScriptGetScriptExecStatus
        public static int ScriptGetScriptExecStatus()
        {
            int execStatus = 0;
            int frameIndex = 0;
            int status = Script_GetScriptExecStatus(handle, ref execStatus, ref frameIndex);
            if (status == 0)
            {
                Console.Write("Script Status: ");
                switch (execStatus)
                {
                    case 0: Console.WriteLine("Idle"); break;
                    case 1: Console.WriteLine("Running"); break;
                    case 2: Console.WriteLine("Paused"); break;
                    case 3: Console.WriteLine("Stopped"); break;
                    case 4: Console.WriteLine("Completed"); break;
                    case 5: Console.WriteLine("Halted, Receive FIFO full"); break;
                    case 6: Console.WriteLine("Halted, invalid frame"); break;
                    default: Console.WriteLine(execStatus.ToString()); break;
                }
                Console.WriteLine("Frame: " + frameIndex.ToString());
            }
            else
            {
                Console.WriteLine("Error getting Script Status");
                GetErrorStatus(status);
            }
            return status;
        }
        //ScriptStartScriptExec
        public static void ScriptStartScriptExec()
        {
            int status = Script_StartScriptExec(handle);
            if (status == 0)
            {
                Console.WriteLine("Script Start Success!");
            }
            else
            {
                Console.WriteLine("Error starting script");
                GetErrorStatus(status);
            }
        }
        //ScriptStopScriptExec
        public static void ScriptStopScriptExec()
        {
            int status = Script_StopScriptExec(handle);
            if (status == 0)
            {
                Console.WriteLine("Script Stop Success!");
            }
            else
            {
                Console.WriteLine("Error stopping script");
                GetErrorStatus(status);
            }
        }
        //ScriptResumeScriptExec
        public static void ScriptResumeScriptExec()
        {
            int status = Script_ResumeScriptExec(handle);
            if (status == 0)
            {
                Console.WriteLine("Script Resume Success!");
            }
            else
            {
                Console.WriteLine("Error resuming script");
                GetErrorStatus(status);
            }
        }
        //ScriptResumeScriptExecFromNextFrame
        public static void ScriptResumeScriptExecFromNextFrame()
        {
            int status = Script_ResumeScriptExecFromNextFrame(handle);
            if (status == 0)
            {
                Console.WriteLine("Script Resume from Next Frame Success!");
            }
            else
            {
                Console.WriteLine("Error resuming script from next frame");
                GetErrorStatus(status);
            }
        }
        //ScriptReadBuffer
        public static int ScriptReadBuffer(int memoryType, int memoryOffset, int NumberOfBytes, int timeoutms)
        {
            int NumberOfBytesRead = 0;
            IntPtr pnt1 = Marshal.AllocHGlobal(Math.Max(NumberOfBytes, 1));
            int status = Script_ReadScriptBuffer(handle, memoryType, memoryOffset, pnt1, NumberOfBytes, timeoutms, ref NumberOfBytesRead);
            byte[] readData = new byte[NumberOfBytesRead];
            Marshal.Copy(pnt1, readData, 0, NumberOfBytesRead);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
                Console.WriteLine("Data: " + BitConverter.ToString(readData).Replace("-", " "));
            }
            else
            {
                Console.WriteLine("Error reading script buffer");
                GetErrorStatus(status);
            }
            return status;
        }
        //ScriptInitiateReadReceiveFIFO
        public static void ScriptInitiateReadReceiveFIFO(int NumberOfBytes)
        {
            int status = Script_InitiateReadReceiveFIFO(handle, NumberOfBytes);
            if (status == 0)
            {
                Console.WriteLine("Initiate Read Receive FIFO Success!");
            }
            else
            {
                Console.WriteLine("Error initiating read of receive FIFO");
                GetErrorStatus(status);
            }
        }
        //ScriptGetNumberOfBytesInReceiveFIFOReadBuffer
        public static void ScriptGetNumberOfBytesInReceiveFIFOReadBuffer()
        {
            int NumberOfBytes = 0;
            int status = Script_GetNumberOfBytesInReceiveFIFOReadBuffer(handle, ref NumberOfBytes);
            if (status == 0)
            {
                Console.WriteLine("Number of Bytes in Read Buffer: " + NumberOfBytes.ToString());
            }
            else
            {
                Console.WriteLine("Error getting number of bytes in read buffer");
                GetErrorStatus(status);
            }
        }
        //ScriptGetDataReadFromReceiveFIFO
        public static int ScriptGetDataReadFromReceiveFIFO(int NumberOfBytes)
        {
            int NumberOfBytesRead = 0;
            IntPtr pnt1 = Marshal.AllocHGlobal(Math.Max(NumberOfBytes, 1));
            int status = Script_GetDataReadFromReceiveFIFO(handle, pnt1, NumberOfBytes, ref NumberOfBytesRead);
            byte[] readData = new byte[NumberOfBytesRead];
            Marshal.Copy(pnt1, readData, 0, NumberOfBytesRead);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
                Console.WriteLine("Data: " + BitConverter.ToString(readData).Replace("-", " "));
            }
            else
            {
                Console.WriteLine("Error reading receive FIFO data");
                GetErrorStatus(status);
            }
            return status;
        }
        //ScriptClearReceiveFIFOReadBuffer
        public static void ScriptClearReceiveFIFOReadBuffer()
        {
            int status = Script_ClearReceiveFIFOReadBuffer(handle);
            if (status == 0)
            {
                Console.WriteLine("Initialize Read Buffer index Success!");
            }
            else
            {
                Console.WriteLine("Error initializing read buffer index");
                GetErrorStatus(status);
            }
        }
        //ScriptSetMaxSizeReceiveFIFOReadBuffer
        public static void ScriptSetMaxSizeReceiveFIFOReadBuffer(int NumberOfBytes)
        {
            int status = Script_SetMaxSizeReceiveFIFOReadBuffer(handle, NumberOfBytes);
            if (status == 0)
            {
                Console.WriteLine("Set Maximum Read Buffer Size Success!");
            }
            else
            {
                Console.WriteLine("Error setting maximum read buffer size");
                GetErrorStatus(status);
            }
        }
        //ScriptResetBuffer
        public static void ScriptResetBuffer(int memoryType)
        {
            int status = Script_ResetScriptBuffer(handle, memoryType);
            if (status == 0)
            {
                Console.WriteLine("Reset Script Buffer Success!");
            }
            else
            {
                Console.WriteLine("Error resetting script buffer");
                GetErrorStatus(status);
            }
        }
        //ScriptSetBufferSize
        public static void ScriptSetBufferSize(int scriptSize, int transferSize, int receiveSize)
        {
            int status = Script_SetScriptBufferSize(handle, scriptSize, transferSize, receiveSize);
            if (status == 0)
            {
                Console.WriteLine("Set Script Buffer Size Success!");
            }
            else
            {
                Console.WriteLine("Error setting script buffer size");
                GetErrorStatus(status);
            }
        }
        //ScriptGetBufferSize
        public static void ScriptGetBufferSize()
        {
            int scriptSize = 0, transferSize = 0, receiveSize = 0;
            int status = Script_GetScriptBufferSize(handle, ref scriptSize, ref transferSize, ref receiveSize);
            if (status == 0)
            {
                Console.WriteLine("Script memory size: " + scriptSize.ToString());
                Console.WriteLine("Transfer memory size: " + transferSize.ToString());
                Console.WriteLine("Receive memory size: " + receiveSize.ToString());
            }
            else
            {
                Console.WriteLine("Error getting script buffer size");
                GetErrorStatus(status);
            }
        }
    }
}
