/*
 * Wraps the adapter's PMBus calls as static console-driven methods on top of Communication. These
 * cover extended byte and word reads and writes, control lines, group commands, alert handling and
 * zone reads. Every method passes the shared handle from Communication, so a device must be
 * connected first, and reports a nonzero status through Communication.GetErrorStatus. Simple calls
 * exchange ints through ref, while group commands, ARA listing and zone reads move bytes through
 * unmanaged buffers that are freed right after the native call. Zone reads return a packed byte
 * stream that is walked record by record, using the low bit of each slave address byte to decide
 * whether a page byte follows.
 */
using System;
using System.Runtime.InteropServices;

namespace CALTERIX.USB2GPIO2
{
    class PMBus_Commands : Communication
    {
        //Reference Dlls
        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary")]
        static extern IntPtr LoadLibrary(String dllToLoad);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ExtendedReadWord(int handle, int Slaveaddress, int Command, int ExtendedCommand, ref int readdata);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ExtendedReadByte(int handle, int slaveAddress, int command, int ExtendedComamnd, ref int readbyte);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ExtendedWriteByte(int handle, int slaveAddress, int command, int ExtendedCommand, int writeByte);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ExtendedWriteWord(int handle, int slaveAddress, int command, int ExtendedCommand, int writeWord);
        
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_SetControlLine(int handle, int controlLine, int isHigh);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_GetControlLine(int handle, int controlLine, ref int isHigh);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_GroupCommand(int handle, IntPtr GroupCommandArrayPtr, int GroupCommandArrayLength, ref int LastExecutedSlaveAddress, ref int LastExecutedCommandId);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_GetAllARA(int handle, IntPtr slaveAddress, ref int NumberOfSlaves, ref int alertPinStatus);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_GetARA(int handle, ref int address);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_IsAlertInterruptHandlingEnabled(int handle, ref bool isAlertEnabled);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_GetAlertPinStatus(int handle, ref int alertPinStatus);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_EnableAlertInterruptHandling(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_DisableAlertInterruptHandling(int handle);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ZoneReadWord(int handle, int Slaveaddress, IntPtr ReadData, ref int NumberOfBytes, int CommandCtrlWord, int CommandIdOrStatusword);
        [DllImport("USB2GPIOv2.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern int PMBus_ZoneReadByte(int handle, int Slaveaddress, IntPtr ReadData, ref int NumberOfBytes, int CommandCtrlWord, int CommandIdOrStatusword);

        /// <summary>
        /// Repeats the base class's driver check, so using this type first also loads the driver.
        /// </summary>
        static PMBus_Commands()
        {
            if (!DriverLoader.Loaded)
                if (!DriverLoader.Load())
                    throw new Exception("Unable to load driver");
        }
        //PMBusExtendedReadWord
        public static int PMBusExtendedReadWord(int slaveAddress, int command, int ExtendedCommand, out int readData)
        {
            // readData must be assigned before it is passed by ref. The other out-parameter
            // methods here start from 0 the same way.
            readData = 0;
            int status = PMBus_ExtendedReadWord(handle, slaveAddress, command, ExtendedCommand, ref readData);

            if (status == 0)
            {
                Console.Write("Received Word: 0x");
                // X2 sets only a minimum width, so a word of 0x1234 prints as 1234 and 0x7 prints
                // as 07, and no newline follows.
                Console.Write(readData.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error Extended Read Word");
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusSetControlLine
        public static int PMBusSetControlLine(int ControlLineMask, int isHigh)
        {
            // The mask and isHigh are passed straight through, and the native side decides which
            // bits map to which lines.
            int status = PMBus_SetControlLine(handle, ControlLineMask, isHigh);
            if (status == 0)
            {
                Console.WriteLine("Set Control Line Success Success!");
            }
            else
            {
                Console.WriteLine("Error setting control line ");
                Console.Write(ControlLineMask++);
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusGetControlLine
        public static int PMBusGetControlLine(int ControlLineMask, out int isHigh)
        {
            isHigh = 0;
            // isHigh receives the value read by the native call, and both it and the mask are
            // printed in hex on success.
            int status = PMBus_GetControlLine(handle, ControlLineMask, ref isHigh);
            if (status == 0)
            {
                Console.WriteLine("Get Control Line Success!");
                Console.WriteLine("Control Line mask:" + ControlLineMask.ToString("X2"));
                Console.WriteLine("Control line value:" + isHigh.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error getting control line ");
                Console.Write(ControlLineMask++);
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusExtendedReadDataByte
        public static int PMBusExtendedReadDataByte(int slaveAddress, int command, int ExtendedCommand, out int data)
        {
            data = 0;
            int status = PMBus_ExtendedReadByte(handle, slaveAddress, command, ExtendedCommand, ref data);

            if (status == 0)
            {
                Console.WriteLine("Extended Read Byte Success!");
                Console.Write("Read Byte: 0x");
                Console.WriteLine(data.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error getting extended read data byte");
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusExtendedWriteDataByte
        public static int PMBusExtendedWriteDataByte(int slaveAddress, int command, int ExtendedCommand, int writedata)
        {
            // writedata is passed as a full int, and the native side decides how much of it is
            // sent.
            int status = PMBus_ExtendedWriteByte(handle, slaveAddress, command, ExtendedCommand, writedata);

            if (status == 0)
            {
                Console.WriteLine("Extended Write Byte Success!");
            }
            else
            {
                Console.WriteLine("Error Extended write data byte");
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusExtendedWriteDataWord
        public static int PMBusExtendedWriteDataWord(int slaveAddress, int command, int ExtendedCommand, int writedata)
        {
            int status = PMBus_ExtendedWriteWord(handle, slaveAddress, command, ExtendedCommand, writedata);

            if (status == 0)
            {
                Console.WriteLine("Extended Write Word Success!");
            }
            else
            {
                Console.WriteLine("Error Extended write data word");
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusGroupCommand
        public static void PMBusGroupCommand(byte[] GroupCommandArray, int Numberofbytes)
        {
            int LastExecutedSlaveAddress = 0;
            int LastExecutedCommandId = 0;

            // The whole array is copied, but Numberofbytes is passed unchanged, without the cap at
            // the array length that I2CWrite applies.
            IntPtr pnt1 = Marshal.AllocHGlobal(GroupCommandArray.Length);
            Marshal.Copy(GroupCommandArray, 0, pnt1, GroupCommandArray.Length);
            // The native side reports, through the two ref values, the slave address and command
            // id it last executed.
            int status = PMBus_GroupCommand(handle, pnt1, Numberofbytes, ref LastExecutedSlaveAddress, ref LastExecutedCommandId);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("Group Command Success!");
            }
            else
            {
                Console.WriteLine("Error sending group command");
                Communication.GetErrorStatus(status);
            }

            // Printed on failure as well as success, and still 0 if the native call never wrote
            // them.
            Console.WriteLine("Last Executed Slave Address: 0x" + LastExecutedSlaveAddress.ToString("X2"));
            Console.WriteLine("Last Executed Command Id: 0x" + LastExecutedCommandId.ToString("X2"));
        }
        //PMBusGetAllARA
        public static void PMBusGetAllARA()
        {
            int NumberOfSlaves = 0;
            int alertPinStaus = 0;

            // The address list is written into a 128-byte buffer, and NumberOfSlaves tells how
            // many bytes of it to copy.
            IntPtr pnt1 = Marshal.AllocHGlobal(128);
            int status = PMBus_GetAllARA(handle, pnt1, ref NumberOfSlaves, ref alertPinStaus);
            // The copy runs before status is checked and uses NumberOfSlaves as the length, so
            // with 3 slaves the first 3 bytes are copied, one address per byte.
            byte[] slaveaddr = new byte[NumberOfSlaves];
            Marshal.Copy(pnt1, slaveaddr, 0, NumberOfSlaves);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                Console.WriteLine("Get ARA Success!");
                for (int i = 0; i < NumberOfSlaves; i++)
                {
                    Console.WriteLine("Slave Address: 0x" + slaveaddr[i].ToString("X2"));
                }
                // 0 prints Low and any other value prints High.
                if (alertPinStaus == 0)
                    Console.WriteLine("Alert Pin status: Low");
                else
                    Console.WriteLine("Alert Pin status: High");
            }
            else
            {
                Console.WriteLine("Error getting ARA");
                Communication.GetErrorStatus(status);
            }
        }
        //PMBusGetARA
        public static void PMBusGetARA()
        {
            int address = 0;
            int status = PMBus_GetARA(handle, ref address);

            if (status == 0)
            {
                Console.WriteLine("Receive Address Byte Success!");
                // The value printed after "Received Command" is the address the native call
                // returned.
                Console.Write("Received Command: 0x");
                Console.WriteLine(address.ToString("X2"));
            }
            else
            {
                Console.WriteLine("Error receive address byte");
                Communication.GetErrorStatus(status);
            }
        }
        //PMBusAlertPinStatus
        public static int PMBusAlertPinStatus(out int alertPinStatus)
        {
            alertPinStatus = 0;
            int status = PMBus_GetAlertPinStatus(handle, ref alertPinStatus);
            if (status == 0)
            {
                Console.WriteLine("Getting Alert Pin Status Success!");
                // 0 prints Low and any other value prints High.
                if (alertPinStatus == 0)
                {
                    Console.WriteLine("Alert Line Low");
                }
                else
                {
                    Console.WriteLine("Alert Line High");
                }
            }
            else
            {
                Console.WriteLine("Error getting alert pin status");
                Communication.GetErrorStatus(status);
            }

            return status;
        }
        //PMBusIsAlertEnabled
        public static void PMBusIsAlertEnabled()
        {
            bool isAlertEnabled = false;
            int status = PMBus_IsAlertInterruptHandlingEnabled(handle, ref isAlertEnabled);
            if (status == 0)
            {
                Console.WriteLine("Getting Alert Interrupt enable status Success!");
                if (isAlertEnabled == false)
                {
                    Console.WriteLine("Alert Interrupt Disabled!");
                }
                else
                {
                    Console.WriteLine("Alert Interrupt Enabled.");
                }
            }
            else
            {
                Console.WriteLine("Error getting alert Interrupt enable status");
                Communication.GetErrorStatus(status);
            }
        }
        //PMBusEnableAlert
        public static void PMBusEnableAlert()
        {
            int status = PMBus_EnableAlertInterruptHandling(handle);

            if (status == 0)
            {
                Console.WriteLine("Alert Enabled!");
            }
            else
            {
                Console.WriteLine("Error enabling alert");
                Communication.GetErrorStatus(status);
            }
        }
        //PMBusDisableAlert
        public static void PMBusDisableAlert()
        {
            int status = PMBus_DisableAlertInterruptHandling(handle);

            if (status == 0)
            {
                Console.WriteLine("Alert Disabled!");
            }
            else
            {
                Console.WriteLine("Error disabling alert");
                Communication.GetErrorStatus(status);
            }
        }
        //PMBusZoneReadByte
        public static void PMBusZoneReadByte(int slaveAddress, int CommandCtrlWord, int CommandIdRStatusMask)
        {
            int NumberOfBytes = 0;
            // A 255-byte buffer receives the packed zone data, and NumberOfBytes is set by the
            // native call to the count returned.
            IntPtr pnt1 = Marshal.AllocHGlobal(255);
            int status = PMBus_ZoneReadByte(handle, slaveAddress, pnt1, ref NumberOfBytes, CommandCtrlWord, CommandIdRStatusMask);
            // ReadData always has 255 entries, but only the first NumberOfBytes come from the
            // buffer and the rest stay 0.
            byte[] ReadData = new byte[255];
            Marshal.Copy(pnt1, ReadData, 0, NumberOfBytes);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                // Records vary in length, so i is advanced inside the loop body rather than in the
                // for header.
                for (int i = 0; i < NumberOfBytes; )
                {
                    // Each label is written with WriteLine and its value with Write, so every
                    // value appears at the start of the following line.
                    Console.WriteLine("Slave Address :0x");
                    Console.Write(ReadData[i + 1].ToString("X2"));
                    // Each record holds a data byte at i and a slave address byte at i+1, and when
                    // the address's low bit is set a page byte follows at i+2. With bytes 55 41 02
                    // 66 40 and NumberOfBytes 5, the first record has address 0x41, page 0x02 and
                    // data 0x55, moving i to 3. The second has address 0x40 and data 0x66, moving
                    // i to 5 and ending the loop.
                    if (((ReadData[i + 1]) & 0x01) == 0x01)
                    {
                        Console.WriteLine("Page Number :0x");
                        Console.Write(ReadData[i + 2].ToString("X2"));
                        Console.WriteLine("Data :0x");
                        Console.Write(ReadData[i].ToString("X2"));
                        i += 3;
                    }
                    else
                    {
                        Console.WriteLine("Data :0x");
                        Console.Write(ReadData[i].ToString("X2"));
                        i += 2;
                    }
                }
            }
            else
            {
                Console.WriteLine("Error getting Zone Read Byte");
                Communication.GetErrorStatus(status);
            }
        }

        /// <summary>
        /// Walks the result the same way as PMBusZoneReadByte, but for the word variant of the
        /// native call, whose records carry two data bytes.
        /// </summary>
        public static void PMBusZoneReadWord(int slaveAddress, int CommandCtrlWord, int CommandIdRStatusMask)
        {
            int NumberOfBytes = 0;
            IntPtr pnt1 = Marshal.AllocHGlobal(255);
            // Uses a 255-byte buffer, with NumberOfBytes filled by the native call as in the byte
            // variant.
            int status = PMBus_ZoneReadWord(handle, slaveAddress, pnt1, ref NumberOfBytes, CommandCtrlWord, CommandIdRStatusMask);
            byte[] ReadData = new byte[255];
            Marshal.Copy(pnt1, ReadData, 0, NumberOfBytes);
            Marshal.FreeHGlobal(pnt1);

            if (status == 0)
            {
                // As in the byte variant, i is advanced inside the body by the length of each
                // record.
                for (int i = 0; i < NumberOfBytes; )
                {
                    Console.WriteLine("Slave Address :0x");
                    Console.Write(ReadData[i+2].ToString("X2"));
                    // Data sits at i and i+1, the slave address at i+2, and a page byte at i+3
                    // when the address's low bit is set, giving 4-byte or 3-byte records. Bytes 34
                    // 12 41 02 give address 0x41, page 0x02 and data 3412, moving i to 4.
                    if (((ReadData[i+2]) & 0x01) == 0x01)
                    {
                        Console.WriteLine("Page Number :0x");
                        Console.Write(ReadData[i+3].ToString("X2"));
                        Console.WriteLine("Data :0x");
                        // Data bytes print in stored order, i then i+1, so 34 12 prints as 3412.
                        Console.Write(ReadData[i].ToString("X2"));
                        Console.Write(ReadData[i+1].ToString("X2"));
                        i += 4;
                    }
                    else
                    {
                        Console.WriteLine("Data :0x");
                        Console.Write(ReadData[i].ToString("X2"));
                        Console.Write(ReadData[i+1].ToString("X2"));
                        i += 3;
                    }
                }
            }
            else
            {
                Console.WriteLine("Error getting Zone Read Word");
                Communication.GetErrorStatus(status);
            }
        }
    }
}
