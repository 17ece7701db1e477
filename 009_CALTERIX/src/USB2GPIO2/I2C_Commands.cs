/*
 * Adds I2C read, write and combined write-then-read calls on top of Communication, using its
 * shared handle and error lookup. Each method copies bytes into or out of unmanaged buffers around
 * one native call and frees them. It then prints the outcome and returns the native status, where
 * 0 means success.
 */
using System;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2
{
    /// <summary>
    /// Inherits the static handle, so Connectdevice must succeed before these calls.
    /// </summary>
    class I2C_Commands : Communication
    {
        //Reference Dlls
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary")]
        static extern IntPtr LoadLibrary(String dllToLoad);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_I2CRead(int handle, int Slaveaddress, IntPtr readdata, int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_I2CWrite(int handle, int Slaveaddress, IntPtr writedata, int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int Sys_I2CWriteRead(int handle, int slaveAddress, IntPtr writeData, IntPtr readData, int NumberOfWriteBytes, int NumberOfReadBytes);

        /// <summary>
        /// Repeats the base class's driver check, so using this type first also loads the driver.
        /// </summary>
        static I2C_Commands()
        {
            if (!DriverLoader.Loaded)
                if (!DriverLoader.Load())
                    throw new Exception("Unable to load driver");
        }
        //I2CWriteRead
        public static int I2CWriteRead(int slaveAddress, byte[] writeDataArray, int NumberOfWriteBytes, int NumberOfReadBytes, out byte[] readData)
        {
            // The read buffer is at least 255 bytes, or NumberOfReadBytes if that is larger.
            IntPtr pnt1 = Marshal.AllocHGlobal(Math.Max(255, NumberOfReadBytes));
            // The unmanaged copy is sized from the array, while the native call is told
            // NumberOfWriteBytes, capped at the array length. The two are passed separately, so
            // the count sent on the bus is that capped count.
            IntPtr pnt2 = Marshal.AllocHGlobal(writeDataArray.Length);
            Marshal.Copy(writeDataArray, 0, pnt2, writeDataArray.Length);
            int status = Sys_I2CWriteRead(handle, slaveAddress, pnt2, pnt1, Math.Min(NumberOfWriteBytes, writeDataArray.Length), NumberOfReadBytes);
            // readData always has exactly NumberOfReadBytes entries and is filled from the buffer
            // whether or not the call succeeded.
            readData = new byte[NumberOfReadBytes];
            Marshal.Copy(pnt1, readData, 0, NumberOfReadBytes);
            Marshal.FreeHGlobal(pnt2);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.Write("Received Word: 0x");
                // Bytes print from the last index down, so readData {0x34, 0x12} prints as 0x1234,
                // and no newline follows.
                for (int i = NumberOfReadBytes - 1; i >= 0; i--)
                    Console.Write(readData[i].ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error I2C Write Read");
                CALTERIX.USB2GPIO2.Communication.GetErrorStatus(status);
            }

            return status;
        }
        //I2CRead
        public static int I2CRead(int slaveAddress, int NumberOfReadBytes, out byte[] readData)
        {
            // Sized the same way as in I2CWriteRead: at least 255 bytes.
            IntPtr pnt1 = Marshal.AllocHGlobal(Math.Max(255, NumberOfReadBytes));
            int status = Sys_I2CRead(handle, slaveAddress, pnt1, NumberOfReadBytes);
            readData = new byte[NumberOfReadBytes];
            Marshal.Copy(pnt1, readData, 0, NumberOfReadBytes);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.Write("Received Word: 0x");
                for (int i = NumberOfReadBytes - 1; i >= 0; i--)
                    Console.Write(readData[i].ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error reading I2C");
                CALTERIX.USB2GPIO2.Communication.GetErrorStatus(status);
            }

            return status;
        }
        //I2CWrite
        public static int I2CWrite(int slaveAddress, byte[] writeDataArray, int NumberOfBytes)
        {
            IntPtr pnt1 = Marshal.AllocHGlobal(writeDataArray.Length);
            Marshal.Copy(writeDataArray, 0, pnt1, writeDataArray.Length);
            // If NumberOfBytes exceeds the array, only the array is sent: a 3-byte array with
            // NumberOfBytes 5 sends 3 bytes.
            int status = Sys_I2CWrite(handle, slaveAddress, pnt1, Math.Min(NumberOfBytes, writeDataArray.Length));
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("I2C Write Success!");
            }
            else
            {
                Console.WriteLine("Error I2C Write");
                CALTERIX.USB2GPIO2.Communication.GetErrorStatus(status);
            }

            return status;
        }
    }
}
