/*
 * Contract for a bit array seen four ways: as a System.Collections.BitArray, through a positional
 * indexer, and as Byte through UInt64 integer properties. It adds counts of set and clear bits,
 * per-bit labels and colours picked by an id, and shifting. Text comes from a
 * TIBitArray.BitFormatter or a StringFormat. Clone returns the concrete TIBitArray rather than the
 * interface.
 */
using System;
using System.Collections;
using Free.ExpressionEvaluation;
using System.Text.RegularExpressions;
using System.Drawing;

namespace CALTERIX {
	#region ITIBitArray
	public interface ITIBitArray {

		#region Public Variables 
		Byte Byte { get; set; }
		UInt16 UInt16 { get; set; }
		UInt32 UInt32 { get; set; }
		UInt64 UInt64 { get; set; }
		ulong Max { get; }
		
		Int32 Length { get; }
		System.Collections.BitArray Bits { get; }
		
		TIBitArray.BitFormatter Formatter { get; set; }

		Boolean this[Int32 i] { get; set; }
		#endregion

		#region Accessors
		Int32 Num_Off { get; }
		Int32 Num_On { get; }

		Boolean Reserved(Int32 i);
		void Set_All(Boolean value);
		void Shift(Int32 index, Boolean maintain_size);
		Boolean Supported(Int32 i, Boolean is_smbalertmask_register = false);
		Color Color_Background(Int32 i, Int32 use_id);
		Color Color_Foreground(Int32 i, Int32 use_id);
		#endregion

		#region ToString Functions
		TIBitArray Clone();
		Boolean Equals(object obj);
		Int32[] Indexes();
		TIList<Int32> Indexes_That_Are_Set();
		String Label(Int32 i,  Int32 label_id);
		String Label(Int32 i);
		Int32 Match(Boolean value);
		String ToString();
		String ToString(TIBitArray.StringFormat format);
		#endregion

	}
	#endregion
}
