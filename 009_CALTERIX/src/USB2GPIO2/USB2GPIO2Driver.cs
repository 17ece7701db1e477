using System;
using Hid.Win32;
using Hid;
using CALTERIX.SAA;
using Free.Misc;

namespace CALTERIX.USB2GPIO2
{
    /// <summary>
    /// USB-TO-GPIO2 Control Module
    /// </summary>
    public class USB2GPIO2Driver
        : MarshalByRefObject
        , IAdapterDriver
        , IDisposable
        , ISMBusAdapterDriver
        , IAdapterDriverExtras
        , II2CAdapterDriver
        , IAdapterDriverUSB2GPIO2
    {
        public Win32DeviceSet Device;

        public USB2GPIO2Driver(HidDevice device)
        {
            Create(device);
        }

        void Device_DeviceChange(object sender, HidDevice.DeviceChangeEventArgs e)
        {
            switch (e.Change)
            {
                // The driver is rebuilt before AdapterReattached is raised, so handlers see a
                // reinitialized board. If Recreate throws, the event is not raised.
                case HidDevice.ChangeID.Attach:
                    Recreate();
                    OnAdapterReattached();
                    break;

                // Detach only raises the event. The device and the connection are left as they
                // are.
                case HidDevice.ChangeID.Detach:
                    OnAdapterDetached();
                    break;
            }
        }

        public event EventHandler AdapterDetached;
        public event EventHandler AdapterReattached;

        void OnAdapterReattached()
        {
            // Copying to a local keeps a handler removed between the null check and the call from
            // causing a null invocation.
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
        /// The previous device is disposed before being replaced. If Init_Board then fails, the
        /// driver is left holding the new device with its handler attached, and the exception
        /// propagates.
        /// </summary>
        void Create(HidDevice device)
        {
            if (Device != null)
            {
                this.Device.Dispose();
            }
            Device = ((Win32DeviceSet)device);
            // UnallocatedDevices needs at least one entry, or this indexing throws.
            Device.AddDevice(0, Device.UnallocatedDevices[0]);
            // Removing before adding keeps exactly one subscription if the same device object is
            // passed in again.
            this.Device.DeviceChange -= Device_DeviceChange;
            this.Device.DeviceChange += Device_DeviceChange;
            if (!Init_Board()) { throw new Exception("board not initialized"); }
        }

        private bool Init_Board()
        {
            // Connectdevice is attempted only when FindPAMBoards returns 0.
            return Communication.FindPAMBoards() == 0 && Communication.Connectdevice(1) == true;
        }

        internal bool Recreate()
        {
            // The pathname is read from the current Device before Create disposes it. The argument
            // is evaluated first, so this order is required.
            Create(HidDeviceFactory.CreateDevice(Device.Pathname));
            return true;
        }

        public string USB_Pathname
        {
            get { return Device.Pathname; }
        }

        public int Num_Control_Lines
        {
            get { throw new NotSupportedException(); }
        }

        public string Short_Name
        {
            get { return "USB-TO-GPIO2"; }
        }

        public string Long_Name
        {
            get { return "USB-TO-GPIO2 " + USB_Pathname; }
        }

        public SAAStatus Get_Version(out Version version)
        {
            String sPV1;

            // The firmware id must contain a 'v', and the text between the first and second 'v'
            // must parse as a Version. For example, "...v1.4.2" gives "1.4.2". Otherwise this
            // throws.
            sPV1 = Communication.GetFirmwareId().Split('v')[1];
            version = new Version(sPV1);
            return SAAStatus.Success;
        }

        /// <summary>
        /// Features not listed here throw rather than returning false. Only None returns false.
        /// </summary>
        public bool Is_Feature_Supported(SAAFeature feature)
        {
            switch (feature)
            {
                case SAAFeature.None:
                    return false;

                case SAAFeature.TI_Backdoor_Enable:
                case SAAFeature.TI_Backdoor:
                case SAAFeature.SetPWM:
                    return true;

                default:
                    throw new Exception("unexpected SAAFeature: " + feature.ToString());
            }
        }

        public bool Is_Attached { get { return Device.Is_Attached; } }

        private SMBusAdapter _Adapter;

        public SMBusAdapter Adapter
        {
            get { return _Adapter; }
            set { _Adapter = value; }
        }

        #region IDisposable Support
        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Only the disposing path disconnects. The finalizer path does nothing, so the connection
        /// is closed only by an explicit Dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Communication.DisconnectDevice();
                }

                disposedValue = true;
            }
        }

        ~USB2GPIO2Driver()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(false);
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion


        // ********************************************************
        // ISMBusAdapterDriver Methods BEGIN HERE
        // ********************************************************
        public SAAStatus Receive_Byte(byte addr, out byte data)
        {
            throw new NotSupportedException();
        }

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
        {
            // The out value must be assigned on the failure path too, so it defaults to 0 there.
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

            // The split is done before the status check so both outs are always assigned. For
            // example, 0x12AB gives hi 0x12 and lo 0xAB.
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

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data)
        {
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
                // This method reports failure as DriverError, while the other bus calls report
                // InvalidResponse.
                return SAAStatus.DriverError;
            }
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            if (SMBus_Commands.SMBusWriteDataWord(addr, cmd_code, hi_byte.To_UInt16(lo_byte)) == 0)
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
            throw new NotSupportedException();
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] Write_Block, out byte[] Read_Block)
        {
            throw new NotSupportedException();
        }

        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
        {
            // The driver sends the enum's integer value plus one, while Get_Bus_Speed decodes raw
            // values 0, 1 and 2 directly, so the two directions use scales that differ by one.
            int status = SMBus_Commands.SMBusSetBUSSpeed(((int)speed) + 1);

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                Console.WriteLine("could not set bus speed " + Communication.GetErrorStatus(status));
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Set_PEC_Enabled(bool enabled)
        {
            int status;

            if (enabled)
            {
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

            // Any nonzero pin status is reported as level 1.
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

            // Any nonzero result counts as high, whichever bit came back set.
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
            // Any logic level other than zero is treated as high.
            int bitValue = (logic_level == 0) ? (0) : (1);
            int mask = (int)Math.Pow(2, (control_line_number - 1));
            // value is either 0 or the same single bit as mask, so only the selected line is asked
            // to change.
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
            throw new NotSupportedException();
        }

        public SAAStatus Set_Parallel_Mode(bool enabled)
        {
            throw new NotSupportedException();
        }

        public SAAStatus Get_Bus_Speed(out SMBusAdapter.BusSpeed? speed)
        {
            int status;

            int busSpeed;

            status = SMBus_Commands.SMBusGetBusSpeed(out busSpeed);

            // The value is decoded before the status is checked, so an unrecognized value throws
            // even when the call failed. A known value with a failed status is replaced by null
            // below.
            switch (busSpeed)
            {
                case 0: speed = SMBusAdapter.BusSpeed.Speed100KHz; break;
                case 1: speed = SMBusAdapter.BusSpeed.Speed400KHz; break;
                case 2: speed = SMBusAdapter.BusSpeed.Speed1MHz; break;
                default: throw new Exception("unknown value " + busSpeed);
            }

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                speed = null;
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Get_Pull_Ups(out SMBusAdapter.PullupValues pullups)
        {
            int status;

            int pullupValue;

            SDAResistorValue data;
            SCLResistorValue clock;
            ALERTResistorValue useAlert;
            status = Communication.GetPullupResistorConfig(0xFF, out pullupValue);

            // The three fields sit in separate bits and are masked without shifting. For example,
            // 0x93 gives SDA 0x03, SCL 0x10 and alert 0x80, and bit 3 is ignored. The SCL and
            // alert enum members must therefore carry their values in those positions.
            data = (SDAResistorValue)(pullupValue & 0b0000_0111);
            clock = (SCLResistorValue)(pullupValue & 0b0111_0000);
            useAlert = (ALERTResistorValue)(pullupValue & 0b1000_0000);

            pullups = new SMBusAdapter.PullupValues();
            switch (data)
            {
                case SDAResistorValue.OpenDrain:
                    pullups.Data = SMBusAdapter.ResistorValue.OpenDrain;
                    break;
                // Ohm2k2 and Ohm22k are paired here and again in the translate methods, so a value
                // read and written back keeps its setting. Ohm688R and Ohm668 are paired the same
                // way.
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

            switch (useAlert)
            {
                // The alert line has only two states: Disabled is reported as Ohm22k and OpenDrain
                // as OpenDrain. Alert_Resistor_Translate accepts only these two.
                case ALERTResistorValue.Disabled:
                    pullups.Alert = SMBusAdapter.ResistorValue.Ohm22k;
                    break;
                case ALERTResistorValue.OpenDrain:
                    pullups.Alert = SMBusAdapter.ResistorValue.OpenDrain;
                    break;
                default:
                    throw new Exception("Invalid mapping to old SAA pullups with value: " + useAlert);
            }

            // An unknown bit pattern throws in the switches above before this check runs, even
            // when the read failed.
            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                pullups = null;
                return SAAStatus.InvalidResponse;
            }
        }

        public SAAStatus Set_Pull_Ups(SMBusAdapter.PullupValues pullups)
        {
            // This OR only works because each translate method returns bits in its own field. 0xF7
            // differs from the 0xFF used in Get_Pull_Ups only in bit 3, which none of the fields
            // occupies. An unsupported resistor value throws before anything is written.
            int status = Communication.SetPullupResistorConfig(0xF7, (Alert_Resistor_Translate(pullups.Alert) | Clock_Resistor_Translate(pullups.Clock) | Data_Resistor_Translate(pullups.Data)));

            if (status == 0)
            {
                return SAAStatus.Success;
            }
            else
            {
                Console.WriteLine("could not set pullups to " + pullups + " " + Communication.GetErrorStatus(status));
                return SAAStatus.InvalidResponse;
            }
        }

        private Int32 Alert_Resistor_Translate(SMBusAdapter.ResistorValue alert)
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

        private Int32 Data_Resistor_Translate(SMBusAdapter.ResistorValue alert)
        {
            switch (alert)
            {
                case SMBusAdapter.ResistorValue.OpenDrain:
                    return (Int32)SDAResistorValue.OpenDrain;
                case SMBusAdapter.ResistorValue.Ohm22k:
                    return (Int32)SDAResistorValue.Ohm2k2;
                case SMBusAdapter.ResistorValue.Ohm668:
                    return (Int32)SDAResistorValue.Ohm688R;
                case SMBusAdapter.ResistorValue.Ohm1k:
                    return (Int32)SDAResistorValue.Ohm1k;
                default: throw new Exception("Not supported for Alert resistor (" + alert);
            }
        }

        private Int32 Clock_Resistor_Translate(SMBusAdapter.ResistorValue alert)
        {
            switch (alert)
            {
                case SMBusAdapter.ResistorValue.OpenDrain:
                    return (Int32)SCLResistorValue.OpenDrain;
                case SMBusAdapter.ResistorValue.Ohm22k:
                    return (Int32)SCLResistorValue.Ohm2k2;
                case SMBusAdapter.ResistorValue.Ohm668:
                    return (Int32)SCLResistorValue.Ohm688R;
                case SMBusAdapter.ResistorValue.Ohm1k:
                    return (Int32)SCLResistorValue.Ohm1k;
                default: throw new Exception("Not supported for Alert resistor (" + alert);
            }
        }

        public SAAStatus GPIO_Read_Write(byte readMask, byte writeData, ref byte readData)
        {
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data)
        {
            // The command is sent as a one-byte write, followed by a read of dataLen bytes.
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
            if (I2C_Commands.I2CWrite(addr, data, dataLen) == 0)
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
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Write_Generic(int dataLen, params byte[] data)
        {
            throw new NotSupportedException();
        }

        public SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data)
        {
            // The caller's array is replaced, not filled.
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
