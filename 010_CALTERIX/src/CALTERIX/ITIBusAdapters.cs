using System;
using System.Linq;
using CALTERIX.SAA;
using System.Runtime.InteropServices;

namespace CALTERIX
{
  namespace SAA
  {
    /*!
     *  \brief ITIBusAdapters defines the SMBus/I2C Test Adapter API
     *  This interface describes the whole SMBus/I2C Test Adapter API.
     *  \ingroup SMBusAPI
     */
    [ComVisible(true)]
    [Guid("CE7EAF81-215C-4887-8EDA-4D9A71729262")]
    public interface ITIBusAdapters
    {
      /// <summary>
      /// Returns an int count. Discovery has to happen before adapter numbers used by the other
      /// members mean anything.
      /// </summary>
      int Discover();

      void Undiscover();

      void Dispose();

      /// <summary>
      /// Adapter numbers passed to the per-adapter methods are expected to fall within the range
      /// given by this count.
      /// </summary>
      int Num_Adapters { get; }

      String GUID { get; }

      /// <summary>
      /// Maps an SAAStatus to text, so callers need not hard-code the numeric values.
      /// </summary>
      String Status_String(SAAStatus status_code);

      /// <summary>
      /// Lock and Release take the same name, so each Lock should be matched by a Release with an
      /// identical string.
      /// </summary>
      void Lock(string lock_name);

      void Release(string lock_name);

      /// <summary>
      /// Chooses whether failures are reported by exceptions or only through the status in the
      /// returned result objects.
      /// </summary>
      Boolean Exceptions_On_Error { get; set; }

      //////
      // Query adapter for version
      // <param name="">adapter_num: Adapter number to be queried</param>
      // <returns>version and status information</returns>
      System.Version Version(/*[In]*/ int adapter_num);

      /////
      // Check to see if the specified adapter is attached
      // <param name="">adapter_num: adapter number to be checked if attached</param>
      // <returns>Whether the adapter is attached or not</returns>
      bool Is_Attached(/*[In]*/ int adapter_num);

      /////
      // Attempt to read the specified logic level of the specified control line
      // used to determine if a voltage pull-up is present
      //
      // <param name="">adapter_number: Adapter number to be queried</param>
      // <param name="">control_line_number: The control line number</param>
      // <returns>value of specified control line if successful.</returns>
      ILogicLevelResult Get_Control(/*[In]*/ int adapter_number, /*[In]*/ int control_line_number);

      /////
      // Attempt to read the logic level of the Alert line
      // <param name="">adapter_num: Adapter number to be queried</param>
      // <returns>value of alert line if successful.</returns>
      ILogicLevelResult Get_SMBus_Alert(/*[In]*/ int adapter_num);

      /////
      // Set the bus speed (frequency or data rate)
      //
      // <param name="">adapter_num: Adapter number
      // <param name="">speed: the bus speed value to set</param>
      // <returns>the actual bus speed that correspond to the requested bus speed</returns>
      IAdapterResult Set_Bus_Speed(/*[In]*/ int adapter_num, /*[in]*/ SMBusAdapter.BusSpeed speed);

      /////
      // Set the Control output lines for the adapter
      //
      // <param name="">adapter_num: Adapter number
      // <param name="">control_line_number: The control line number, must range from 1 to Num_Control_Lines - 1</param>
      // <param name="">logic_level: the logic level to be set out</param>
      // <returns>the status of the adapter upon return</returns>
      IAdapterResult Set_Control(/*[In]*/ int adapter_num, /*[In]*/ int control_line_number, /*[In]*/ LogicLevel logic_level);

      /////
      // Enable Packet Error Checking (PEC) for the SMBus protocol functions
      // <param name="">adapter_num: Adapter number
      // <param name="">enabled: A boolean to enable or disable the SMBus PEC byte usage</param>
      // <returns>the status of the adapter upon return</returns>
      IAdapterResult Set_PEC(/*[In]*/ int adapter_num, /*[In]*/ bool enabled);

      /////
      // Send a byte after a given command to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <returns>Status from the command. If Status is Success the command succeed.</returns>
      // <remarks>this API method is defined in SMBus spec section 5.5.4</remarks>
      IAdapterResult Send_Byte(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code);

      /////
      // Read a block of bytes identified by a command from a given device
      //
      // <param name="">adapter_num: Adapter number to read from
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <returns? The result of the read, Nothing if the read failed
      // <remarks>This API method is defined in SMBus spec section 5.5.7</remarks>
      IReadBlockResult Read_Block(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code);

      /////
      // Read a byte identified by a command from a given device
      //
      // <param name="">adapter_num: Adapter number to read from
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <returns>The result of the read, Nothing if the read failed
      // <remarks>This API method is defined in SMBus spec section 5.5.5</remarks>
      IReadByteResult Read_Byte(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code);

      /////
      // Read a word identified by a command from a given device
      //
      // <param name="">adapter_num: Adapter number to read from
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <returns>The result of the read, Nothing if the read failed</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.6</remarks>
      IReadWordResult Read_Word(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code);

      /////
      // Send a block of data, identified by a command and a byte count, to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">data: An array of bytes to block write to the target device, the first byte must be the length of the block
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.7</remarks>
      IAdapterResult Write_Block(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ byte[] data);

      /////
      // Send a specified length of data, identified by a command and a byte count, to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">len: The length of the data to write, if len=0, the block write will fail with an exception thrown
      // <param name="">data: An array of bytes contains the block to write to the target device
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.7</remarks>
      IAdapterResult Write_Block(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ int len, /*[In]*/ byte[] data);

      /////
      // Send a block of data (given as a string of concatinated byte HEX values), identified by a command and a byte count, to a given device
      // This function will compute the byte count (number of bytes to send) and add it to the beginning of the block
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">hex_bytes: Data specified in concatenated units of HEX bytes, i.e. "0102030405"
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.7</remarks>
      IAdapterResult Write_Block(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ string hex_bytes);

      /////
      // Send a byte identified by a command to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">data_byte: The byte to write to the target device
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.5</remarks>
      IAdapterResult Write_Byte(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ byte data_byte);

      /////
      // Send a byte identified by a command to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">hex_byte: Data specified via a HEX byte, i.e. x04
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.5</remarks>
      IAdapterResult Write_Byte(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ string hex_byte);

      /////
      // Send a word identified by a command to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">hi_byte: High byte of Word to write to the target device
      // <param name="">lo_byte: Low byte of Word to write to the target device
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.6</remarks>
      IAdapterResult Write_Word(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ byte hi_byte, /*[In]*/ byte lo_byte);

      /////
      // Send a word (given as a string containing two concatinated HEX bytes) identified by a command to a given device
      // This function expects the HEX string to have exactly four characters
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">hex_word: Data specified via a HEX word, i.e. x0102
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.6</remarks>
      IAdapterResult Write_Word(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ string hex_word);

      /////
      // Send a word identified by a command to a given device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">word: must be two bytes, one for hi_byte one for lo_byte, in order of hi byte then lo byte
      // <returns>the status of the adapter upon return</returns>
      // <remarks>This API method is defined in SMBus spec section 5.5.6</remarks>
      IAdapterResult Write_Word(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ byte[] word);

      /////
      // Send a word, identified by a command to a given device, and then read a word as a result
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: The I2C address of the target device
      // <param name="">cmd_code: The command code for the target device
      // <param name="">write_hi: The high byte of the word to write to the target device
      // <param name="">write_lo: The low byte of the word to write to the target device
      // <returns>The result of the read, Nothing if the read failed
      // <remarks>This API method is defined in SMBus spec section 5.5.8</remarks>
      IReadWordResult Process_Call(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte cmd_code, /*[In]*/ byte write_hi, /*[In]*/ byte write_lo);

      /////
      // Do an i2c block read to the specified device
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">addr: target device address
      // <param name="">command: command byte
      // <param name="">len: length to read
      // <returns>The result of the read, Nothing if the read failed
      // <remarks>This API method is defined in SMBus spec section 4.1.1</remarks>
      IReadBlockResult I2C_Read(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte command, /*[In]*/ int len);

      /////
      // Do an i2c read to the specified device with support for very large read counts and repeated starts
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">num_bytes_to_write: target's address (7 bit)
      // <param name="">data_to_write: command byte
      // <param name="">last_write_byte: Last byte in the write sequence that triggers a repeated start in the data transmission
      // <param name="">num_bytes_to_read: length to read
      // <returns>The result of the read, Nothing if the read failed</returns>
      // <remarks>This API method is defined in SMBus spec section 4.1.1</remarks>
      IReadBlockResult I2C_Read_Generic(/*[In]*/ int adapter_num, /*[In]*/ int num_bytes_to_write, /*[In]*/ byte[] data_to_write, /*[In]*/ byte last_write_byte, /*[In]*/ int num_bytes_to_read);

      /////
      // Do an i2c read of unlimited length to the specified device with no repeated starts (false repeated starts used)
      //
      // <param name="">adapter_num: Adapter number to send to
      // <param name="">address: target's address (7 bit)
      // <param name="">num_bytes_to_read: length to read
      // <returns>The result of the read, Nothing if the read failed</returns>
      // <remarks>This API method is defined in SMBus spec section 4.1.1</remarks>
      IReadBlockResult I2C_Read_Generic_No_Restart(/*[In]*/ int adapter_num, /*[In]*/ byte address, /*[In]*/ int num_bytes_to_read);

      /// <summary>
      /// data is passed by ref, so the implementation may replace the caller's array reference.
      /// </summary>
      IAdapterResult I2C_Write(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte command, /*[In][Out]*/ ref byte[] data);

      /// <summary>
      /// len is given apart from data, so the count sent does not have to equal the array length.
      /// </summary>
      IAdapterResult I2C_Write(/*[In]*/ int adapter_num, /*[In]*/ byte addr, /*[In]*/ byte command, /*[In]*/ int len, /*[In][Out]*/ ref byte[] data);

      /// <summary>
      /// The generic forms take no address or command parameter, so any address and command bytes
      /// must already be in data.
      /// </summary>
      IAdapterResult I2C_Write_Generic(/*[In]*/ int adapter_num, /*[In][Out]*/ ref byte[] data);

      /// <summary>
      /// The hex string form follows the same concatenated hex byte convention as the hex
      /// Write_Block overload.
      /// </summary>
      IAdapterResult I2C_Write_Generic(/*[In]*/ int adapter_num, /*[In]*/ string hex_bytes);

      /// <summary>
      /// data_len sets how many bytes of data are used, and data stays passed by ref as in the
      /// other generic writes.
      /// </summary>
      IAdapterResult I2C_Write_Generic(/*[In]*/ int adapter_num, /*[In]*/ int data_len, /*[In][Out]*/  ref byte[] data);

      /// <summary>
      /// readMask and writeData are single bytes, so at most eight GPIO lines can be addressed in
      /// one call.
      /// </summary>
      IReadByteResult GPIO_Read_Write(/*[In]*/ int adapter_num, /*[In]*/ byte readMask, /*[In]*/ byte writeData);
      /////
      // Attempt to set the specified pull-up resistors on the IO Adapter
      //
      // <param name="">adapter_num: Adapter number to be queried</param>
      // <param name="">data: Pull-up for the DATA line</param>
      // <param name="">clock: Pull-up for the CLOCK line</param>
      // <param name="">alert: Pull-up for the ALERT line</param>
      // <returns>Adapter result of the set_pull_up operation
      IAdapterResult Set_Pullups(/*[In]*/ int adapter_num, /*[In]*/ SMBusAdapter.ResistorValue data, /*[In]*/ SMBusAdapter.ResistorValue clock, /*[In]*/ SMBusAdapter.ResistorValue alert);
    }

    /// <summary>
    /// Event sink for COM clients. It is IDispatch only, so clients bind by DispId. Changing a
    /// DispId or its order breaks existing late-bound handlers.
    /// </summary>
    [ComVisible(true)]
    [Guid("4c07fd94-5e03-4412-851a-dc76cd6d789c")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ITIBusAdaptersEvents
    {
      /// <summary>
      /// Detach and reattach arrive as a pair of events, and clients may track adapter presence
      /// from them.
      /// </summary>
      [DispId(1)]
      void USBDetached(TIBusAdapters.USBDetachedEventArgs e);
      [DispId(2)]
      void USBReattached(TIBusAdapters.USBReattachedEventArgs e);

      /// <summary>
      /// DispIds 3 to 6 must stay unique and stable within this interface.
      /// </summary>
      [DispId(3)]
      void Warning(TIBusAdapters.WarningEventArgs e);
      [DispId(4)]
      void SMBusAlertLineUpdated(TIBusAdapters.SMBusAlertLineUpdatedEventArgs e);
      [DispId(5)]
      void ControlLineUpdated(TIBusAdapters.ControlLineUpdatedEventArgs e);
      /// <summary>
      /// Ends the list of events. New events should take a new DispId rather than reuse one.
      /// </summary>
      [DispId(6)]
      void RequestComplete(TIBusAdapters.RequestCompleteEventArgs e);
    }

  }
}
