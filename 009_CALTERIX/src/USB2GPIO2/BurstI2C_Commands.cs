using System;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2
{
    class BurstI2C_Commands: Communication
    {
        #region Imports

        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);

        [DllImport("USB2GPIOv2.dll", EntryPoint = "Sys_BurstI2CRead")]
        public static extern int Sys_BurstI2CRead(int handle,
                                                    int Slaveaddress,
                                                    int RxChunkSize,
                                                    int RxItrnCount,
                                                    int InterTransferDelay,
                                                    IntPtr readdata,
                                                    ref int NumberOfBytesRead);

        [DllImport("USB2GPIOv2.dll", EntryPoint = "Sys_BurstI2CWrite")]
        public static extern int Sys_BurstI2CWrite(int handle,
                                                    int Slaveaddress,
                                                    int TxChunkSize,
                                                    int InterTransferDelay,
                                                    IntPtr writedata,
                                                    int NumberOfBytesToWrite,
                                                    ref int NumberOfBytesWritten);

        [DllImport("USB2GPIOv2.dll", EntryPoint = "Sys_BurstI2CWriteRead")]
        public static extern int Sys_BurstI2CWriteRead(int handle,
                                                        int slaveAddress,
                                                        int TxChunkSize,
                                                        int RxChunkSize,
                                                        int RxItrnCount,
                                                        int InterTransferDelay,
                                                        IntPtr writeData,
                                                        IntPtr readData,
                                                        int NumberOfWriteBytes,
                                                        ref int NumberOfBytesWritten,
                                                        ref int NumberOfBytesRead);

        #endregion

        /// <summary>
        /// Runs once before any member of this class is used, so the native driver is loaded before
        /// the first P/Invoke into USB2GPIOv2.dll resolves; a load failure surfaces as a type
        /// initialization exception.
        /// </summary>
        static BurstI2C_Commands()
        {
            if (!DriverLoader.Loaded)
            {
                if (!DriverLoader.Load())
                {
                    throw new Exception("Unable to load driver");
                }
            }
        }

        /// <summary>
        /// Burst_BurstI2CWriteRead
        /// </summary>
        /// <param name="slaveAddress"></param>
        /// <param name="TxChunkSize"></param>
        /// <param name="RxChunkSize"></param>
        /// <param name="RxItrnCount"></param>
        /// <param name="InterTransferDelay"></param>
        /// <param name="writedata"></param>
        /// <param name="NumberOfWriteBytes"></param>
        public static void BurstI2CWriteRead(int slaveAddress,
                                            int TxChunkSize,
                                            int RxChunkSize,
                                            int RxItrnCount,
                                            int InterTransferDelay,
                                            string writedata,
                                            int NumberOfWriteBytes)
        {
            //declaration
            IntPtr readdata = Marshal.AllocHGlobal(255);
            int NumberOfXferdBytes = 0;
            int NumberOfBytesRead = 0;
            // Hex text carries two characters per byte, so "0A1B" gives 2 bytes; an odd trailing
            // character is dropped by the division but still read by the loop's Substring.
            var NumberOfBytesToWrite = writedata.Length / 2;
            byte[] writedataByteArray = new byte[NumberOfBytesToWrite];

            for (int i = 0; i < writedata.Length; i += 2)
                writedataByteArray[i / 2] = Convert.ToByte(writedata.Substring(i, 2), 16);
            // The text is written most significant byte first, and reversing sends the lowest byte
            // first: "0A1B" goes out as 1B then 0A.
            Array.Reverse(writedataByteArray);

            IntPtr writeDataIntPtr = Marshal.AllocHGlobal(writedataByteArray.Length);
            Marshal.Copy(writedataByteArray, 0, writeDataIntPtr, writedataByteArray.Length);

            // NumberOfWriteBytes, capped at the length parsed from the text, is what the driver is
            // told to send.
            var return_result = Sys_BurstI2CWriteRead(handle,
                                                        slaveAddress,
                                                        TxChunkSize,
                                                        RxChunkSize,
                                                        RxItrnCount,
                                                        InterTransferDelay,
                                                        writeDataIntPtr,
                                                        readdata,
                                                        Math.Min(NumberOfWriteBytes, writedataByteArray.Length),
                                                        ref NumberOfXferdBytes,
                                                        ref NumberOfBytesRead);

            // Readings go into a 255-byte buffer matching the native read buffer, so
            // NumberOfBytesRead must not exceed 255.
            byte[] readBytes = new byte[255];
            // The copy must happen before readdata is freed below.
            Marshal.Copy(readdata, readBytes, 0, NumberOfBytesRead);

            Marshal.FreeHGlobal(writeDataIntPtr);
            Marshal.FreeHGlobal(readdata);

            if (return_result == 0)
            {
                //Command was successful
                Console.WriteLine("Number of Bytes Written: " + NumberOfXferdBytes.ToString());
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
            }
            else
            {
                //Command failed
                Console.WriteLine("Error I2C Write Read");
                Console.WriteLine("Number of Bytes Written: " + NumberOfXferdBytes.ToString());
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
                GetErrorStatus(return_result);
            }

            // Bytes are printed last to first so the word reads most significant byte first, the
            // reverse of the order used when sending.
            if (NumberOfBytesRead > 0)
            { Console.Write("Received Word: 0x"); }
            for (int i = NumberOfBytesRead-1; i >=0 ; i--)
            { Console.Write(readBytes[i].ToString("X2")); }
        }

        /// <summary>
        /// Burst_BurstI2CRead
        /// </summary>
        /// <param name="slaveAddress"></param>
        /// <param name="RxChunkSize"></param>
        /// <param name="RxItrnCount"></param>
        /// <param name="InterTransferDelay"></param>
        public static void BurstI2CRead(int slaveAddress,
                                        int RxChunkSize,
                                        int RxItrnCount,
                                        int InterTransferDelay)
        {
            //declaration
            IntPtr readdata = Marshal.AllocHGlobal(255);
            int NumberOfBytesRead = 0;

            var return_result = Sys_BurstI2CRead(handle,
                                                slaveAddress,
                                                RxChunkSize,
                                                RxItrnCount,
                                                InterTransferDelay,
                                                readdata,
                                                ref NumberOfBytesRead);

            // The managed array is sized from the count the driver reports, so a zero count copies
            // and prints nothing.
            byte[] readBytes = new byte[NumberOfBytesRead];
            Marshal.Copy(readdata, readBytes, 0, NumberOfBytesRead);

            Marshal.FreeHGlobal(readdata);

            if (return_result == 0)
            {
                //Command was successful
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
            }
            else
            {
                //Command failed
                Console.WriteLine("Error reading I2C");
                Console.WriteLine("Number of Bytes Read: " + NumberOfBytesRead.ToString());
                GetErrorStatus(return_result);
            }

            if (NumberOfBytesRead > 0)
            { Console.Write("Received Word: 0x"); }
            for (int i = NumberOfBytesRead - 1; i >= 0; i--)
            { Console.Write(readBytes[i].ToString("X2")); }
        }

        /// <summary>
        /// Burst_BurstI2CWrite
        /// </summary>
        /// <param name="slaveAddress"></param>
        /// <param name="TxChunkSize"></param>
        /// <param name="InterTransferDelay"></param>
        /// <param name="writedata"></param>
        /// <param name="NumberOfBytes"></param>
        public static void BurstI2CWrite(int slaveAddress,
                                        int TxChunkSize,
                                        int InterTransferDelay,
                                        string writedata,
                                        int NumberOfBytes)
        {
            //declaration
            int NumberOfBytesWritten = 0;

            // Same hex parsing as in BurstI2CWriteRead: two characters per byte, reversed so the
            // least significant byte goes first.
            var NumberOfBytesToWrite = writedata.Length / 2;
            byte[] writedataByteArray = new byte[NumberOfBytesToWrite];

            for (int i = 0; i < writedata.Length; i += 2)
                writedataByteArray[i / 2] = Convert.ToByte(writedata.Substring(i, 2), 16);
            Array.Reverse(writedataByteArray);

            IntPtr writeDataIntPtr = Marshal.AllocHGlobal(writedataByteArray.Length);
            Marshal.Copy(writedataByteArray, 0, writeDataIntPtr, writedataByteArray.Length);

            // The driver is given NumberOfBytes, capped at the parsed length, so it never reads
            // past the buffer allocated above.
            var return_result = Sys_BurstI2CWrite(handle,
                                                    slaveAddress,
                                                    TxChunkSize,
                                                    InterTransferDelay,
                                                    writeDataIntPtr,
                                                    Math.Min(NumberOfBytes, writedataByteArray.Length),
                                                    ref NumberOfBytesWritten);

            Marshal.FreeHGlobal(writeDataIntPtr);

            if (return_result == 0)
            {
                //Command was successful
                Console.WriteLine("I2C Write Success!");
                Console.WriteLine("Number of Bytes Written: " + NumberOfBytesWritten.ToString());
            }
            else
            {
                //Command failed
                Console.WriteLine("Error I2C Write");
                Console.WriteLine("Number of Bytes Written: " + NumberOfBytesWritten.ToString());
                GetErrorStatus(return_result);
            }
        }
    }
}
