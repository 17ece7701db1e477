namespace CALTERIX.SAA
{
	/// <summary>
	/// Raw I2C operations, for devices that do not follow the SMBus protocols.
	/// </summary>
	public interface II2CAdapterDriver
	{
		/// <summary>
		/// Performs an I2C master read
		/// </summary>
		SAAStatus I2C_Read(byte addr, byte command, int dataLen, out byte[] data);

		/// <summary>
		/// Performs an I2C master write
		/// </summary>
		SAAStatus I2C_Write(byte addr, byte command, int dataLen, byte[] data);

		/// <summary>
		/// Performs a generic I2C master write followed by a read
		/// </summary>
		SAAStatus I2C_Read_Generic(int numBytesToWrite, byte[] dataWrite,
												byte lastWriteByte, int numBytesToRead, ref byte[] dataRead);

		/// <summary>
		/// Outputs an arbitrary number of bytes.
		/// </summary>
		SAAStatus I2C_Write_Generic(int dataLen, params byte[] data);

		/// <summary>
		/// Performs a generic I2C read message without a restart.
		/// </summary>
		SAAStatus I2C_Read_Generic_No_Restart(byte address, int numBytesToRead, ref byte[] data);
	}
}
