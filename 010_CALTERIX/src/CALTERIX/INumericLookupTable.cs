/*
 * Double-valued counterpart of the integer lookup table, adding Decimal_Places; Find_Value takes a
 * nullable target and a NumericLookupMode and returns a nullable match.
 */
using System;

namespace CALTERIX 
{
	#region INumericLookupTable
	public interface INumericLookupTable {
		Int32 Length { get; }
		Double Value(Int32 i);
		Object Tag(Int32 i);
		Double? Find_Value(Double? find_value, NumericLookupMode mode);
		Boolean In_Table(Double value);
		String ToDetailedString();
		Double Min_Value { get; }
		Double Max_Value { get; }
		void Write_Table(String outfile, LineOutputFormat format);
		void Write_Table(LineOutput output);
		void Write_Table(LineOutput output, Boolean add_header);
		Int32 Decimal_Places { get; }

	}
	#endregion
}
