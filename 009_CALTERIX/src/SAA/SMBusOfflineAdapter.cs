/*
 * Stands in for SMBus hardware when none is connected, so no call reaches a bus or keeps any
 * state, and calls may come in any order. Commands that return a status give
 * SAAStatus.SimulatedError, and methods returning a result object wrap that same status. Out
 * parameters are set to zero or to empty arrays. Signal-line queries and the version return null,
 * and settings writes report Had_Set_Error.
 */
using System;
using Free.Hid;
using CALTERIX.Misc;

namespace CALTERIX.SAA
{
    public class SMBusOfflineAdapter : ISMBusAdapter
    {
        #region Offline property

        /// <summary>
        /// Together with Is_Attached, these fixed values let code that checks the flags learn that
        /// no command here will reach a device.
        /// </summary>
        public bool Is_Offline { get { return true; } }
        public bool Is_Attached { get { return false; } }

        #endregion

        #region Simple Commands

        public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
        {
            // The out byte has to be assigned before returning, so zero is paired with the error
            // status.
            data = 0;
            return SAAStatus.SimulatedError;
        }

        public ByteEncodedResult Read_Byte(byte addr, byte cmd_code)
        {
            return new ByteEncodedResult() { SAA_Status = SAAStatus.SimulatedError };
        }

        public ByteEncodedResult Receive_Byte(byte addr)
        {
            ByteEncodedResult result = new ByteEncodedResult();
            // Passes result.Data.Byte as the out target of the other overload, so the byte and the
            // status both come from one place and the two forms cannot differ.
            result.SAA_Status = Receive_Byte(addr, out result.Data.Byte);
            return result;
        }

        public SAAStatus Receive_Byte(byte addr, out byte data)
        {
            data = 0;
            return SAAStatus.SimulatedError;
        }

        public WordEncodedResult Read_Word(byte addr, byte cmd_code)
        {
            // Both bytes are passed to the constructor as zero, and the status is set afterwards
            // by the initializer.
            return new WordEncodedResult(0, 0) { SAA_Status = SAAStatus.SimulatedError };
        }

        public SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte)
        {
            hi_byte = lo_byte = 0;
            return SAAStatus.SimulatedError;
        }

        public BlockEncodedResult Read_Block(byte addr, byte cmd_code)
        {
            return new BlockEncodedResult() { SAA_Status = SAAStatus.SimulatedError };
        }

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data)
        {
            // Returns an empty array rather than null, so a caller reading data.Length gets 0
            // instead of an exception.
            data = new byte[0];
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data, bool block96)
        {
            // block96 is not read; the three-argument overload supplies the same empty array and
            // error.
            return this.Read_Block(addr, cmd_code, out data);
        }

        public SAAStatus Send_Byte(byte addr, byte cmd_code)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data)
        {
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data, bool block_workaround)
        {
            // block_workaround, len and data are not read; the result matches the four-argument
            // overload.
            return SAAStatus.SimulatedError;
        }

        public BlockEncodedResult Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, byte[] write_block)
        {
            // This form returns a one-element read buffer, while the ref overload below returns a
            // zero-length one, so callers see lengths 1 and 0.
            byte[] read_block = new byte[1];
            return new BlockEncodedResult(SAAStatus.SimulatedError, read_block);
        }

        public SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] write_block, ref byte[] read_block)
        {
            // Replaces whatever buffer the caller passed in; byteCount and write_block are not
            // read.
            read_block = new byte[0];
            return SAAStatus.SimulatedError;
        }
        #endregion

        #region Alert and Control Line methods

        public LogicLevelResult Get_SMBus_Alert()
        {
            // All four signal-line reads return null rather than a LogicLevelResult, so using the
            // result without a null check throws NullReferenceException.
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

        public LogicLevelResult getSignal(int signal_line_index)
        {
            return null;
        }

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
        #endregion

        #region Firmware Version
        /// <summary>
        /// A null Version means no firmware is reported.
        /// </summary>
        public Version Version { get { return null; } }

        #endregion

        #region Major Settings

        public SMBusAdapter.MajorSettings Get_Major_Settings()
        {
            // Returns a default-constructed MajorSettings rather than an error marker, which makes
            // this the settings call that does not signal failure.
            return new SMBusAdapter.MajorSettings();
        }

        public SMBusAdapter.SetMajorResult Set_Major_Settings(Nullable<SMBusAdapter.BusSpeed> speed, Nullable<bool> enable_pec,
            Nullable<SMBusAdapter.BusMode> mode, bool force)
        {
            // Only Had_Set_Error is set; the requested speed, PEC, mode and force are not read.
            return new SMBusAdapter.SetMajorResult() { Had_Set_Error = true };
        }

        public SAAStatus Set_Major_Settings(SMBusAdapter.MajorSettings settings, bool force)
        {
            return SAAStatus.SimulatedError;
        }

        public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings()
        {
            return new SMBusAdapter.SetMajorResult() { Had_Set_Error = true };
        }

        public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings(bool never_throw_exceptions)
        {
            // never_throw_exceptions is not read, so the result is the same error as the
            // parameterless overload.
            return this.Set_UCD_ROM_Settings();
        }

        public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
        {
            // Nothing is stored, so a later Get_Major_Settings still returns defaults.
            return SAAStatus.SimulatedError;
        }

        public SAAStatus Set_PEC_Enabled(bool enabled)
        {
            return SAAStatus.SimulatedError;
        }
        #endregion
    }
}
