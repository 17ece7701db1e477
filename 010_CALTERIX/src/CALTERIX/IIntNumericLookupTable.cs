/*
 * Contract for an Int32 lookup table: values and tags are read by index below Length, Find_Value
 * searches under a NumericLookupMode, and Write_Table writes the table out.
 */
using System;

namespace CALTERIX {
	#region INumericLookupTable
	public interface IIntNumericLookupTable {
		Int32 Length { get; }
		Int32 Value(Int32 i);
		Object Tag(Int32 i);
		Int32? Find_Value(Int32? find_value, NumericLookupMode mode);
		Boolean In_Table(Int32 value);
		String ToDetailedString();
		Int32 Min_Value { get; }
		Int32 Max_Value { get; }
		void Write_Table(String outfile, LineOutputFormat format);
		void Write_Table(LineOutput output);
		void Write_Table(LineOutput output, Boolean add_header);
	}
	#endregion
}
