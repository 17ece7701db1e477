using System;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Command-level SMBus access. Each command has one overload that returns a result object and
	/// one that returns a status with out parameters.
	/// </summary>
	public interface ISMBusAdapter
	{
		/// <summary>
		/// Gets whether the device is currently attached.
		/// </summary>
		bool Is_Attached {get;}

		/// <summary>
		/// Gets the firmware version of the device.
		/// </summary>
		Version Version { get; }

		/// <summary>
		/// Gets whether the adapter is offline (there is no device).
		/// </summary>
		bool Is_Offline { get; }

		#region Formerlly Receive Byte (SMB command code)
		/// <summary>
		/// Initiates an SMBus receive_byte command.
		/// </summary>
		/// <param name="addr">The Address of the target device</param>
		ByteEncodedResult Receive_Byte (byte addr);

		/// <summary>
		/// Initiates an SMBus receive_byte command.
		/// </summary>
		/// <param name="addr">The Address of the target device</param>
		/// <param name="data">Returns the byte received from the SMBus device.</param>
		SAAStatus Receive_Byte (byte addr, out byte data);
		#endregion

		#region Formerly: Read Byte
		/// <summary>
		/// Performs an SMBus Read_Byte command (8 bits).
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		ByteEncodedResult Read_Byte(byte addr, byte cmd_code);

		/// <summary>
		/// Performs an SMBus Read_Byte command (8 bits).
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		/// <param name="data">The 8 bits of data from the target device.</param>
		SAAStatus Read_Byte(byte addr, byte cmd_code, out byte data);
		#endregion

		#region Formerly: Read Word
		/// <summary>
		/// Performs an SMBus Read_Word command (16 bits).
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		WordEncodedResult Read_Word(byte addr, byte cmd_code);

		/// <summary>
		/// Performs an SMBus Read_Word command (16 bits).
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		/// <param name="hi_byte">Returns the high byte from the SMBus device.</param>
		/// <param name="lo_byte">Returns the low byte from the SMBus device.</param>
		SAAStatus Read_Word(byte addr, byte cmd_code, out byte hi_byte, out byte lo_byte);
		#endregion

		#region Formerly Read Block
		/// <summary>
		/// Performs an SMBus Read_Block command.
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		BlockEncodedResult Read_Block(byte addr, byte cmd_code);

		/// <summary>
		/// Performs an SMBus Read_Block command.
		/// </summary>
		/// <param name="addr">The address of the target device</param>
		/// <param name="cmd_code">An 8-bit command to send to the target device.</param>
		/// <param name="data">Returns the block read from the SMBus device.</param>
		SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data);
		#endregion

		#region Formerly: Read Block
		/// <summary>
		/// Performs an SMBus Read_Block command, optionally using the non-standard block protocol.
		/// </summary>
		/// <param name="addr">Address of the target device.</param>
		/// <param name="cmd_code">An 8-bit command which should be transmitted to the device.</param>
		/// <param name="data">Returns the block read from the SMBus device.</param>
		/// <param name="block96">Indicates the block is requested via the non-standard block protocol.</param>
		SAAStatus Read_Block(byte addr, byte cmd_code, out byte[] data, bool block96);
		#endregion

		#region Formerly: Send Byte
		/// <summary>
		/// Sends only the command code, with no data bytes.
		/// </summary>
		SAAStatus Send_Byte (byte addr, byte cmd_code);
		#endregion

		#region Formerlly: Write Byte
		/// <summary>
		/// Performs an SMBus Write_Byte command.
		/// </summary>
		SAAStatus Write_Byte (byte addr, byte cmd_code, byte data_byte);
		#endregion
		
		#region Formerly: Write Word
		/// <summary>
		/// Performs an SMBus Write_Word command, sending the command code and the hi and lo bytes to the target address.
		/// </summary>		 
		SAAStatus Write_Word (byte addr, byte cmd_code, byte hi_byte, byte lo_byte);
		#endregion

		#region Formerly; Write Block
		/// <summary>
		/// Performs an SMBus Write_Block command, sending the command code and len bytes to the target address.
		/// </summary>
		SAAStatus Write_Block (byte addr, byte cmd_code, Int32 len, byte[] data);

		/// <summary>
		/// Performs an SMBus Write_Block command, sending the command code and len bytes to the target address.
		/// This variant allows a block workaround for devices which use a non-compliant SMBus
		/// protocol for some block variables.
		/// </summary>
		/// <param name="addr">The 7-bit address of the target device</param>
		/// <param name="cmd_code">The 8-bit command of the target device</param>
		/// <param name="len">The length of the data</param>
		/// <param name="data">The data you want to write</param>
		/// <param name="block_workaround">Whether to use the block workaround</param>
		SAAStatus Write_Block (byte addr, byte cmd_code, Int32 len, byte[] data, bool block_workaround);
		#endregion

		#region Formerly: Block Write Block Read Process Call
		/// <summary>
		/// Sends write_block and returns the block the device replies with in the same transaction.
		/// </summary>
		BlockEncodedResult Block_Write_Block_Read_Process_Call (byte addr, byte cmd_code, byte[] write_block);

		/// <summary>
		/// read_block is passed by ref and is filled with the device's reply.
		/// </summary>
		SAAStatus Block_Write_Block_Read_Process_Call (byte addr, byte cmd_code, Int32 byteCount, byte[] Write_Block, ref byte[] read_block);
		#endregion

		#region Formerly: Process Call

		/// <summary>
		/// Writes two bytes and reads two bytes back in one transaction.
		/// </summary>
		SAAStatus Process_Call (byte addr, byte cmd_code, byte writeHi, byte writeLo, out byte readHi, out byte readLo);
		#endregion

		#region SMBus Adapter Settings

		#region Get / Set
		/// <summary>
		/// Returns the adapter's combined speed, PEC and mode settings.
		/// </summary>
		SMBusAdapter.MajorSettings Get_Major_Settings();
		/// <summary>
		/// A null argument leaves that setting unchanged. force applies the settings even if they
		/// look unchanged.
		/// </summary>
		SMBusAdapter.SetMajorResult Set_Major_Settings (SMBusAdapter.BusSpeed? speed, bool? enable_pec, SMBusAdapter.BusMode? mode, bool force);
		SAAStatus Set_Major_Settings (SMBusAdapter.MajorSettings settings, bool force);
		/// <summary>
		/// Applies the preset used for talking to devices in ROM mode.
		/// </summary>
		SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings ();
		/// <summary>
		/// When never_throw_exceptions is true, errors are reported in the result instead of being
		/// thrown.
		/// </summary>
		SMBusAdapter.SetMajorResult Set_UCD_ROM_Settings (bool never_throw_exceptions);
		#endregion SMBus Adapter Settings

		#region SAASMBusAdapter Bus Settings
		/// <summary>
		/// Sets the bus speed of the SMBUS adapter
		/// </summary>
		/// <param name="speed">The bus speed value you want to switch to</param>
		SAAStatus Set_Bus_Speed (SMBusAdapter.BusSpeed speed);

		/// <summary>
		/// Sets PEC (Packet Error Checking) Enabled or not.
		/// </summary>
		/// <param name="enabled">Sets whether PEC is enabled or not.</param>
		SAAStatus Set_PEC_Enabled (bool enabled);

		/// <summary>
		/// Gets the logic level of the SMBus Alert line.
		/// </summary>
		LogicLevelResult Get_SMBus_Alert ();
		
		/// <summary>
		/// Gets the logic level of the specified control line.
		/// </summary>
		LogicLevelResult Get_Control (int control_line_number);

		/// <summary>
		/// Reads the default control line.
		/// </summary>
		LogicLevelResult Get_Control ();

		/// <summary>
		/// Sets the logic level of the control line.
		/// </summary>
		/// <param name="logic_level">The logic level to set</param>
		SAAStatus Set_Control (LogicLevel logic_level);

		/// <summary>
		/// Sets the control line logic level. True = High.
		/// </summary>
		/// <param name="control_on">The value to set.</param>
		SAAStatus Set_Control (bool control_on);

		/// <summary>
		/// The numbered overloads address one specific control line. The others use the default
		/// line.
		/// </summary>
		SAAStatus Set_Control (int control_line_number, bool control_on);
		SAAStatus Set_Control (int control_line_number, LogicLevel logic_level);

		SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data);

		/// <summary>
		/// By default, reports success regardless of the adapter's status.
		/// </summary>
		SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data, bool always_return_saa_success = true);
		
		#endregion
		#endregion
	}
}
