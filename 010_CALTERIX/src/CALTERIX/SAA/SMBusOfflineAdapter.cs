/*
 * Implements ISMBusAdapter with no hardware behind it: it reports offline and not attached, and no
 * method reaches a bus. Every method that returns an SAAStatus answers SimulatedError, and read
 * methods hand back zeroed or empty data. The logic-level getters and Version return null, and the
 * SetMajorResult methods set Had_Set_Error. Overloads that take an extra flag either forward to
 * the simpler form or ignore the flag.
 */
using System;

namespace CALTERIX.SAA
{
  public class SMBusOfflineAdapter : ISMBusAdapter
  {
    /// <summary>
    /// Fixed values, so any caller that checks either flag sees an adapter that cannot carry
    /// traffic.
    /// </summary>
    public bool Is_Offline { get { return true; } }
    public bool Is_Attached { get { return false; } }
    /// <summary>
    /// Only the status is set; the data in the result keeps whatever its constructor gave it.
    /// </summary>
    public ByteEncodedResult    Read_Byte(byte addr, byte cmd_code)
                                { 
                                  ByteEncodedResult ret = new ByteEncodedResult();
                                  ret.SAA_Status = SAAStatus.SimulatedError;
                                  return ret;
                                }

    public WordEncodedResult    Read_Word(byte addr, byte cmd_code)
                                { 
                                  // Word result built from two zero bytes.
                                  WordEncodedResult ret = new WordEncodedResult(0,0);
                                  ret.SAA_Status = SAAStatus.SimulatedError;
                                  return ret;
                                }
    public BlockEncodedResult   Read_Block(byte addr, byte cmd_code)
                                { 
                                  BlockEncodedResult ret = new BlockEncodedResult();
                                  ret.SAA_Status = SAAStatus.SimulatedError;
                                  return ret;
                                }
    public SAAStatus            Send_Byte(byte addr, byte cmd_code)
                                {
                                  return SAAStatus.SimulatedError;
                                }
    public SAAStatus            Write_Byte(byte addr, byte cmd_code, byte data_byte)
                                { 
                                  return SAAStatus.SimulatedError;
                                }

    public SAAStatus            Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte)
                                { 
                                  return SAAStatus.SimulatedError;
                                }
    public SAAStatus            Write_Block(byte addr, byte cmd_code, int len, byte[] data)
                                {
                                  return SAAStatus.SimulatedError;
                                }
    public SAAStatus            Write_Block(byte addr, byte cmd_code, int len, byte[] data, bool block_workaround)
                                { 
                                  return SAAStatus.SimulatedError;
                                }

    /// <summary>
    /// Returns null rather than a result object, so callers must check before reading a level.
    /// </summary>
    public LogicLevelResult     Get_SMBus_Alert()
                                {
                                  return null;
                                }

    public LogicLevelResult     Get_Control(int control_line_number)
                                {
                                  return null;
                                }

    public LogicLevelResult     Get_Control()
                                {
                                  return null;
                                }

    public LogicLevelResult     getSignal(int signal_line_index)
                                {
                                  return null;
                                }

    public  SAAStatus           Set_Control(LogicLevel logic_level)
                                {
                                  return SAAStatus.SimulatedError;
                                }

    public  SAAStatus           Set_Control(bool control_on)
                                {
                                  return SAAStatus.SimulatedError;
                                }

    public  SAAStatus           Set_Control(int control_line_number, bool control_on)
                                {
                                  return SAAStatus.SimulatedError;
                                }

    public SAAStatus Set_Control(int control_line_number, LogicLevel logic_level)
                                {
                                  return SAAStatus.SimulatedError;
                                }
    /// <summary>
    /// No version is available, so this returns null.
    /// </summary>
    public Version Version { get { return null; } }

    public SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data)
    {
      // C# requires out parameters to be assigned, so the byte is set to 0 before the error is
      // returned.
      data = 0;
      return SAAStatus.SimulatedError;
    }

    public ByteEncodedResult Receive_Byte(byte addr)
    {
      ByteEncodedResult ret = new ByteEncodedResult();
      // Delegates to the out overload, which writes 0 into ret.Data.Byte and returns
      // SimulatedError.
      ret.SAA_Status = Receive_Byte(addr,out ret.Data.Byte);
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
      // An empty array rather than null, so callers can read Length without a null check.
      data = new byte[0];
      return SAAStatus.SimulatedError;
    }
    public SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data, bool block96)
    {
      // The block96 flag is ignored.
      return Read_Block(addr,cmd_code,out data);
    }
    public BlockEncodedResult Block_Write_Block_Read_Process_Call( byte    addr,
                                                                   byte    cmd_code, 
                                                                   byte[]  write_block)
    {
      // Unlike the ref overload below, the returned block holds one zero byte instead of none.
      return new BlockEncodedResult(SAAStatus.SimulatedError, new byte[1]);
    }
    public SAAStatus Block_Write_Block_Read_Process_Call( byte    addr,
                                                          byte    cmd_code, 
                                                          int     byteCount, 
                                                          byte[]  write_block, 
                                                          ref byte[] read_block)
    {
      // The array passed in by ref is replaced, so the caller's original buffer is never written.
      read_block = new byte[0];
      return SAAStatus.SimulatedError;
    }
    public SAAStatus Process_Call(  byte    addr,
                                    byte    cmd_code, 
                                    byte    writeHi,
                                    byte    writeLo,
                                    out byte readHi,
                                    out byte readLo)
    {
      readHi = readLo = 0;
      return SAAStatus.SimulatedError;
    }

    /// <summary>
    /// The only settings method here that reports no error; it returns a default-constructed
    /// MajorSettings.
    /// </summary>
    public SMBusAdapter.MajorSettings Get_Major_Settings()
    {
      return new SMBusAdapter.MajorSettings();
    }
    public SMBusAdapter.SetMajorResult Set_Major_Settings(SMBusAdapter.BusSpeed?   speed, 
                                                          bool?                   enable_pec, 
                                                          SMBusAdapter.BusMode?    mode, 
                                                          bool force)
    {
      SMBusAdapter.SetMajorResult setSettings = new SMBusAdapter.SetMajorResult();
      // Had_Set_Error tells callers that nothing was applied; the speed, PEC and mode arguments
      // are not read.
      setSettings.Had_Set_Error = true;
      return setSettings;
    }
    public SAAStatus Set_Major_Settings(SMBusAdapter.MajorSettings settings, bool force)
    {
      return SAAStatus.SimulatedError;
    }

    public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings()
    {
      SMBusAdapter.SetMajorResult setSettings = new SMBusAdapter.SetMajorResult();
      setSettings.Had_Set_Error = true;
      return setSettings;
    }
 
    public SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings(bool never_throw_exceptions)
    {
      // The flag is ignored; this gives the same error result as the parameterless form.
      return Set_UCD_ROM_Settings();
    }
 
    public SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed)
    {
      return SAAStatus.SimulatedError;
    }
    public SAAStatus Set_PEC_Enabled(bool enabled)
    {
      return SAAStatus.SimulatedError;
    }
    public SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data)
    {
      // new already zero-fills the array, so after the loop it holds dataLen zero bytes; for
      // example, 3 gives {0,0,0}. A negative dataLen makes the allocation throw OverflowException.
      data = new byte[dataLen];
      for (int i=0; i < data.Length; i++)
        data[i] = 0x00;
      return SAAStatus.SimulatedError;
    }
    public SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data, 
                               bool always_return_saa_success = true)
    {
      // always_return_saa_success is not read; the status is SimulatedError whatever its value.
      return SAAStatus.SimulatedError;
    }
  }
}
