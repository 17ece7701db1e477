using CALTERIX.SAA;

namespace CALTERIX
{
  namespace SAA
  {
    //! \addtogroup SMBusAPI
    //@{

    /*! \brief SMBus/I2C Test Adapter Driver Interface (Protocol Layer)
     *  This class defines the interface to the SMBus/I2C Test Adapter drivers.
     *  This class is intended to be subclassed by drivers, not used directly.
     */
    public interface ISMBusAdapterDriver
    {
      /*! \name SMBus Protocol Interface
       *  SMBus Protocol Interface.
       *  These abstract methods defines the interface to the SMBus protocol layer methods of the adapter drivers.
       */
      //@{
      SAAStatus Receive_Byte(byte addr, out byte data);

      /// <summary>
      /// Read_Byte and Read_Word take a command code, and Receive_Byte does not. Every method
      /// reports its outcome as an SAAStatus, and out values should be trusted only when it is
      /// Success.
      /// </summary>
      SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data);

      /// <summary>
      /// The word comes back as two separate bytes, high then low, so callers assemble the value
      /// themselves and no byte order is implied.
      /// </summary>
      SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte);

      /// <summary>
      /// The array length is chosen by the driver, so callers must not assume a fixed block size.
      /// </summary>
      SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data);

      SAAStatus Send_Byte(byte addr, byte cmd_code);

      SAAStatus Write_Byte(byte addr, byte cmd_code, byte data_byte);

      SAAStatus Write_Word(byte addr, byte cmd_code, byte hi_byte, byte lo_byte);

      /// <summary>
      /// The length is passed apart from the array, so len and data.Length can disagree. Drivers
      /// are expected to use len as the count to send.
      /// </summary>
      SAAStatus Write_Block(byte addr, byte cmd_code, int len, byte[] data);

      /// <summary>
      /// Writes one word and reads one word back in a single transaction, each split into high and
      /// low bytes.
      /// </summary>
      SAAStatus Process_Call(byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo);

      /// <summary>
      /// byteCount describes the outgoing Write_Block, and the returned Read_Block is sized by the
      /// driver.
      /// </summary>
      SAAStatus Block_Write_Block_Read_Process_Call(byte addr, byte cmd_code, int byteCount, byte[] Write_Block,
                                                     out byte[] Read_Block);

      /// <summary>
      /// The requested speed is an SMBusAdapter.BusSpeed value, and the status tells whether the
      /// driver accepted it.
      /// </summary>
      SAAStatus Set_Bus_Speed(SMBusAdapter.BusSpeed speed);

      SAAStatus Set_PEC_Enabled(bool enabled);

      SAAStatus Get_SMBusAlert(out LogicLevel logic_level);

      /// <summary>
      /// Control lines are addressed by integer number, and Num_Control_Lines bounds the valid
      /// numbers.
      /// </summary>
      SAAStatus Get_Control(int control_line_number, out LogicLevel logic_level);

      SAAStatus Set_Control(int control_line_number, LogicLevel logic_level);

      int Num_Control_Lines { get; }

      /// <summary>
      /// The whole group is passed as one byte array, and its layout is left to the driver.
      /// </summary>
      SAAStatus Send_Group_Command(byte[] group);
      //@}
    }
    //@}
  }
}
