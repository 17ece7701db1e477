/*
 * Extends ITIBitArray with members that render one bit by index as text or HTML, with a
 * BitFlagTextMode choosing the style. Two Set overloads load the bits from raw bytes. The ToString
 * and ToHTML overloads without an index render every bit joined by a separator, some with a label
 * and colour.
 */
using System;
using Free.ExpressionEvaluation;
using System.Drawing;

namespace CALTERIX {
	public interface IBitFlagArray : ITIBitArray {

		#region Accessors
		string Binary(Int32 index);
		string Make_Html(int index, string label, Color color);
		string Name(Int32 index);
		void Set(byte[] bytes);
		void Set(byte hi_byte, byte lo_byte);
		Boolean Show_In_Html(Int32 i);
		string Text(Int32 index, BitFlagTextMode mode);
		#endregion

		#region ToString Functions
		string ToHTML(BitFlagTextMode mode, int use_id, string seperator, string ok_label, Color ok_color);
		string ToHTML(int index, BitFlagTextMode mode, int use_id);
		string ToString(Int32 index, BitFlagTextMode mode);
		string ToString(BitFlagTextMode mode, String seperator, String ok_label);
		string ToString();
		string ToString(BitFlagTextMode mode, String seperator);
		#endregion
	}
}
