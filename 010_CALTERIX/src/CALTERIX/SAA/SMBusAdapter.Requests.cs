/*
 * Converts between the USB2GPIO driver's command enums and SAARequestID in both directions. Known
 * driver commands without an SAA counterpart map to UnsupportedCommand, and values not listed fall
 * back to NotACommand or -1. The PAGE_PLUS helpers wrap a page and a command code into a block
 * process call (for reads) or a block write (for writes). The reattach handler re-applies cached
 * settings and resets the signal-line history. A timing helper repeatedly polls the control line
 * and prints statistics.
 */
using System;

using Com.Elbetec;

namespace CALTERIX.SAA {
  public partial class SMBusAdapter {

    #region "Driver-Specific SMBus-Request enumeration conversion methods"

    /// <summary>
    /// SMBUS_WRITE_WORD gives WriteWord. SMBUS_GET_BUSSPEED gives UnsupportedCommand even though
    /// SAARequestID has GetBusSpeed. A value not listed leaves the switch and returns NotACommand
    /// through result.
    /// </summary>
    public static SAARequestID To_SAA_Request_ID(USB2GPIODriver.SMBusCmdID id)
    {
      var result = SAARequestID.NotACommand;
      switch (id) {
        case USB2GPIODriver.SMBusCmdID.SMBUS_SEND_BYTE:
          return SAARequestID.SendByte;
        case USB2GPIODriver.SMBusCmdID.SMBUS_RECEIVE_BYTE:
          return SAARequestID.ReceiveByte;
        case USB2GPIODriver.SMBusCmdID.SMBUS_WRITE_BYTE:
          return SAARequestID.WriteByte;
        case USB2GPIODriver.SMBusCmdID.SMBUS_WRITE_WORD:
          return SAARequestID.WriteWord;
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_BYTE:
          return SAARequestID.ReadByte;
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_WORD:
          return SAARequestID.ReadWord;
        case USB2GPIODriver.SMBusCmdID.SMBUS_PROCESS_CALL:
          return SAARequestID.ProcessCall;
        case USB2GPIODriver.SMBusCmdID.SMBUS_PROCESS_CALL_BLOCK:
          return SAARequestID.BlockProcessCall;
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_BLOCK:
          return SAARequestID.BlockRead;
        case USB2GPIODriver.SMBusCmdID.SMBUS_WRITE_BLOCK:
          return SAARequestID.BlockWrite;
        case USB2GPIODriver.SMBusCmdID.SMBUS_SET_BUSSPEED:
          return SAARequestID.SetBusSpeed;
        case USB2GPIODriver.SMBusCmdID.SMBUS_ENABLE_PEC:
          return SAARequestID.SetPecMode;
        case USB2GPIODriver.SMBusCmdID.SMBUS_GET_BUSSPEED:
        case USB2GPIODriver.SMBusCmdID.SMBUS_SET_CLOCK_LOW_TIMEOUT:
        case USB2GPIODriver.SMBusCmdID.SMBUS_GET_CLOCK_LOW_TIMEOUT:
        case USB2GPIODriver.SMBusCmdID.SMBUS_GET_PEC_STATUS:
        case USB2GPIODriver.SMBusCmdID.SMBUS_QUICK_COMMAND:
        case USB2GPIODriver.SMBusCmdID.SMBUS_WRITE_32:
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_32:
        case USB2GPIODriver.SMBusCmdID.SMBUS_WRITE_64:
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_64:
        case USB2GPIODriver.SMBusCmdID.SMBUS_READ_BUS_STATE:
        case USB2GPIODriver.SMBusCmdID.SMBUS_SIMULATE_CLOCK_LOW_TIMEOUT:
          return SAARequestID.UnsupportedCommand;
      }
      return result;
    }

    /// <summary>
    /// Only PMBUS_GET_CONTROL and PMBUS_GROUP_COMMAND have SAA counterparts; every other listed
    /// command gives UnsupportedCommand.
    /// </summary>
    public static SAARequestID To_SAA_Request_ID(USB2GPIODriver.PMBusCmdID id) {
      var result=SAARequestID.NotACommand;
      switch (id) {
        case USB2GPIODriver.PMBusCmdID.PMBUS_ENABLE_ALERT_INT:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_EXTENDED_READ_BYTE:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_EXTENDED_READ_WORD:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_EXTENDED_WRITE_BYTE:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_EXTENDED_WRITE_WORD:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_GET_ALERT_PIN_STATUS:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_GET_ARA:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_GET_CONTROL:
          return SAARequestID.GetControl;
        case USB2GPIODriver.PMBusCmdID.PMBUS_GROUP_COMMAND:
          return SAARequestID.GroupCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_IS_ALERT_ENABLED:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.PMBusCmdID.PMBUS_SET_CONTROL:
        case USB2GPIODriver.PMBusCmdID.PMBUS_ZONE_READ_BYTE:
        case USB2GPIODriver.PMBusCmdID.PMBUS_ZONE_READ_WORD:
          return SAARequestID.UnsupportedCommand;
      }
      return result;
    }

    /// <summary>
    /// Only I2C_READ and I2C_WRITE map; the burst and write-read forms give UnsupportedCommand.
    /// </summary>
    public static SAARequestID To_SAA_Request_ID(USB2GPIODriver.I2CCmdID id)
    {
      var result = SAARequestID.NotACommand;
      switch (id) {
        case USB2GPIODriver.I2CCmdID.BURST_I2C_READ:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.I2CCmdID.BURST_I2C_WRITE:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.I2CCmdID.BURST_I2C_WRITE_READ:
          return SAARequestID.UnsupportedCommand;
        case USB2GPIODriver.I2CCmdID.I2C_READ:
          return SAARequestID.I2CRead;
        case USB2GPIODriver.I2CCmdID.I2C_WRITE:
          return SAARequestID.I2CWrite;
        case USB2GPIODriver.I2CCmdID.I2C_WRITE_READ:
          return SAARequestID.UnsupportedCommand;
      }
      return result;
    }

    /// <summary>
    /// Returns the driver's numeric command code, for example 18 for BlockWrite. The ids that reach
    /// the empty case group, and any id not listed, give -1. This covers ids such as QuickCommand
    /// that the SMBus conversion above reports as unsupported.
    /// </summary>
    private static int To_USB2GPIO_Request_ID (SAARequestID id)
    {
      switch (id) {
        case SAARequestID.SendByte:
          return 8;
        case SAARequestID.ReceiveByte:
          return 9;
        case SAARequestID.WriteByte:
          return 10;
        case SAARequestID.WriteWord:
          return 12;
        case SAARequestID.BlockWrite:
          return 18;
        case SAARequestID.ReadByte:
          return 11;
        case SAARequestID.ReadWord:
          return 13;
        case SAARequestID.BlockRead:
          return 19;
        case SAARequestID.ProcessCall:
          return 20;
        case SAARequestID.BlockProcessCall:
          return 21;
        case SAARequestID.QuickCommand:
          return 7;
        case SAARequestID.Write32:
          return 14;
        case SAARequestID.Write64:
          return 16;
        case SAARequestID.Read32:
          return 15;
        case SAARequestID.Read64:
          return 17;
        case SAARequestID.SetBusSpeed:
          return 1;
        case SAARequestID.GetBusSpeed:
          return 2;
        case SAARequestID.SetPecMode:
          return 5;
        case SAARequestID.GetPecMode:
          return 6;
        case SAARequestID.GroupCommand:
        case SAARequestID.SetControl:
        case SAARequestID.SetReset:
        case SAARequestID.SetWriteProtect:
        case SAARequestID.PollPmbusSignalLines:
          break;
      }
      return -1;
    }

    #endregion

    #region "SMBUS accessors"

    #region "readers with 0,1, 2 bytes encoded in IAM register result"

    #endregion "readers with 0,1, 2 bytes encoded in IAM register result"

    #region "readers with 0..128 bytes encoded in IAM register result"

    #endregion "readers with 0..128 bytes encoded in IAM register result"

    #region "Send and Group Command"

    #endregion

    #region "PEC"

    #endregion

    #region "Bus Speed Related methods"

    #endregion

    #region "Bus Mode Related methods"

    #endregion

    #region "Request Monitoring and Discovery Methods"

    #endregion

    #region "Standard I2C functions, like Read and Write, for EEPROMs, etc"

    #endregion

    #region "Standard GPIO functions, like Read and Write, currently available on the dev kit"

    #endregion

    #region "Get Version, Get/Set Board Name"

    #endregion

    #region "PAGE_PLUS read and write"

    public BlockEncodedResult Page_Plus_Read (byte addr, byte cmd_code, byte page) {
      // The written block is the page followed by the command code. It is sent under
      // PAGE_PLUS_READ_CMD_CODE, and the block read back holds the register data.
      var write_block = new byte[] { page, cmd_code };
      return Block_Write_Block_Read_Process_Call (addr, PAGE_PLUS_READ_CMD_CODE, write_block);
    }

    public ByteEncodedResult Page_Plus_Read_Byte (byte addr, byte cmd_code, byte page) {
      var block = Page_Plus_Read (addr, cmd_code, page);
      // The length must be exactly 1. An empty block also fails, including one left empty by a
      // request that failed before the driver call. Then the method throws or returns 0 with
      // InvalidLength, depending on Exceptions_On_Error.
      if (block.Length != 1) {
        if (Exceptions_On_Error)
          throw new TIException ("expected 1 byte returned from PAGE_PLUS_READ, but received {} byte(s)", block.Length);
        var result = new ByteEncodedResult ((byte)0);
        result.SAA_Status = SAAStatus.InvalidLength;
        return result;
      }
      return new ByteEncodedResult (block.Bytes[0]);
    }

    public WordEncodedResult Page_Plus_Read_Word (byte addr, byte cmd_code, byte page) {
      var block = Page_Plus_Read (addr, cmd_code, page);
      if (block.Length != 2) {
        if (Exceptions_On_Error)
          throw new TIException ("expected 2 byte returned from PAGE_PLUS_READ, but received {} byte(s)", block.Length);
        var result = new WordEncodedResult ((byte)0, (byte)0);
        result.SAA_Status = SAAStatus.InvalidLength;
        return result;
      }
      // Byte 1 is passed first and byte 0 second: a block of {0x34, 0x12} gives (0x12, 0x34).
      return new WordEncodedResult (block.Bytes[1], block.Bytes[0]);
    }

    public SAAStatus Page_Plus_Write (byte addr, byte cmd_code, byte page, byte[] block) {
      // The length limit throws whatever Exceptions_On_Error says. 30 data bytes plus the page and
      // command bytes make a 32-byte block.
      if (block.Length > MAX_PAGE_PLUS_WRITE_DATA_LENGTH)
        throw new TIException ("you can not write more than {} data bytes with PAGE_PLUS_WRITE; you passed {} bytes", MAX_PAGE_PLUS_WRITE_DATA_LENGTH, block.Length);
      // Three data bytes give the five-byte buffer [page, cmd_code, d0, d1, d2].
      var buf = new byte[block.Length + 2];
      buf[0] = page;
      buf[1] = cmd_code;
      for (var i = 0; i < block.Length; i++) {
        buf[i + 2] = block[i];
      }
      return Write_Block (addr, PAGE_PLUS_WRITE_CMD_CODE, buf);
    }

    public SAAStatus Page_Plus_Write (byte addr, byte cmd_code, byte page, PMBusBlock block) {
      return Page_Plus_Write (addr, cmd_code, page, block.Bytes);
    }

    public SAAStatus Page_Plus_Write_Byte (byte addr, byte cmd_code, byte page, byte data) {
      // A single data byte, so the buffer sent is page, command code, data.
      return Page_Plus_Write (addr, cmd_code, page, new byte[] { data });
    }

    public SAAStatus Page_Plus_Write_Byte (byte addr, byte cmd_code, byte page, PMBusByte data) {
      return Page_Plus_Write_Byte (addr, cmd_code, page, data.Byte);
    }

    public SAAStatus Page_Plus_Write_Word (byte addr, byte cmd_code, byte page, byte[] word) {
      return Page_Plus_Write_Word (addr, cmd_code, page, new PMBusWord (word));
    }

    public SAAStatus Page_Plus_Write_Word (byte addr, byte cmd_code, byte page, PMBusWord word) {
      // word[1] is written before word[0], so the byte order on the bus follows PMBusWord's
      // indexer.
      return Page_Plus_Write (addr, cmd_code, page, new byte[] { word[1], word[0] });
    }

    public SAAStatus Page_Plus_Write_Word (byte addr, byte cmd_code, byte page, byte hi_byte, byte lo_byte) {
      // Builds the PMBusWord from the high and low bytes and reuses the PMBusWord overload.
      return Page_Plus_Write_Word (addr, cmd_code, page, new PMBusWord (hi_byte, lo_byte));
    }

    #endregion

    #endregion

    #region "Events: Event Handlers"

    #endregion

    #region "Events: event firing"
    private void Driver_Optional_AdapterReattached(object sender, EventArgs e) {
      // Only SAA drivers get their cached settings re-sent. A null cache means the setting was
      // never applied through this instance, so it is skipped. Parallel mode also needs the extras
      // interface.
      if (Driver_SAA != null) {
        if (_Bus_Speed != null) Set_Bus_Speed(_Bus_Speed.Value);
        if (_Pec_Enabled != null) Set_PEC_Enabled(_Pec_Enabled.Value);
        if(Driver_Optional != null) if(_Parallel_Mode_Enabled!=null) Set_Parallel_Mode(_Parallel_Mode_Enabled.Value);
      }
      // Clearing the history makes the next Get_Control or Get_SMBus_Alert count as a change and
      // raise its event.
      Old_Signal_Lines.Clear();
      OnUSBReattached(this);
    }

    private void Driver_Optional_AdapterDetached(object sender, EventArgs e) {
      OnUSBDetached(this);
    }

    #endregion

    #region "Debug helpers"

    public static void Measure_Remoting_Client_Speed(SMBusAdapter adapter, int num_requests) {
      var orig_exceptions_on_error = Exceptions_On_Error;
      // Forces exceptions for the run, so any failed request aborts the measurement; the finally
      // restores the previous process-wide setting.
      Exceptions_On_Error = true;
      try {
        // An untimed first request before the loop.
        adapter.Get_Control ();
        var min_time = double.MaxValue; var max_time = 0.0; var total_time = 0.0;
        var watch = new Stopwatch ();
        for (var i = 1; i <= num_requests; i++) {
          watch.Start ();
          adapter.Get_Control ();
          var elapsed = watch.Elapsed;
          var ms = elapsed.TotalMilliseconds;
          min_time = Math.Min (min_time, ms);
          max_time = Math.Max (max_time, ms);
          total_time += ms;
          ConsoleApp.WriteLine ("Request #{0,3:N0}:  {1,4:N0} msec", i, ms);
        }
        watch.Stop ();
        ConsoleApp.WriteLine ();
        ConsoleApp.WriteLine ("{:N1} sec elapsed for {} getControl requests", total_time / 1000, num_requests);
        // With num_requests 0 the loop never runs: Min prints double.MaxValue and Avg divides 0.0
        // by 0, printing NaN.
        ConsoleApp.WriteLine ("Avg: {:N0} msec, Min: {:N0} msec, Max: {:N0} msec", total_time / num_requests, min_time, max_time);
      } finally {
        Exceptions_On_Error = orig_exceptions_on_error;
      }
    }

    public static void Measure_Remoting_Client_Speed(int num_requests) {
      // Measures the default Adapter, so at least one adapter must be discovered first.
      if (Num_Adapters == 0) throw new Exception("no adapters discovered yet");
      Measure_Remoting_Client_Speed (Adapter, num_requests);
    }

    #endregion

  }

}
