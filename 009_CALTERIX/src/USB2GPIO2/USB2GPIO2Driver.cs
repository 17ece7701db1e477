/*
 * Drives a USB-to-GPIO board by adapting the adapter-driver interfaces to static native command
 * classes (Communication, SMBus_Commands, PMBus_Commands, I2C_Commands). Construction wraps a HID
 * device set, subscribes to its attach and detach notifications, and opens the board by index. On
 * reattach, the device set is rebuilt from its path and the board is reopened before
 * AdapterReattached is raised. Most bus methods forward their arguments and map a native status of
 * 0 to Success and anything else to an error status. The open handle lives in Communication, so
 * Connect copies it into Handle and Dispose disconnects through it. Pull-ups are translated
 * between SMBusAdapter.ResistorValue and one register byte: SDA in bits 0-2, SCL in bits 4-6 and
 * SMBALERT# in bit 7.
 */
using System;
using System.Runtime.InteropServices;
using Hid.Win32;
using Hid;
using CALTERIX.USB2GPIO2;

namespace CALTERIX.SAA
{
    /// <summary>
    /// USB-TO-GPIO2 Control Module
    /// </summary>
    public class USB2GPIODriver
        : MarshalByRefObject
        , IAdapterDriver
        , IDisposable
        , ISMBusAdapterDriver
        , IAdapterDriverExtras
        , II2CAdapterDriver
    {
        /// <summary>
        /// Boards with older firmware need an upgrade (SMBusAdapter.Firmware_Upgrade_Required).
        /// </summary>
        public static Version Version_Acceptable = new Version(1, 0, 0);

        /// <summary>
        /// HID device set behind the board. Create replaces and disposes it, and Recreate and
        /// USB_Pathname read its Pathname.
        /// </summary>
        public Win32DeviceSet Device;

        /// <summary>
        /// The board's 1-based number in the native library's list, which Connect opens.
        /// </summary>
        public int Index { get; private set; }

        /// <summary>
        /// The native handle of the open board; not positive when it is not connected.
        /// </summary>
        public int Handle { get; private set; }

        /// <summary>
        /// Index must be assigned before Create, because Create runs Init_Board, which calls
        /// Connect with Index. A failed open makes the constructor throw.
        /// </summary>
        public USB2GPIODriver(HidDevice device, int index)
        {
            Index = index;
            Create(device);
        }

        /// <summary>
        /// Request codes of the board's SMBus commands.
        /// </summary>
        public enum SMBusCmdID
        {
            /// <summary>
            /// These codes have explicit values starting at 1, unlike the PMBus and I2C lists
            /// below, which start at 0.
            /// </summary>
            SMBUS_SET_BUSSPEED = 1, SMBUS_GET_BUSSPEED = 2, SMBUS_SET_CLOCK_LOW_TIMEOUT = 3, SMBUS_GET_CLOCK_LOW_TIMEOUT = 4,
            SMBUS_ENABLE_PEC = 5, SMBUS_GET_PEC_STATUS = 6, SMBUS_QUICK_COMMAND = 7, SMBUS_SEND_BYTE = 8,
            SMBUS_RECEIVE_BYTE = 9, SMBUS_WRITE_BYTE = 10, SMBUS_READ_BYTE = 11, SMBUS_WRITE_WORD = 12,
            SMBUS_READ_WORD = 13, SMBUS_WRITE_32 = 14, SMBUS_READ_32 = 15, SMBUS_WRITE_64 = 16, SMBUS_READ_64 = 17,
            SMBUS_WRITE_BLOCK = 18, SMBUS_READ_BLOCK = 19, SMBUS_PROCESS_CALL = 20, SMBUS_PROCESS_CALL_BLOCK = 21,
            SMBUS_READ_BUS_STATE = 22, SMBUS_SIMULATE_CLOCK_LOW_TIMEOUT = 23
        }

        public enum PMBusCmdID
        {
            /// <summary>
            /// Without explicit values these number from 0 in declaration order, so
            /// PMBUS_EXTENDED_READ_BYTE is 0 and PMBUS_ZONE_READ_WORD is 12.
            /// </summary>
            PMBUS_EXTENDED_READ_BYTE, PMBUS_EXTENDED_WRITE_BYTE, PMBUS_EXTENDED_READ_WORD, PMBUS_EXTENDED_WRITE_WORD,
            PMBUS_SET_CONTROL, PMBUS_GET_CONTROL, PMBUS_GROUP_COMMAND, PMBUS_ENABLE_ALERT_INT, PMBUS_IS_ALERT_ENABLED,
            PMBUS_GET_ALERT_PIN_STATUS, PMBUS_GET_ARA, PMBUS_ZONE_READ_BYTE, PMBUS_ZONE_READ_WORD
        }

        public enum I2CCmdID
        {
            I2C_WRITE, I2C_READ, I2C_WRITE_READ, BURST_I2C_WRITE, BURST_I2C_READ, BURST_I2C_WRITE_READ
        }

        /// <summary>
        /// SDA pull-up codes, bits 0-2 of the board's resistor configuration. Bit 0 connects 2.2 kΩ,
        /// bit 1 1 kΩ and bit 2 499 Ω; more bits connect them in parallel (2.2 kΩ || 1 kΩ = 688 Ω).
        /// </summary>
        public enum SDAResistorValue
        {
            /// <summary>
            /// Worked parallel values: 0x05 is 2.2 kΩ || 499 Ω ≈ 407 Ω, 0x06 is 1 kΩ || 499 Ω ≈ 333
            /// Ω, and 0x07 is all three ≈ 289 Ω.
            /// </summary>
            OpenDrain = 0x00, Ohm2k2 = 0x01, Ohm1k = 0x02, Ohm688R = 0x03, Ohm499R = 0x04, Ohm407R = 0x05, Ohm333R = 0x06, Ohm289R = 0x07
        }

        /// <summary>
        /// SCL pull-up codes, the SDA codes moved to bits 4-6.
        /// </summary>
        public enum SCLResistorValue
        {
            /// <summary>
            /// Each value is the matching SDA code shifted left by 4. For example, Ohm1k is 0x02
            /// &lt;&lt; 4 = 0x20, so both lines can be ORed into one register byte.
            /// </summary>
            OpenDrain = 0x00, Ohm2k2 = 0x10, Ohm1k = 0x20, Ohm688R = 0x30, Ohm499R = 0x40, Ohm407R = 0x50, Ohm333R = 0x60, Ohm289R = 0x70
        }

        /// <summary>
        /// Bit 7 connects the 2.2 kΩ SMBALERT# pull-up, which disables plain open drain.
        /// </summary>
        public enum ALERTResistorValue
        {
            /// <summary>
            /// Only bit 7 is defined. Any other bit pattern cast to this type matches neither
            /// member.
            /// </summary>
            OpenDrain = 0x00, Disabled = 0x80
        }

        /// <summary>
        /// SMBusAdapter.ResistorValue of each SDA code, indexed by the code.
        /// </summary>
        private static readonly SMBusAdapter.ResistorValue[] Resistor_Values = {
            SMBusAdapter.ResistorValue.OpenDrain, SMBusAdapter.ResistorValue.Ohm22k, SMBusAdapter.ResistorValue.Ohm1k,
            SMBusAdapter.ResistorValue.Ohm668, SMBusAdapter.ResistorValue.Ohm499, SMBusAdapter.ResistorValue.Ohm407R,
            SMBusAdapter.ResistorValue.Ohm333R, SMBusAdapter.ResistorValue.Ohm289R };

        /// <summary>
        /// The SDA code is used directly as the table index. A code outside 0-7 throws
        /// IndexOutOfRangeException.
        /// </summary>
        public static SMBusAdapter.ResistorValue From_USB2GPIO_Data_Resistor_Value(SDAResistorValue value)
        {
            return Resistor_Values[(int)value];
        }

        public static SMBusAdapter.ResistorValue From_USB2GPIO_Clock_Resistor_Value(SCLResistorValue value)
        {
            // Shifts the SCL code back into SDA range before the lookup. For example, Ohm499R 0x40
            // >> 4 = 4 gives Ohm499.
            return Resistor_Values[(int)value >> 4];
        }

        public static SMBusAdapter.ResistorValue From_USB2GPIO_Alert_Resistor_Value(ALERTResistorValue value)
        {
            // Only Disabled (bit 7 set) maps to 2.2 kΩ. Every other value, including unknown bit
            // patterns, maps to OpenDrain.
            return value == ALERTResistorValue.Disabled ? SMBusAdapter.ResistorValue.Ohm22k : SMBusAdapter.ResistorValue.OpenDrain;
        }

        public static SDAResistorValue To_USB2GPIO_Data_Resistor_Value(SMBusAdapter.ResistorValue value)
        {
            // Reverses the table lookup. A value not in the table makes Array.IndexOf return -1,
            // which is cast to the enum without an exception.
            return (SDAResistorValue)Array.IndexOf(Resistor_Values, value);
        }

        public static SCLResistorValue To_USB2GPIO_Clock_Resistor_Value(SMBusAdapter.ResistorValue value)
        {
            // Reuses the SDA mapping and shifts it into bits 4-6. For example, Ohm1k gives 0x02 <<
            // 4 = 0x20, and a value missing from the table gives -1 << 4 = -16.
            return (SCLResistorValue)((int)To_USB2GPIO_Data_Resistor_Value(value) << 4);
        }

        /// <summary>
        /// Only 2.2 kΩ and open drain exist for SMBALERT#; other values throw.
        /// </summary>
        public static ALERTResistorValue To_USB2GPIO_Alert_Resistor_Value(SMBusAdapter.ResistorValue value)
        {
            // Shares Alert_Resistor_Translate with Set_Pull_Ups, so both paths accept the same two
            // values.
            return (ALERTResistorValue)Alert_Resistor_Translate(value);
        }

        /// <summary>
        /// The bits of the board's resistor configuration that hold one line's code.
        /// </summary>
        public static int To_USB2GPIO_Resistor_Mask(SMBusAdapter.ResistorMask mask)
        {
            // The result pairs with Get_Pull_Ups(int, out int) and Set_Pull_Ups(int, int), which
            // take the same register bit layout.
            switch (mask)
            {
                case SMBusAdapter.ResistorMask.Alert: return 0x80;
                case SMBusAdapter.ResistorMask.Clock: return 0x70;
                // Data, and any mask not named above, selects the SDA bits.
                default: return 0x07;
            }
        }

        /// <summary>
        /// Opens the board again. A failed open leaves Handle at the native error code.
        /// </summary>
        public bool Connect()
        {
            // The native library is addressed by Index, and the resulting handle is stored in
            // Communication rather than returned.
            bool connected = Communication.Connectdevice(Index);
            // Copied whether or not the connect succeeded.
            Handle = Communication.handle;
            // Clears the disposed flag so that a Dispose after a reconnect disconnects the board
            // again, instead of being skipped as a redundant call.
            disposedValue = false;
            return connected;
        }

        /// <summary>
        /// Runs on the device set's change notifications, which Create subscribes.
        /// </summary>
        void Device_DeviceChange(object sender, HidDevice.DeviceChangeEventArgs e)
        {
            // Change kinds other than Attach and Detach are ignored.
            switch (e.Change)
            {
                case HidDevice.ChangeID.Attach:
                    // The board is rebuilt and reopened before listeners hear of the reattach, so
                    // handlers can issue commands at once. Recreate throws if the board cannot be
                    // initialised.
                    Recreate();
                    OnAdapterReattached();
                    break;

                case HidDevice.ChangeID.Detach:
                    // Detach only notifies listeners; it neither disconnects the board nor resets
                    // Handle.
                    OnAdapterDetached();
                    break;
            }
        }

        public event EventHandler AdapterDetached;
        public event EventHandler AdapterReattached;

        void OnAdapterReattached()
        {
            // Copying the delegate to a local keeps a concurrent unsubscribe between the null
            // check and the call from causing a NullReferenceException.
            var handler = AdapterReattached;
            if (handler != null)
            {
                handler(this, new EventArgs());
            }
        }

        void OnAdapterDetached()
        {
            var handler = AdapterDetached;
            if (handler != null)
            {
                handler(this, new EventArgs());
            }
        }

        /// <summary>
        /// Shared by the constructor and Recreate. It swaps in a new device set, wires its
        /// notifications and opens the board, and throws if opening fails.
        /// </summary>
        void Create(HidDevice device)
        {
            if (Device != null)
            {
                this.Device.Dispose();
            }
            // The cast throws InvalidCastException if the HidDevice is not a Win32DeviceSet.
            Device = ((Win32DeviceSet)device);
            // Places the first unallocated device in slot 0. This throws if the set has no
            // unallocated device.
            Device.AddDevice(0, Device.UnallocatedDevices[0]);
            // Removing the handler before adding it keeps Device_DeviceChange subscribed once, so
            // one event never runs Recreate twice.
            this.Device.DeviceChange -= Device_DeviceChange;
            this.Device.DeviceChange += Device_DeviceChange;
            if (!Init_Board()) { throw new Exception("board not initialized"); }
        }

        private bool Init_Board()
        {
            // Connect is attempted only when FindPAMBoards returns 0.
            return Communication.FindPAMBoards() == 0 && Connect();
        }

        internal bool Recreate()
        {
            // Device.Pathname is evaluated as the argument before Create disposes the old device
            // set, so the path is read while that set is still live. The result is always true,
            // because failure surfaces as an exception from Create.
            Create(HidDeviceFactory.CreateDevice(Device.Pathname));
            return true;
        }

        public string USB_Pathname
        {
            get { return Device.Pathname; }
        }

        public int Num_Control_Lines
        {
            // The board's control lines are reached through Get_Control and Set_Control, not
            // counted here.
            get { throw new NotSupportedException(); }
        }

        public string Short_Name
        {
            get { return "USB-TO-GPIO2"; }
        }

        public string Long_Name
        {
            // Appends the device path to the short name, so two attached boards get different long
            // names.
            get { return "USB-TO-GPIO2 " + USB_Pathname; }
        }

        public SAAStatus Get_Version(out Version version)
        {
            String sPV1;

            // Takes the text between the first and second 'v' of the firmware ID. For example,
            // "FWv1.2.0" gives "1.2.0". An ID without 'v' throws IndexOutOfRangeException, and
            // text that is not a version of at least major.minor makes the Version constructor
            // throw.
            sPV1 = Communication.GetFirmwareId().Split('v')[1];
            version = new Version(sPV1);
            // Success is returned unconditionally; failures come out only as exceptions.
            return SAAStatus.Success;
        }

        /// <summary>
        /// Features not listed here throw rather than returning false. The board has no parallel
        /// mode, group command through this driver or GPIO.
        /// </summary>
        public bool Is_Feature_Supported(SAAFeature feature)
        {
            switch (feature)
            {
                case SAAFeature.ParallelMode:
                case SAAFeature.GroupCommand:
                case SAAFeature.GPIO:
                    return false;

                case SAAFeature.ProcessCall:
                case SAAFeature.BlockWriteBlockReadProcessCall:
                case SAAFeature.SMBAlert:
                case SAAFeature.PullupResistors:
                    return true;

                default:
                    throw new Exception("unexpected SAAFeature: " + feature.ToString());
            }
        }

        /// <summary>
        /// Attachment state comes from the device set, not from whether the native connection is
        /// open.
        /// </summary>
        public bool Is_Attached { get { return Device.Is_Attached; } }

        private SMBusAdapter _Adapter;

        /// <summary>
        /// A plain holder for the owning adapter; the driver itself does not use it to issue
        /// commands.
        /// </summary>
        public SMBusAdapter Adapter
        {
            get { return _Adapter; }
            set { _Adapter = value; }
        }

        #region IDisposable Support
        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Native disconnect and listener removal happen only on an explicit Dispose. The finalizer
        /// path just marks the object as disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Closes the connection held by the static Communication class and zeroes
                    // Handle, which matches the rule that a non-positive Handle means not
                    // connected.
                    Communication.DisconnectDevice();
                    Handle = 0;
                    // The adapter that subscribed goes with this disposal; USB2GPIOFactory hands
                    // the driver to the next adapter, which subscribes again.
                    AdapterDetached = null;
                    AdapterReattached = null;
                }

                // Set on both paths, so a later Dispose does nothing until Connect clears the flag
                // again.
                disposedValue = true;
            }
        }

        ~USB2GPIODriver()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(false);
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            // The finalizer would only repeat the flag update, so it is suppressed once cleanup
            // has run.
            GC.SuppressFinalize(this);
        }
        #endregion


        // ********************************************************
        // ISMBusAdapterDriver Methods BEGIN HERE
        // ********************************************************
        public SAAStatus Receive_Byte(byte addr, out byte data)
        {
            int dataByte = 0;
            // This call passes Communication.handle explicitly, while wrappers such as
            // SMBusReadDataByte take no handle.
            int status = SMBus_Commands.SMBus_ReceiveByte(Communication.handle, addr, ref dataByte);
            // The byte is taken from the low 8 bits even when the status reports failure.
            data = (byte)dataByte;
            return status == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
        {
            // Preset so the out value is 0 when the read fails.
            data = 0;
            int dataByte;

            if (SMBus_Commands.SMBusReadDataByte(addr, cmd_code, out dataByte) == 0)
            {
                data = (byte)dataByte;
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte)
        {
            int dataWord = 0;
            int status = SMBus_Commands.SMBusReadWord(addr, cmd_code, out dataWord);

            // Splits the returned word before the status check. For example, 0x1234 gives hi_byte
            // 0x12 and lo_byte 0x34, and on failure these come from whatever the call left in
            // dataWord.
            hi_byte = (byte)((dataWord & 0xFF00) >> 8);
            lo_byte = (byte)(dataWord & 0xFF);

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        /// <summary>
        /// Unlike Read_Block, keeps the bytes the board reported when the status is an error.
        /// </summary>
        public SAAStatus Read_Block_Force_Copy_Data(byte addr, byte cmd_code, out byte[] data)
        {
            int count = 0;
            // A fixed 255-byte unmanaged buffer receives the block. The native call reports how
            // many bytes it filled through count.
            IntPtr buffer = Marshal.AllocHGlobal(255);
            int status = SMBus_Commands.SMBus_ReadBlock(Communication.handle, addr, cmd_code, buffer, ref count);
            // Clamps count to 0-255 so the copy never reads past the buffer. A count of 300 copies
            // 255 bytes, and -1 copies none.
            data = new byte[Math.Min(Math.Max(count, 0), 255)];
            Marshal.Copy(buffer, data, 0, data.Length);
            // Freed only after the bytes are copied into managed memory.
            Marshal.FreeHGlobal(buffer);
            return status == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data)
        {
            // Only the status is interpreted here; data is whatever the wrapper returns.
            if (SMBus_Commands.SMBusReadBlock(addr, cmd_code, out data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Send_Byte(byte addr, byte cmd_code)
        {
            if (SMBus_Commands.SMBusSendCommandByte(addr, cmd_code) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte)
        {
            if (SMBus_Commands.SMBusWriteDataByte(addr, cmd_code, data_byte) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                // A failed byte write reports DriverError, whereas the other commands here report
                // InvalidResponse.
                return SAAStatus.DriverError;
            }
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            // BitUtils.To_UInt16 turns the two bytes into the 16-bit value the wrapper takes.
            if (SMBus_Commands.SMBusWriteDataWord(addr, cmd_code, BitUtils.To_UInt16(hi_byte, lo_byte)) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data)
        {
            // len is passed as is and is not checked against data.Length here.
            if (SMBus_Commands.SMBusWriteBlock(addr, cmd_code, len, data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo)
        {
            int readWord = 0;
            // Writes one word and reads one word back in a single transaction on the open handle.
            int status = SMBus_Commands.SMBus_ProcessCall(Communication.handle, addr, cmd_code, BitUtils.To_UInt16(writeHi, writeLo), ref readWord);
            // Splits the reply. For example, 0xABCD gives readHi 0xAB and readLo 0xCD; the split
            // happens even when the status is an error.
            readHi = (byte)(readWord >> 8);
            readLo = (byte)readWord;
            return status == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] Write_Block, out byte[] Read_Block)
        {
            // The board reports up to 255 read bytes.
            int readCount = 0;
            // At least 1 byte is allocated, so a byteCount of 0 still yields a valid buffer.
            IntPtr write = Marshal.AllocHGlobal(Math.Max(byteCount, 1));
            IntPtr read = Marshal.AllocHGlobal(255);
            // Throws if Write_Block holds fewer than byteCount bytes.
            Marshal.Copy(Write_Block, 0, write, byteCount);
            int status = SMBus_Commands.SMBus_ProcessCallBlock(Communication.handle, addr, cmd_code, write, read, byteCount, ref readCount);
            // Clamps the reported count to the 255-byte read buffer, as in
            // Read_Block_Force_Copy_Data.
            Read_Block = new byte[Math.Min(Math.Max(readCount, 0), 255)];
            Marshal.Copy(read, Read_Block, 0, Read_Block.Length);
            // Both unmanaged buffers are released after the read bytes are copied out.
            Marshal.FreeHGlobal(write);
            Marshal.FreeHGlobal(read);
            return status == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
        {
            // Sends the BusSpeed value plus one. For example, a BusSpeed whose value is 0 goes out
            // as 1.
            int status = SMBus_Commands.SMBusSetBUSSpeed(((int)speed) + 1);

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                // The failure is written to the console with the native error text, in addition to
                // the returned status.
                Console.WriteLine("could not set bus speed " + Communication.GetErrorStatus(status));
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Set_PEC_Enabled(bool enabled)
        {
            int status;

            if (enabled)
            {
                // Enabling and disabling are separate native calls; both return a status where 0
                // means success.
                status = SMBus_Commands.SMBusPecEnable();
            }
            else
            {
                status = SMBus_Commands.SMBusPecDisable();
            }

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                Console.WriteLine("could not set PEC to " + enabled + Communication.GetErrorStatus(status));
                return SAAStatus.InvalidResponse;
            }
        }

        /// <summary>
        /// Get the value of the Alert signal in case is being used (see Is_Feature_Supported())
        /// </summary>
        public SAAStatus Get_SMBusAlert(out LogicLevel logic_level)
        {
            int alertLineStatus;
            int status = PMBus_Commands.PMBusAlertPinStatus(out alertLineStatus);

            // Any nonzero pin status reads as logic level 1. The level is set before the status
            // check, so it is filled even when the call fails.
            logic_level = (LogicLevel)((alertLineStatus == 0) ? 0 : 1);

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }
        // ********************************************************
        // ISMBusAdapterDriver Methods END HERE
        // ********************************************************

        //----------------------------------------------------------

        // ********************************************************
        // IAdapterDriverExtras Methods BEGIN HERE
        // ********************************************************
        /// <summary>
        /// Get the value of an individual GPIO control line 
        /// </summary>
        /// <param name="control_line_number">Control line number (1-8)</param>
        public SAAStatus Get_Control(int control_line_number, out LogicLevel logic_level)
        {
            int controlLines;
            int status = PMBus_Commands.PMBusGetControlLine(
                    (int)Math.Pow(2, (control_line_number - 1)), out controlLines);

            // Any nonzero result counts as high, so the returned bits are not compared against the
            // mask.
            logic_level = (LogicLevel)((controlLines == 0) ? 0 : 1);

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        /// <summary>
        /// Sets the value of an individual GPIO control line
        /// </summary>
        /// <param name="control_line_number">Control line number (1-8)</param>
        public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level)
        {
            int bitValue = (logic_level == 0) ? (0) : (1);
            // The mask limits the change to one line, so the other control lines keep their state.
            int mask = (int)Math.Pow(2, (control_line_number - 1));
            int value = 0;
            if (bitValue == 1)
            {
                value = (int)Math.Pow(2, (control_line_number - 1));
            }

            if (PMBus_Commands.PMBusSetControlLine(mask, value) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }
        // ********************************************************
        // IAdapterDriverExtras Methods END HERE
        // ********************************************************

        public SAAStatus Send_Group_Command(byte[] group)
        {
            // Matches Is_Feature_Supported, which reports GroupCommand as unsupported.
            throw new NotSupportedException();
        }

        public SAAStatus Set_Parallel_Mode(bool enabled)
        {
            // Matches Is_Feature_Supported, which reports ParallelMode as unsupported.
            throw new NotSupportedException();
        }

        public SAAStatus Get_Bus_Speed(out SMBusAdapter.BusSpeed speed)
        {
            int status;

            int busSpeed;

            status = SMBus_Commands.SMBusGetBusSpeed(out busSpeed);

            // The value is decoded before the status is checked, so an unrecognized value throws
            // even when the call failed.
            switch (busSpeed)
            {
                case 0: speed = SMBusAdapter.BusSpeed.Speed100KHz; break;
                case 1: speed = SMBusAdapter.BusSpeed.Speed400KHz; break;
                case 2: speed = SMBusAdapter.BusSpeed.Speed1000KHz; break;
                default: throw new Exception("unknown value " + busSpeed);
            }

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        /// <summary>
        /// Reads the bits of the resistor configuration in mask, unshifted.
        /// </summary>
        public SAAStatus Get_Pull_Ups(int mask, out int value)
        {
            // Unlike Get_Pull_Ups(out PullupValues), this returns raw register bits for any mask
            // and does not limit the codes to four resistor values.
            return Communication.GetPullupResistorConfig(mask, out value) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Set_Pull_Ups(int mask, int value)
        {
            // value must already be in register positions. For example, mask 0x70 from
            // To_USB2GPIO_Resistor_Mask(Clock) pairs with a code from
            // To_USB2GPIO_Clock_Resistor_Value.
            return Communication.SetPullupResistorConfig(mask, value) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Get_PEC_Enabled(out bool enabled)
        {
            enabled = false;
            // enabled is preset to false before the native call fills it by reference.
            return SMBus_Commands.SMBus_GetPecStatus(Communication.handle, ref enabled) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Set_Board_Name(string board_name)
        {
            // The name is passed to the native library with the open handle; the driver does not
            // check its length here.
            return Communication.Sys_SetUSB2GPIOBoardName(Communication.handle, board_name) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Set_Clock_TimeOut(int clk_time_out)
        {
            return SMBus_Commands.SMBus_SetClockTimeout(Communication.handle, clk_time_out) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        /// <summary>
        /// Stores the current settings in the board's flash, which it loads when powered up.
        /// </summary>
        public SAAStatus Save_Setting_To_NVM()
        {
            // Sends the command only; the settings saved are whatever the board holds at that
            // moment.
            return Communication.Sys_SaveConfigurationsToFlash(Communication.handle) == 0 ? SAAStatus.Success : SAAStatus.InvalidResponse;
        }

        public SAAStatus Get_Pull_Ups(out SMBusAdapter.PullupValues pullups)
        {
            int status;

            int pullupValue;

            SDAResistorValue data;
            SCLResistorValue clock;
            ALERTResistorValue useAlert;
            // Mask 0xFF reads the whole resistor byte at once.
            status = Communication.GetPullupResistorConfig(0xFF, out pullupValue);

            // Splits the byte by line. For example, 0x92 gives data 0x02, clock 0x10 and alert
            // 0x80; bit 3 is ignored.
            data = (SDAResistorValue)(pullupValue & 0b0000_0111);
            clock = (SCLResistorValue)(pullupValue & 0b0111_0000);
            useAlert = (ALERTResistorValue)(pullupValue & 0b1000_0000);

            pullups = new SMBusAdapter.PullupValues();
            // Only the four single or two-resistor codes map here. SDA codes 0x04-0x07 (499 Ω and
            // below) throw, even though the board can hold them.
            switch (data)
            {
                case SDAResistorValue.OpenDrain:
                    pullups.Data = SMBusAdapter.ResistorValue.OpenDrain;
                    break;
                case SDAResistorValue.Ohm2k2:
                    pullups.Data = SMBusAdapter.ResistorValue.Ohm22k;
                    break;
                case SDAResistorValue.Ohm1k:
                    pullups.Data = SMBusAdapter.ResistorValue.Ohm1k;
                    break;
                case SDAResistorValue.Ohm688R:
                    pullups.Data = SMBusAdapter.ResistorValue.Ohm668;
                    break;
                default:
                    throw new Exception("Invalid mapping to old SAA pullups with value: " + data);
            }

            // SCL is decoded the same way as SDA, with codes 0x40-0x70 throwing.
            switch (clock)
            {
                case SCLResistorValue.OpenDrain:
                    pullups.Clock = SMBusAdapter.ResistorValue.OpenDrain;
                    break;
                case SCLResistorValue.Ohm2k2:
                    pullups.Clock = SMBusAdapter.ResistorValue.Ohm22k;
                    break;
                case SCLResistorValue.Ohm1k:
                    pullups.Clock = SMBusAdapter.ResistorValue.Ohm1k;
                    break;
                case SCLResistorValue.Ohm688R:
                    pullups.Clock = SMBusAdapter.ResistorValue.Ohm668;
                    break;
                default:
                    throw new Exception("Invalid mapping to old SAA pullups with value: " + clock);
            }

            // Because bit 7 is the only bit kept, the default branch cannot be reached.
            switch (useAlert)
            {
                case ALERTResistorValue.Disabled:
                    pullups.Alert = SMBusAdapter.ResistorValue.Ohm22k;
                    break;
                case ALERTResistorValue.OpenDrain:
                    pullups.Alert = SMBusAdapter.ResistorValue.OpenDrain;
                    break;
                default:
                    throw new Exception("Invalid mapping to old SAA pullups with value: " + useAlert);
            }

            // Decoding runs before the status check, so a failed read can still throw on an
            // unknown code. On a status error, pullups is replaced by null.
            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                // Callers get null, not partly decoded values, when the read failed.
                pullups = null;
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Set_Pull_Ups(SMBusAdapter.PullupValues pullups)
        {
            // ORs the three line codes into one byte. For example, alert Ohm22k (0x80), clock
            // Ohm1k (0x20) and data OpenDrain (0) give 0xA0. Mask 0xF7 covers every bit but bit 3,
            // so bit 3 keeps its current value.
            int status = Communication.SetPullupResistorConfig(0xF7, (Alert_Resistor_Translate(pullups.Alert) | Clock_Resistor_Translate(pullups.Clock) | Data_Resistor_Translate(pullups.Data)));

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                // Logs the requested values and the native error text before reporting failure.
                Console.WriteLine("could not set pullups to " + pullups + " " + Communication.GetErrorStatus(status));
                return SAAStatus.InvalidResponse;
            }
        }

        /// <summary>
        /// Static so that To_USB2GPIO_Alert_Resistor_Value can use it. Values other than OpenDrain
        /// and Ohm22k throw.
        /// </summary>
        private static Int32 Alert_Resistor_Translate(SMBusAdapter.ResistorValue alert)
        {
            switch (alert)
            {
                case SMBusAdapter.ResistorValue.OpenDrain:
                    return (Int32)ALERTResistorValue.OpenDrain;
                case SMBusAdapter.ResistorValue.Ohm22k:
                    return (Int32)ALERTResistorValue.Disabled;
                default: throw new Exception("Not supported for Alert resistor (" + alert);
            }
        }

        /// <summary>
        /// Accepts only OpenDrain, Ohm22k, Ohm668 and Ohm1k, so Set_Pull_Ups(PullupValues) cannot
        /// select the 499 Ω combinations.
        /// </summary>
        private Int32 Data_Resistor_Translate(SMBusAdapter.ResistorValue value)
        {
            switch (value)
            {
                case SMBusAdapter.ResistorValue.OpenDrain:
                    return (Int32)SDAResistorValue.OpenDrain;
                case SMBusAdapter.ResistorValue.Ohm22k:
                    return (Int32)SDAResistorValue.Ohm2k2;
                case SMBusAdapter.ResistorValue.Ohm668:
                    return (Int32)SDAResistorValue.Ohm688R;
                case SMBusAdapter.ResistorValue.Ohm1k:
                    return (Int32)SDAResistorValue.Ohm1k;
                default: throw new Exception("Not supported for Alert resistor (" + value);
            }
        }

        /// <summary>
        /// Same four values as the data line, but returned as SCL codes in bits 4-6.
        /// </summary>
        private Int32 Clock_Resistor_Translate(SMBusAdapter.ResistorValue value)
        {
            switch (value)
            {
                case SMBusAdapter.ResistorValue.OpenDrain:
                    return (Int32)SCLResistorValue.OpenDrain;
                case SMBusAdapter.ResistorValue.Ohm22k:
                    return (Int32)SCLResistorValue.Ohm2k2;
                case SMBusAdapter.ResistorValue.Ohm668:
                    return (Int32)SCLResistorValue.Ohm688R;
                case SMBusAdapter.ResistorValue.Ohm1k:
                    return (Int32)SCLResistorValue.Ohm1k;
                default: throw new Exception("Not supported for Alert resistor (" + value);
            }
        }

        public SAAStatus GPIO_Read_Write(byte readMask, byte writeData, ref byte readData)
        {
            // Matches Is_Feature_Supported, which reports GPIO as unsupported.
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data)
        {
            // The command byte is the one-byte write part. The wrapper then reads dataLen bytes
            // into data.
            if (I2C_Commands.I2CWriteRead(addr, new[] { command }, 1, dataLen, out data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data)
        {
            // The command goes first, as in I2C_Read, so it selects the register the data is for.
            var frame = new byte[dataLen + 1];
            frame[0] = command;
            // A null or short data array leaves the rest of the frame zero. For example, dataLen 3
            // with data {A, B} sends {command, A, B, 0}.
            if (data != null) Array.Copy(data, 0, frame, 1, Math.Min(dataLen, data.Length));
            if (I2C_Commands.I2CWrite(addr, frame, frame.Length) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite, byte lastWriteByte, int numBytesToRead, ref byte[] dataRead)
        {
            // Throws, as does the write form below; only the no-restart read is forwarded.
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Write_Generic(int dataLen, params byte[] data)
        {
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data)
        {
            // A plain read with no command byte first. data is replaced by the wrapper's out
            // array.
            if (I2C_Commands.I2CRead(address, numBytesToRead, out data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }


        // ********************************************************
        // IAdapterDriverUSB2GPIO2 Methods BEGIN HERE
        // ********************************************************
        public SAAStatus Read_Extended_Byte(byte address, byte command, byte extended_command, out int data)
        {
            // Forwards to the PMBus extended-command wrapper, which takes both the command and the
            // extended command code; status 0 means success.
            if (PMBus_Commands.PMBusExtendedReadDataByte(address, command, extended_command, out data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Read_Extended_Word(byte address, byte command, byte extended_command, out int data)
        {
            if (PMBus_Commands.PMBusExtendedReadWord(address, command, extended_command, out data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Write_Extended_Byte(byte address, byte command, byte extended_command, Int32 data)
        {
            if (PMBus_Commands.PMBusExtendedWriteDataByte(address, command, extended_command, data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Write_Extended_Word(byte address, byte command, byte extended_command, Int32 data)
        {
            // The write forms take the value as an Int32 and pass it on without range checks here.
            if (PMBus_Commands.PMBusExtendedWriteDataWord(address, command, extended_command, data) == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                return SAAStatus.InvalidResponse;
            }
        }
        // ********************************************************
        // IAdapterDriverUSB2GPIO2 Methods END HERE
        // ********************************************************

    }
}
