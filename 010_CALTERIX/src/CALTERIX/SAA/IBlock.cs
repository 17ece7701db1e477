using System;
using System.Runtime.InteropServices;

namespace CALTERIX.SAA
{
	/// <summary>
	/// Represents a block of bytes used during communication with the smbus adapter.
	/// </summary>
	[ComVisible(true),Guid("931785CF-4176-44f9-8441-BF1B2255E039")]
	public interface IBlock
	{
		/// <summary>
		/// Gets or sets the bytes for the block, and resets the Length property as they data is changed.
		/// </summary>
		Byte[] Bytes { get; set; }

		/// <summary>
		/// Clones the block.
		/// </summary>
		/// <returns>a new Block object with an equal value to the original bytes of this block.</returns>
		IBlock Clone();

		/// <summary>
		/// Compares two Block objects by their length and all the values of their internal byte array.
		/// </summary>
		/// <param name="other">A Block object to compare against this Block.</param>
		/// <returns>True if the Block objects are equal by value.</returns>
		Boolean Equals(IBlock other);

		/// <summary>
		/// Extracts a range from this block as a separate array. It may start anywhere in this block and end anywhere in this block.
		/// </summary>
		/// <param name="start_byte_index">The start index of the bytes you desire.</param>
		/// <param name="end_byte_index">The end index of the bytes you desire.</param>
		/// <returns>the extracted byte range as a byte array.</returns>
		Byte[] Extract(Int32 start_byte_index, Int32 end_byte_index);

		/// <summary>
		/// Gets or sets the block as a hex string
		/// </summary>
		string Hex { get; set; }

		/// <summary>
		/// Inserts another array of bytes into this array or extends this Block's length.
		/// </summary>
		/// <param name="destination_index">The starting index that the other array should appear in</param>
		/// <param name="source_bytes">The array of bytes to put into this Block</param>
		void Insert(Int32 destination_index, Byte[] source_bytes);

		/// <summary>
		/// Determines if all of the bytes in this block are a specific value
		/// </summary>
		/// <param name="a_byte">The value to compare all the bytes of this block to.</param>
		Boolean Is_All(Byte a_byte);

		/// <summary>
		/// Gets the length of thsi block
		/// </summary>
		Int32 Length { get; }

		/// <summary>
		/// Converts the block to a 16-bit signed value.
		/// </summary>
		Int16 To_Int16();

		/// <summary>
		/// Converts the block to a 32-bit signed value.
		/// </summary>
		Int32 To_Int32();

		/// <summary>
		/// Converts the block to a 16-bit unsigned value.
		/// </summary>
		UInt16 To_Uint16();

		/// <summary>
		/// Converts the block to a 32-bit unsigned value.
		/// </summary>
		UInt32 To_Uint32();

		/// <summary>
		/// Converts the block to a 64-bit unsigned value.
		/// </summary>
		UInt64 To_Uint64();

		/// <summary>
		/// Default text form of the block.
		/// </summary>
		string ToString();

		/// <summary>
		/// Renders the block in the chosen hex layout.
		/// </summary>
		string ToString(HexFormat hex_format);
	}
}
