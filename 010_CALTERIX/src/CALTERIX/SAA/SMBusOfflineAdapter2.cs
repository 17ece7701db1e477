using System;
using System.Linq;

namespace CALTERIX.SAA
{
    public class SMBusOfflineAdapter2 : ISMBusAdapter
    {
        /// <summary>
        /// Nothing in the class assigns these, so they stay null. Get_Major_Settings reports them,
        /// and Set_Major_Settings compares against them, so any non-null requested value counts as
        /// a change.
        /// </summary>
        private bool? mPecEnabled = null;
        private SMBusAdapter.BusSpeed? mBusSpeed = null;

        /// <summary>
        /// Raised synchronously by OnRequest on the calling thread, once per announced request. It
        /// is not raised for reads, control-line calls or settings changes.
        /// </summary>
        public event EventHandler<SMBusAdapter.RequestCompleteEventArgs> RequestComplete;

        public Version Version
        {
            get { return new Version(1, 0, 10); }
        }

        public bool Is_Offline
        {
            get { return true; }
        }

        public bool Is_Attached
        {
            get { return true; }
        }

        /// <summary>
        /// Always reads as 0, and the setter discards the value, since no transfer is ever retried.
        /// </summary>
        public int Retry_On_Failure
        {
            get { return 0; }
            set { }
        }

        /// <summary>
        /// Reads have no device to answer them, so each returns a result with SimulatedError status
        /// and raises no event.
        /// </summary>
        public ByteEncodedResult Read_Byte(byte addr, byte cmd_code)
        {
            return new ByteEncodedResult()
            {
                SAA_Status = SAAStatus.SimulatedError
            };
        }

        /// <summary>
        /// Both bytes are zero, so a caller that ignores the status sees the word 0x0000.
        /// </summary>
        public WordEncodedResult Read_Word(byte addr, byte cmd_code)
        {
            return new WordEncodedResult(0x00, 0x00)
            {
                SAA_Status = SAAStatus.SimulatedError
            };
        }

        public BlockEncodedResult Read_Block(byte addr, byte cmd_code)
        {
            return new BlockEncodedResult()
            {
                SAA_Status = SAAStatus.SimulatedError
            };
        }

        /// <summary>
        /// These queries return null instead of a result object, so callers must check for null
        /// before reading a level.
        /// </summary>
        public LogicLevelResult Get_SMBus_Alert()
        {
            return null;
        }

        public LogicLevelResult Get_Control(int control_line_number)
        {
            return null;
        }

        public LogicLevelResult Get_Control()
        {
            return null;
        }

        /// <summary>
        /// Control-line changes are refused with SimulatedError and are not announced through
        /// RequestComplete.
        /// </summary>
        public SAAStatus Set_Control(LogicLevel logic_level)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Set_Control(bool control_on)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Set_Control(int control_line_number, bool control_on)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Send_Byte(byte addr, byte cmd_code)
        {
            // The null payload reflects that a send-byte carries only the command code.
            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.SendByte, SAADriver.SAAResponseID.sendByteResponse, true,
                addr, cmd_code, null);
            OnRequest(stimMessage);
            return SAAStatus.Success;
        }

        public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte)
        {
            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.WriteByte, SAADriver.SAAResponseID.writeByteResponse, true,
                addr, cmd_code, new byte[] { data_byte });
            OnRequest(stimMessage);
            return SAAStatus.Success;
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            // The payload is stored low byte first, as SMBus transmits words: hi 0x12, lo 0x34
            // gives { 0x34, 0x12 }.
            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.WriteWord, SAADriver.SAAResponseID.writeWordResponse, true,
                addr, cmd_code, new byte[] { lo_byte, hi_byte });
            OnRequest(stimMessage);
            return SAAStatus.Success;
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data)
        {
            // Trims the payload to the declared length, so only len bytes are announced.
            if (len != data.Length) data = Shorten(len, data);

            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.BlockWrite, SAADriver.SAAResponseID.blockWriteResponse, true,
                addr, cmd_code, data);
            OnRequest(stimMessage);
            return SAAStatus.Success;
        }

        /// <summary>
        /// The block_workaround flag has no effect offline.
        /// </summary>
        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data, bool block_workaround)
        {
            return Write_Block(addr, cmd_code, len, data);
        }

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
        {
            data = 0;
            return SAAStatus.SimulatedError;
        }

        public ByteEncodedResult Receive_Byte(byte addr)
        {
            var ret = new ByteEncodedResult();
            // Both the status and the byte come from the out-parameter overload, so the result
            // holds 0 with SimulatedError.
            ret.SAA_Status = Receive_Byte(addr, out ret.Data.Byte);
            return ret;

        }

        public SAAStatus Receive_Byte(byte addr, out byte data)
        {
            data = 0;
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte)
        {
            hi_byte = lo_byte = 0;
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data)
        {
            // An empty array rather than null lets callers read Length without a null check.
            data = new byte[0];
            return SAAStatus.SimulatedError;
        }

        /// <summary>
        /// The block96 flag has no effect offline.
        /// </summary>
        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data, bool block96)
        {
            return Read_Block(addr, cmd_code, out data);
        }

        public BlockEncodedResult Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, byte[] write_block)
        {
            // The result echoes write_block as its data with SimulatedError status. The event
            // announced below still reports Success, so subscribers and the caller see different
            // statuses.
            var ret = new BlockEncodedResult(SAAStatus.SimulatedError, write_block);
            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.BlockProcessCall, SAADriver.SAAResponseID.blockReadProcessCallResponse,
                true, addr, cmd_code, write_block);
            OnRequest(stimMessage);
            return ret;
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] write_block, ref byte[] expected_read_block)
        {
            // expected_read_block travels with the request so subscribers can see it. This method
            // never reassigns it, and it returns SimulatedError even though the event reports
            // Success.
            SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.BlockProcessCall, SAADriver.SAAResponseID.blockReadProcessCallResponse,
                true, addr, cmd_code, write_block, expected_read_block);
            OnRequest(stimMessage);
            return SAAStatus.SimulatedError;
        }

        /// <summary>
        /// Zeroes both read bytes and raises no event.
        /// </summary>
        public SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo)
        {
            readHi = readLo = 0;
            return SAAStatus.SimulatedError;
        }

        public SMBusAdapter.MajorSettings Get_Major_Settings()
        {
            // Mode is always reported as Serial. Speed and PEC come from the fields, which stay
            // null.
            return new SMBusAdapter.MajorSettings()
            {
                Mode = SMBusAdapter.BusMode.Serial,
                PEC = mPecEnabled,
                Speed = mBusSpeed
            };
        }

        /// <summary>
        /// Orig is captured before and New after the setters run. Because the setters store
        /// nothing, both snapshots match. The mode argument is ignored. force makes a setter run
        /// even when the value equals the stored one, and Had_Set_Error is always false.
        /// </summary>
        public SMBusAdapter.SetMajorResult Set_Major_Settings(SMBusAdapter.BusSpeed? speed, bool? enable_pec, SMBusAdapter.BusMode? mode, bool force)
        {
            var ret = new SMBusAdapter.SetMajorResult();
            ret.Orig = Get_Major_Settings();
            if (speed != null && (speed != mBusSpeed || force))
            {
                Set_Bus_Speed(speed.Value);
            }

            if (enable_pec != null && (enable_pec != mPecEnabled || force))
            {
                Set_PEC_Enabled(enable_pec.Value);
            }

            ret.Had_Set_Error = false;
            ret.New = Get_Major_Settings();
            return ret;
        }

        /// <summary>
        /// Same comparison rules as the overload above, without snapshots. settings.Mode is
        /// ignored.
        /// </summary>
        public SAAStatus Set_Major_Settings(SMBusAdapter.MajorSettings settings, bool force)
        {
            if (settings.Speed != null && (settings.Speed != mBusSpeed || force))
            {
                Set_Bus_Speed(settings.Speed.Value);
            }

            if (settings.PEC != null && (settings.PEC != mPecEnabled || force))
            {
                Set_PEC_Enabled(settings.PEC.Value);
            }
            return SAAStatus.Success;
        }

        public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings()
        {
            // Leaves speed untouched (null) and forces PEC on, so Set_PEC_Enabled is always
            // called.
            return Set_Major_Settings(null, true, SMBusAdapter.BusMode.Serial, true);
        }

        /// <summary>
        /// The flag has no effect; nothing here throws on purpose.
        /// </summary>
        public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings(bool never_throw_exceptions)
        {
            return Set_UCD_ROM_Settings();
        }

        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
        {
            return SAAStatus.Success;
        }

        public SAAStatus Set_PEC_Enabled(bool enabled)
        {
            return SAAStatus.Success;
        }

        private void OnRequest(SMBusAdapter.SAASMBusRequest request)
        {
            // Any exception, including one thrown by a subscriber, is swallowed. The caller of a
            // write still gets its return status.
            try
            {
                // Copying the delegate to a local keeps an unsubscribe between the null check and
                // the call from causing a null invocation.
                EventHandler<SMBusAdapter.RequestCompleteEventArgs> handler = RequestComplete;
                if ((handler != null))
                {
                    SMBusAdapter.RequestCompleteEventArgs args = new SMBusAdapter.RequestCompleteEventArgs();
                    // There is no hardware adapter object to report offline, hence null.
                    args.Adapter = null;
                    args.Request = (SMBusAdapter.SAARequestID)request.SAA_Request;
                    // The status is fixed at Success for every announced request, whatever status
                    // the calling method returns.
                    args.Status = SAAStatus.Success;
                    args.Received = request.Debug_Received;
                    // The message is Debug_Prefix, a colon and Status_String, with Debug_Received
                    // appended after a space only when it is non-empty.
                    args.Message = request.Debug_Prefix + ": " + args.Status_String;
                    args.SMBus_Data = request.Data;
                    if (request.Debug_Received != "")
                        args.Message += " " + request.Debug_Received;
                    SMBusAdapter.SAAWithAddressRequest valueWithAddress = request;
                    if ((valueWithAddress != null))
                    {
                        args.SMBus_Address = valueWithAddress.Address;
                    }

                    SMBusAdapter.SAASMBusRequest smbusValue = request;
                    if ((smbusValue != null))
                    {
                        args.SMBus_Command = smbusValue.Code;
                        // An empty sub-command array is turned into null, so subscribers see a
                        // single "no sub-command" value.
                        args.SMBus_Sub_Command = ((smbusValue.Sub_Command_Code == null) || (smbusValue.Sub_Command_Code.Length == 0) ? null : smbusValue.Sub_Command_Code);
                    }

                    // Invoking is intentionally not used because the calls can come from any
                    // thread.  Subscribers that update user interface must be ready to handle
                    // this for themselves anyway.
                    handler(this, args);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Copies the first len bytes into a new array: len 3 with { 1, 2, 3, 4, 5 } gives { 1, 2,
        /// 3 }. If len exceeds data.Length, Array.Copy throws ArgumentException.
        /// </summary>
        private byte[] Shorten(int len, byte[] data)
        {
            byte[] dataAligned = new byte[len];
            Array.Copy(data, dataAligned, len);
            return dataAligned;
        }

        public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data)
        {
            try
            {
                // The buffer is dataLen zeros, and that same array is the announced payload. The
                // caller gets zeros with Success.
                data = new byte[dataLen];
                for (int idx = 0; (idx < data.Length); idx++)
                    data[idx] = 0;
                SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.I2CRead, SAADriver.SAAResponseID.i2cReadResponse,
                    true, addr, command, data);
                OnRequest(stimMessage);
                return SAAStatus.Success;
            }
            finally
            {
            }
        }

        public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data, bool always_return_saa_success = true)
        {
            // A null buffer returns Skipped before any request is built or event raised.
            if (data == null) return SAAStatus.Skipped;
            try
            {
                // Trimmed the same way as Write_Block. always_return_saa_success has no effect,
                // since the result is Success either way.
                if (dataLen != data.Length)
                    data = Shorten(dataLen, data);
                SMBusAdapter.SAASMBusRequest stimMessage = new SMBusAdapter.SAASMBusRequest(SMBusAdapter.SAARequestID.I2CWrite, SAADriver.SAAResponseID.i2cWriteResponse,
                    true, addr, command, data);
                OnRequest(stimMessage);
                return SAAStatus.Success;
            }
            finally
            {

            }
        }
    }
}
