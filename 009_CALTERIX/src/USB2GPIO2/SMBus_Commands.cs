/*
 * Console wrappers around the SMBus entry points of the native USB2GPIOv2.dll. Each public method
 * passes the shared handle from the Communication base class as the first native argument. It
 * treats a return of 0 as success and prints the result, or prints an error line and hands the
 * nonzero code to GetErrorStatus. Some wrappers return the status and an out value, while others
 * only print. The static constructor must load the driver before any native call. The block
 * writers take hex text, split it into bytes and reverse their order before marshalling.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;
namespace CALTERIX.USB2GPIO2
{
    /// <summary>
    /// All members are static, so every call in the process shares one handle value and uses
    /// whatever it holds at call time.
    /// </summary>
    class SMBus_Commands : Communication
    {
        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);
        /// <summary>
        /// Every native entry point returns an int status that the wrappers compare with 0; ref
        /// parameters are filled in by the native side.
        /// </summary>
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ReadWord(int handle, int Slaveaddress, int Command, ref int readdata);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_Read32(int handle, int Slaveaddress, int Command, ref int readdata);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_Read64(int handle, int Slaveaddress, int Command, ref ulong readdata);
        /// <summary>
        /// The caller owns the buffer behind readdata, and NumberOfBytes comes back holding how
        /// many bytes the driver placed in it.
        /// </summary>
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ReadBlock(int handle, int Slaveaddress, int Command, IntPtr readdata, ref int NumberOfBytes);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_PecEnable(int handle);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_PecDisable(int handle);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_SetBusSpeed(int handle, int busSpeed);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_SetClockTimeout(int handle, int clockTimeout);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_SendByte(int handle, int slaveAddress, int command);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ReceiveByte(int handle, int slaveAddress, ref int address);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ReadByte(int handle, int slaveAddress, int command, ref int readbyte);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_GetPecStatus(int handle, ref bool pecStatus);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_GetBusSpeed(int handle, ref int busSpeed);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_GetClockTimeout(int handle, ref int timeout);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_WriteByte(int handle, int slaveAddress, int command,int writeByte);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_WriteWord(int handle, int slaveAddress, int command, int writeWord);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_Write32(int handle, int slaveAddress, int command, int writeWord);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_Write64(int handle, int slaveAddress, int command, long writeWord);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_WriteBlock(int handle, int slaveAddress, int command, IntPtr writeWord, int NumberOfBytes);
        /// <summary>
        /// Write and read buffers are both caller-allocated; the write count goes in by value, and
        /// the read count is returned through ref.
        /// </summary>
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ProcessCallBlock(int handle, int slaveAddress, int command, IntPtr writeData, IntPtr readData, int NumberOfWriteBytes, ref int NumberOfReadBytes);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ProcessCall(int handle, int slaveAddress, int command, int writeData, ref int readData);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_QuickCommand(int handle, int slaveAddress, bool isTrue);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_ReadI2CBusstate(int handle, ref int I2Cbusstate);
        [DllImport("USB2GPIOv2.dll")]
        public static extern int SMBus_SimulateClocklowstretching(int handle, int clocklowus);
        /// <summary>
        /// Runs once, before the first member of this class is used. An exception thrown here
        /// reaches callers wrapped in TypeInitializationException, and the class stays unusable for
        /// the rest of the process.
        /// </summary>
        static SMBus_Commands()
        {
            // Loading is skipped when DriverLoader already reports the driver as loaded, so
            // repeated setup does not reload it.
            if (!DriverLoader.Loaded && !DriverLoader.Load())
            {
                throw new Exception("Unable to load driver");
            }
        }
        /// <summary>
        /// readData is set to 0 first because an out parameter must be assigned and a ref argument
        /// must be initialised. On success it is printed as four hex digits, so 0x1A appears as
        /// "001A", without a trailing newline.
        /// </summary>
        public static int SMBusReadWord(int slaveAddress, int command, out int readData)
        {
            readData = 0;
            int result = SMBus_ReadWord(handle, slaveAddress, command, ref readData);
            if (result == 0)
            {
                Console.Write("Received Word: 0x"); Console.Write(readData.ToString("X4")); 
            }
            else
            {
                Console.WriteLine("Error Reading Word");

                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// Unlike SMBusReadWord, the 32-bit value is only printed, as eight hex digits, and is not
        /// returned; the status is not returned either.
        /// </summary>
        public static void SMBusRead32(int slaveAddress, int command)
        {
            int readdata = 0;
            int stat = SMBus_Read32(handle, slaveAddress ,command, ref readdata);
            if(stat == 0)
            {
                Console.Write("Received Word: 0x"); Console.Write(readdata.ToString("X8"));
            }
            else
            {
                Console.WriteLine("Error getting Read 32");
                GetErrorStatus(stat);
            }
        }
        /// <summary>
        /// The 64-bit value arrives as ulong and prints as sixteen hex digits; nothing is returned
        /// to the caller.
        /// </summary>
        public static void SMBusRead64(int slaveAddress, int command)
        {
            ulong readdata = 0;
            int stat = SMBus_Read64(handle, slaveAddress, command, ref readdata);
            if (stat == 0)
            {
                Console.Write("Received Word: 0x"); Console.Write(readdata.ToString("X16"));
            }
            else
            {
                Console.WriteLine("Error getting Read 64");
                GetErrorStatus(stat);
            }
        }
        /// <summary>
        /// Reads a block into a 255-byte unmanaged buffer, copies out as many bytes as the driver
        /// reports and frees the buffer. On success data holds those bytes; on failure data is
        /// null.
        /// </summary>
        public static int SMBusReadBlock(int slaveAddress, int command, out byte[] data)
        {
            int NumberOfByte = 0;
            // The buffer is a fixed 255 bytes whatever the device sends; NumberOfByte decides how
            // much of it is copied back.
            IntPtr ptr = Marshal.AllocHGlobal(255);
            int stat = SMBus_ReadBlock(handle, slaveAddress, command, ptr, ref NumberOfByte);

            // The copy and the free happen before the status is checked, so the unmanaged buffer
            // is released on both paths.
            byte[] array = new byte[NumberOfByte];
            Marshal.Copy(ptr, array, 0, NumberOfByte);
            Marshal.FreeHGlobal(ptr);
            if(stat == 0)
            {
                Console.Write("Received block: 0x");
                // Bytes print from the last index to the first. A received array {0x12, 0x34}
                // shows as "0x3412", while data keeps the original order.
                for (int i = NumberOfByte - 1; i >= 0; i--)
                {
                    Console.Write(array[i].ToString("X2"));
                }
                data = array;
            }
            else
            {
                Console.WriteLine("Error getting Read Block");
                GetErrorStatus(stat);
                data = null;
            }
            return stat;
        }
        /// <summary>
        /// SMBusPecEnable and SMBusPecDisable differ only in the native call and the messages;
        /// SMBusGetPecStatus reads the resulting setting back.
        /// </summary>
        public static int SMBusPecEnable()
        {
            int result = SMBus_PecEnable(handle);
            if (result == 0)
            {
                Console.WriteLine("Enable PEC Success!");
            }
            else
            {
                Console.WriteLine("Error enabling PEC");
                GetErrorStatus(result);
            }
            return result;
        }
        public static int SMBusPecDisable()
        {
            int result = SMBus_PecDisable(handle);
            if (result == 0)
            {
                Console.WriteLine("Disable PEC Success!");
            }
            else
            {
                Console.WriteLine("Error disabling PEC");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// Menu choices 1, 2 and 3 become driver codes 0, 1 and 2, which SMBusGetBusSpeed prints as
        /// 100 KBPS, 400 KBPS and 1 MBPS.
        /// </summary>
        public static int SMBusSetBUSSpeed(int busSpeed)
        {
            int result = 0;
            if (busSpeed == 1)
            {
                result = SMBus_SetBusSpeed(handle, 0);
            }
            else if (busSpeed == 2)
            {
                result = SMBus_SetBusSpeed(handle, 1);
            }
            else if (busSpeed == 3)
            {
                result = SMBus_SetBusSpeed(handle, 2);
            }
            // For any other busSpeed no native call is made, result stays 0 and the success
            // message is printed.
            if (result == 0)
            {
                Console.WriteLine("Set Bus Speed Success!");
            }
            else
            {
                Console.WriteLine("Error setting Bus Speed");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// The timeout value goes to the driver unchanged, and the status is only printed, not
        /// returned.
        /// </summary>
        public static void SMBusSetClockTimeOut(int timeout)
        {
            int result = SMBus_SetClockTimeout(handle, timeout);
            if (result == 0)
            {
                Console.WriteLine("Set clock timeout Success!");
            }
            else
            {
                Console.WriteLine("Error setting Clock Timeout");
                GetErrorStatus(result);
            }
        }
        public static void SMBusQuickCommand(int slaveAddress, int isTrue)
        {
            // The subtraction changes only the local copy of isTrue. An input of 1 becomes 0 and
            // passes false; 2 becomes 1 and passes true; any input other than 1 passes true.
            int result = SMBus_QuickCommand(handle, slaveAddress, Convert.ToBoolean(isTrue -= 1));
            if (result == 0)
            {
                Console.WriteLine("Quick Command Success!");
            }
            else
            {
                Console.WriteLine("Error Quick Command");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// Sends only the command byte to the slave, with no data; the status is returned so
        /// callers can react to failure.
        /// </summary>
        public static int SMBusSendCommandByte(int slaveAddress, int command)
        {
            int result = SMBus_SendByte(handle, slaveAddress, command);
            if (result == 0)
            {
                Console.WriteLine("Send command byte success!");
            }
            else
            {
                Console.WriteLine("Error sending byte");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// The byte read from the device is printed as two hex digits and is not returned.
        /// </summary>
        public static void SMBusReceiveAddressByte(int slaveAddress)
        {
            int address = 0;
            int result = SMBus_ReceiveByte(handle, slaveAddress, ref address);
            if (result == 0)
            {
                Console.WriteLine("Receive Address Byte Success!");
                Console.Write("Received Command: 0x"); Console.WriteLine(address.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error receive address byte");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// data starts at 0 for the same out/ref reasons as in SMBusReadWord. On success it is
        /// printed as two hex digits and is also handed back to the caller.
        /// </summary>
        public static int SMBusReadDataByte(int slaveAddress, int command, out int data)
        {
            data = 0;
            int result = SMBus_ReadByte(handle, slaveAddress, command, ref data);
            if (result == 0)
            {
                Console.WriteLine("Read Byte Success!");
                Console.Write("Read Byte: 0x");Console.WriteLine(data.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error getting read data byte");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// writedata is passed on as an int without any range check here, so any narrowing to a
        /// byte is left to the driver.
        /// </summary>
        public static int SMBusWriteDataByte(int slaveAddress, int command, int writedata)
        {
            int result = SMBus_WriteByte(handle, slaveAddress, command, writedata);
            if (result == 0)
            {
                Console.WriteLine("Write Byte Success!");
            }
            else
            {
                Console.WriteLine("Error getting write data byte");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// As with the byte write, the word value is not masked or checked before the native call.
        /// </summary>
        public static int SMBusWriteDataWord(int slaveAddress, int command, int writedata)
        {
            int result = SMBus_WriteWord(handle, slaveAddress, command, writedata);
            if (result == 0)
            {
                Console.WriteLine("Write Word Success!");
            }
            else
            {
                Console.WriteLine("Error getting write data word");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// Writes writedata and reads a word back in one transaction; the reply is printed as four
        /// hex digits and not returned.
        /// </summary>
        public static void SMBusProcessCall(int slaveAddress, int command, int writedata)
        {
            int readdata = 0;
            int stat = SMBus_ProcessCall(handle, slaveAddress, command, writedata, ref readdata);
            if(stat == 0)
            {
                Console.Write("Received Word: 0x"); Console.Write(readdata.ToString("X4"));
            }
            else
            {
                Console.WriteLine("Error getting Process Call");
                GetErrorStatus(stat);
            }
            
        }

        /// <summary>
        /// Sends hex-encoded bytes and prints the block that comes back; nothing is returned.
        /// writedata must hold an even number of hex digits, because an odd count makes Substring
        /// throw on the final character, and a non-hex pair makes Convert.ToByte throw.
        /// </summary>
        public static void SMBusProcessCallBlock(int slaveAddress, int command, string writedata, int NumberOfWriteBytes)
        {
            int readByteCount = 0;
            IntPtr ptr = Marshal.AllocHGlobal(255);
            // Each pair of characters becomes one byte, so "12AB" parses to {0x12, 0xAB}.
            byte[] byteData = new byte[writedata.Length / 2];
            for (int i = 0; i < writedata.Length; i += 2)
            {
                byteData[i / 2] = Convert.ToByte(writedata.Substring(i, 2), 16);
            }
            // Reversal puts the last pair first, so "12AB" is sent as {0xAB, 0x12}.
            Array.Reverse(byteData);
            // The write buffer is sized exactly to the parsed bytes, while the read buffer in ptr
            // stays at 255.
            IntPtr ptr2 = Marshal.AllocHGlobal(byteData.Length);
            Marshal.Copy(byteData, 0, ptr2, byteData.Length);
            // NumberOfWriteBytes is passed separately from the buffer length. The driver is told
            // this count, capped at byteData.Length.
            int stat = SMBus_ProcessCallBlock(handle, slaveAddress, command, ptr2, ptr, Math.Min(NumberOfWriteBytes, byteData.Length), ref readByteCount);
            // The managed copy is 255 bytes long, but only the first readByteCount entries are
            // filled and printed.
            byte[] array = new byte[255];
            Marshal.Copy(ptr, array, 0, readByteCount);
            // Both unmanaged buffers are freed before the status check, so neither is kept after a
            // failed call.
            Marshal.FreeHGlobal(ptr2);
            Marshal.FreeHGlobal(ptr);
            if (stat == 0)
            {
                Console.Write("Received Word: 0x");
                // As in SMBusReadBlock, the reply prints from the highest index down.
                for (int i = readByteCount - 1; i >= 0; i--)
                {
                    Console.Write(array[i].ToString("X2"));
                }
            }
            else
            {
                Console.WriteLine("Error getting Process Call Block");
                GetErrorStatus(stat);
            }

        }
        /// <summary>
        /// The 32-bit write reports through the console only; the status is not returned.
        /// </summary>
        public static void SMBusWrite32(int slaveAddress, int command, int writedata)
        {
            int result = SMBus_Write32(handle, slaveAddress, command, writedata);
            if (result == 0)
            {
                Console.WriteLine("Write 32 Success!");
            }
            else
            {
                Console.WriteLine("Error getting write 32 data");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// The value is passed as a signed long; the status is printed but not returned.
        /// </summary>
        public static void SMBusWrite64(int slaveAddress, int command, long writedata)
        {
            int result = SMBus_Write64(handle, slaveAddress, command, writedata);
            if (result == 0)
            {
                Console.WriteLine("Write 64 Success!");
            }
            else
            {
                Console.WriteLine("Error getting write 64 data");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// Parses writedata the same way as SMBusProcessCallBlock and carries the same rule of an
        /// even number of hex digits.
        /// </summary>
        public static void SMBusWriteBlock(int slaveAddress, int command, string writedata,int NumberOfBytes)
        {
            byte[] byte_array = new byte[writedata.Length / 2];
            for (int i = 0; i < writedata.Length; i += 2)
            {
                byte_array[i / 2] = Convert.ToByte(writedata.Substring(i, 2), 16);
            }
            // Reversed so that the last hex pair in the text is the first byte written.
            Array.Reverse(byte_array);
            // Calls the byte-array overload, which takes the count before the array and caps it at
            // the array length.
            SMBusWriteBlock(slaveAddress, command,NumberOfBytes,byte_array);
        }
        /// <summary>
        /// The unmanaged copy is sized to the array, and NumberOfBytes, capped at the array length,
        /// is what the driver receives as the count. The buffer is freed right after the call,
        /// before the result is checked.
        /// </summary>
        public static int SMBusWriteBlock(int slaveAddress, int command , int NumberOfBytes, byte[] writeDataArray)
        {
            // When the array is empty, the copy is zero bytes long and the count passed on becomes
            // 0.
            IntPtr ptr = Marshal.AllocHGlobal(writeDataArray.Length);
            Marshal.Copy(writeDataArray, 0, ptr, writeDataArray.Length);
            // Worked example: NumberOfBytes 5 with a 3-byte array sends 3, and NumberOfBytes 2
            // with the same array sends only the first 2 bytes.
            int result = SMBus_WriteBlock(handle, slaveAddress, command, ptr, Math.Min(NumberOfBytes, writeDataArray.Length));
            Marshal.FreeHGlobal(ptr);
            if (result == 0)
            {
                Console.WriteLine("Write Block Success!");
            }
            else
            {
                Console.WriteLine("Error getting write block");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// The PEC flag comes back through a ref bool and is printed as Enabled or Disabled;
        /// nothing is returned.
        /// </summary>
        public static void SMBusGetPecStatus()
        {
            bool pecStatus = false;
            int result = SMBus_GetPecStatus(handle, ref pecStatus);
            if (result == 0)
            {
                Console.WriteLine("Get Support Command Success!");
                Console.Write("PEC Status: ");
                if (pecStatus)
                {
                    Console.WriteLine("Enabled");
                }
                else
                {
                    Console.WriteLine("Disabled");
                }
            }
            else
            {
                Console.WriteLine("Error receiving PEC status");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// BusSpeed returns the raw driver code, 0, 1 or another value, and not the menu number
        /// that SMBusSetBUSSpeed accepts.
        /// </summary>
        public static int SMBusGetBusSpeed(out int BusSpeed)
        {
            BusSpeed = 0;
            int result = SMBus_GetBusSpeed(handle, ref BusSpeed);
            if (result == 0)
            {
                Console.WriteLine("Get Support Command Success!");
                Console.Write("Bus Speed: ");
                // Any code other than 0 or 1 is printed as 1 MBPS.
                if (BusSpeed == 0)
                {
                    Console.WriteLine("100 KBPS");
                }
                else if (BusSpeed == 1)
                {
                    Console.WriteLine("400 KBPS");
                }
                else
                {
                    Console.WriteLine("1 MBPS");
                }
            }
            else
            {
                Console.WriteLine("Error receiving bus speed");
                GetErrorStatus(result);
            }
            return result;
        }
        /// <summary>
        /// Prints the timeout reported by the driver followed by " ms"; the value is not returned.
        /// </summary>
        public static void SMBusGetClockLowTimeout()
        {
            int clocklow_timeout = 0;
            int result = SMBus_GetClockTimeout(handle, ref clocklow_timeout);
            if (result == 0)
            {
                Console.WriteLine("Get Support Command Success!");
                // Both writes omit a newline, so the next console output continues on the same
                // line.
                Console.Write("Clock Low Timeout: " + clocklow_timeout.ToString()); Console.Write(" ms");
            }
            else
            {
                Console.WriteLine("Error receiving clock low timeout");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// Reads the raw line state as one int and decodes two bits from it; for busState 2 it
        /// prints SCL Low and SDA High.
        /// </summary>
        public static void SMBusGetBusstate()
        {
            int busState = 0;
            int result = SMBus_ReadI2CBusstate(handle, ref busState);
            if (result == 0)
            {
                Console.WriteLine("Get I2C Bus state Success!");
                Console.Write("SCL Line: ");
                // Bit 0 (0x01) carries the SCL level.
                if ((busState & 0X01) == 0X01)
                {
                    Console.WriteLine("High");
                }
                else
                {
                    Console.WriteLine("Low");
                }
                Console.Write("SDA Line: ");
                // Bit 1 (0x02) carries the SDA level; higher bits are ignored.
                if ((busState & 0X02) == 0X02)
                {
                    Console.WriteLine("High");
                }
                else
                {
                    Console.WriteLine("Low");
                }
            }
            else
            {
                Console.WriteLine("Error Getting I2C Bus state");
                GetErrorStatus(result);
            }
        }
        /// <summary>
        /// clocklowus goes to the driver unchanged, and the outcome is only printed.
        /// </summary>
        public static void SMBusSimulateClocklowstretch(int clocklowus)
        {
            int result = SMBus_SimulateClocklowstretching(handle, clocklowus);
            if(result == 0)
            {
                Console.WriteLine("Simulating Clock low stretching Success!");
            }
            else
            {
                Console.WriteLine("Error Simulating Clock low stretch");
                GetErrorStatus(result);
            }
        }
    }
}
