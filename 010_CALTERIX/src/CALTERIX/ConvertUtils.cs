/*
 * Converts loosely typed values, such as boxed numbers, strings and nulls, into a requested value
 * type, a Nullable of it or a string. The generic To<TReturn> is the entry point: it settles null
 * and empty input first, sends IConvertible values to From_IConvertible and casts anything else
 * through From_Object. The non-generic To(object, Type) picks the matching generic call from a
 * runtime Type. The two array helpers move between T[] and Nullable<T>[] element by element.
 */
using System;

namespace CALTERIX
{
public static class ConvertUtils
{
/// <summary>
/// Picks a System.Convert call from TReturn, treating T and Nullable&lt;T&gt; alike, and returns
/// the result boxed so the caller can cast it to TReturn.
/// </summary>
private static object  From_IConvertible<TReturn> (IConvertible value)
{
    // Need to check stuff like (value is double) because Convert.ToDouble([NaN string]) throws and exception.
    if (typeof(TReturn) == typeof (double)  ||  typeof(TReturn) == typeof (Nullable<double>)) {
	if ((value is double) && double.IsNaN ((double) (object) value))
	    return double.NaN;
	return Convert.ToDouble (value);
    }
    if (typeof(TReturn) == typeof (decimal)  ||  typeof(TReturn) == typeof (Nullable<decimal>))
	return Convert.ToDecimal (value);
    if (typeof(TReturn) == typeof (byte)  ||  typeof(TReturn) == typeof (Nullable<byte>))
	return Convert.ToByte (value);
    if (typeof(TReturn) == typeof (sbyte)  ||  typeof(TReturn) == typeof (Nullable<sbyte>))
	return Convert.ToSByte (value);
    if (typeof(TReturn) == typeof (short)  ||  typeof(TReturn) == typeof (Nullable<short>))
	return Convert.ToInt16 (value);
    if (typeof(TReturn) == typeof (ushort)  ||  typeof(TReturn) == typeof (Nullable<ushort>))
	return Convert.ToUInt16 (value);
    if (typeof(TReturn) == typeof (int)  ||  typeof(TReturn) == typeof (Nullable<int>))
	return Convert.ToInt32 (value);
    if (typeof(TReturn) == typeof (uint)  ||  typeof(TReturn) == typeof (Nullable<uint>)) {
	// String input for uint goes through TIUtils.Parse_UInt64, and its Value is narrowed to uint;
	// other sources use Convert.ToUInt32.
	if (value is string)  return (uint) TIUtils.Parse_UInt64 (value.ToString ()).Value;
	return Convert.ToUInt32 (value);
    }
    if (typeof(TReturn) == typeof (long)  ||  typeof(TReturn) == typeof (Nullable<long>))
	return Convert.ToInt64 (value);
    if (typeof(TReturn) == typeof (ulong)  ||  typeof(TReturn) == typeof (Nullable<ulong>))
	return Convert.ToUInt64 (value);
    if (typeof(TReturn) == typeof (DateTime)  ||  typeof(TReturn) == typeof (Nullable<DateTime>))
	return Convert.ToDateTime (value);
    if (typeof(TReturn) == typeof (string))
	return Convert.ToString (value);
    if (typeof(TReturn) == typeof (bool)  ||  typeof(TReturn) == typeof (Nullable<bool>))
	return Convert.ToBoolean (value);
    // Any TReturn not matched above, such as float, gets the value back unchanged, so the cast in
    // To succeeds only if the value already is that type.
    return value;
}

/// <summary>
/// Handles values that are not IConvertible: the cast unboxes or downcasts, and throws
/// InvalidCastException when the type does not match.
/// </summary>
private static object  From_Object<TReturn> (object value)
{
    return (TReturn) value;
}

public static TReturn To<TReturn> (object value)
{
    // Null input returns default(TReturn): 0 for int, false for bool, null for string and every
    // Nullable.
    if (value == null)  return default(TReturn);

    // For Nullable targets an empty string also gives null, so To<int?>("") is null, while
    // To<int>("") reaches Convert.ToInt32 and throws FormatException.
    if (TIUtils.Is_Nullable (typeof(TReturn)))
	if (value == null  ||  value.ToString () == "")
	    return default(TReturn);		// null

	// if Nullable<int>, it has the default result of null -- no need to convert value

    if (value is IConvertible)
	 return (TReturn) From_IConvertible<TReturn> ((IConvertible) value);

	// Same as IConvertible for standard types, but can also handle Bitmap from Image,
	// as well as generating explicity casting errors for unsupported types (converting
	// between unsupported IConvertible types results in a Convert.ChangeType() exception)

    return (TReturn) From_Object<TReturn> (value);
}

//#####################################################################################
// To( object, Type )
//#####################################################################################
public static object  To (object value, Type return_type)
{
    // Only the types listed here are handled; anything else, double and float included, falls
    // through to the exception at the end.
    if (return_type == typeof (byte)) return To<byte> (value);
    if (return_type == typeof (sbyte)) return To<sbyte> (value);
    if (return_type == typeof (ushort)) return To<ushort> (value);
    if (return_type == typeof (short)) return To<short> (value);
    if (return_type == typeof (uint)) return To<uint> (value);
    if (return_type == typeof (int)) return To<int> (value);
    if (return_type == typeof (ulong)) return To<ulong> (value);
    if (return_type == typeof (long)) return To<long> (value);
    if (return_type == typeof (decimal)) return To<decimal> (value);
    if (return_type == typeof (bool)) return To<bool> (value);

    if (return_type == typeof (string)) return To<string> (value);
    if (return_type == typeof (DateTime)) return To<DateTime> (value);

    // Each Nullable branch calls the generic To with the Nullable type, so null and empty strings
    // come back as null.
    if (return_type == typeof (Nullable<byte>)) return To<Nullable<byte>> (value);
    if (return_type == typeof (Nullable<sbyte>)) return To<Nullable<sbyte>> (value);
    if (return_type == typeof (Nullable<ushort>)) return To<Nullable<ushort>> (value);
    if (return_type == typeof (Nullable<short>)) return To<Nullable<short>> (value);
    if (return_type == typeof (Nullable<uint>)) return To<Nullable<uint>> (value);
    if (return_type == typeof (Nullable<int>)) return To<Nullable<int>> (value);
    if (return_type == typeof (Nullable<ulong>)) return To<Nullable<ulong>> (value);
    if (return_type == typeof (Nullable<long>)) return To<Nullable<long>> (value);
    if (return_type == typeof (Nullable<decimal>)) return To<Nullable<decimal>> (value);
    if (return_type == typeof (Nullable<bool>)) return To<Nullable<bool>> (value);

    if (return_type == typeof (Nullable<DateTime>)) return To<Nullable<DateTime>> (value);

    throw new TIException ("don't know how to convert '{}' which is a {}", value, return_type);
}

//#####################################################################################
// To_Nullable_Array
//#####################################################################################
public static Nullable<T>[]  To_Nullable_Array<T> (T[] array)  where T : struct
{
    if (array == null)
	return null;

    // Every element is wrapped, so each entry of the result has a value; only a null input array
    // gives null.
    Nullable<T>[] na = new Nullable<T>[array.Length];
    for (int i = 0;  i < array.Length;  ++i)
	na[i] = new Nullable<T> (array[i]);

    return na;
}

//##########################################################################################
// To_Standard_Array
//##########################################################################################
public static T[] To_Standard_Array<T> (Nullable<T>[] nullable_array, T value_when_null)  where T : struct
{
    // A null array gives null rather than an empty array.
    if (nullable_array == null)  return null;

    T[] bytes = new T[nullable_array.Length];
    for (int i = 0;  i < nullable_array.Length;  ++i)
	bytes[i] = nullable_array[i].GetValueOrDefault (value_when_null);

    return bytes;
}

}
}
