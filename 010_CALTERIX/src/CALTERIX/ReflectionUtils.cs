using System;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Permissions;

namespace CALTERIX
{
/// <summary>Utility class for dealing with reflection; these routines are slower than they
/// appear, so this class should be used sparingly.</summary>
///
/// <remarks>It was found that many routines here use reflection heavily, and they spent
/// more time there than anywhere else; reflection has a big overhead</remarks>
public class ReflectionUtils
	{
	/// <summary>Used when annoyed at the need to use a GUI to see all assemblies.</summary>
	public static string Loaded_Assemblies_Info()
		{
		TIStringBuilder output = new TIStringBuilder();
		object[] assemblyVersionInfos = null;

		TIDictionary<string,Assembly> assemblies_by_name = new TIDictionary<string,Assembly>();
		// Keyed by full name, so the same assembly loaded twice appears once.
		foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies()) assemblies_by_name[asm.FullName] = asm;
		string[] keys = new string[assemblies_by_name.Keys.Count];
		assemblies_by_name.Keys.CopyTo(keys, 0);
		// Ordinal sort on full name gives a stable listing order between runs.
		Array.Sort(keys);
		foreach (string key in keys)
			{
			Assembly asm = assemblies_by_name[key];
			output.AppendLine(asm.GetName().Name);

			output.AppendLine("   Version: " + asm.GetName().Version);

			assemblyVersionInfos = asm.GetCustomAttributes(typeof(AssemblyInformationalVersionAttribute), false);
			output.AppendLine("   Info Version: ");
			// Only the first informational version attribute is printed; its value goes on the
			// line after the label.
			if (assemblyVersionInfos.Length >= 1) output.AppendLine(
				Gen_Field(((AssemblyInformationalVersionAttribute) (assemblyVersionInfos[0])).InformationalVersion));
			else output.AppendLine(Gen_Field(""));

			output.AppendLine("   Location: " + Gen_Field(asm.GetName().CodeBase));
			output.AppendLine("   Public Key Token: " + Gen_Key(asm.GetName().GetPublicKeyToken()));
			}

		return output.ToString();
		}

	/// <summary>Returns the type of the thing</summary>
	public static Type Member_Type(object obj, string member_name)
		{
		System.Reflection.MemberInfo[] mis = obj.GetType().GetMember(member_name);
		if (mis == null || mis.Length == 0) return null;

		// Only the first member with that name is examined; for overloaded methods that is
		// whichever reflection returns first.
		PropertyInfo pi = mis[0] as PropertyInfo;
		if (pi != null) return pi.PropertyType;
		FieldInfo fi = mis[0] as FieldInfo;
		if (fi != null) return fi.FieldType;
		MethodInfo mi = mis[0] as MethodInfo;
		if (mi != null) return mi.ReturnType;
		return null;
		}

	/// <summary>Returns information about the specified non-public instance method</summary>
	public static MethodInfo Method_Info(object obj, string method_name)
		{ return obj.GetType().GetMethod(method_name, BindingFlags.NonPublic | BindingFlags.Instance); }

	/// <summary>Returns information about a field or property without any way of knowing
	/// in the caller whether the member is a field or a property</summary>
	public static MemberInfo Field_Or_Property_Info(object obj, string member_name)
		{
		// Unlike Field_Or_Property_Type, this also finds non-public members, so Set and Get can
		// reach private state.
		MemberInfo[] mis = obj.GetType().GetMember(member_name,
			MemberTypes.Property | MemberTypes.Field, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
		if (mis == null || mis.Length == 0) return null;
		return mis[0];
		}

	/// <summary>Returns information about a public field.</summary>
	public static System.Reflection.FieldInfo Field_Info(object obj, string member_name)
		{ return obj.GetType().GetField(member_name); }

	/// <summary>Returns information about a property</summary>
	///
	/// <remarks>Bad to expose .NET internals PropertyInfo, but there is no other way.</remarks>
	public static PropertyInfo Property_Info(object obj, string member_name)
		{ return obj.GetType().GetProperty(member_name); }

	/// <summary>Returns type for field or property</summary>
	public static Type Field_Or_Property_Type(object obj, string member_name)
		{
		// Properties win over fields; only public instance members are found here.
		PropertyInfo pi = Property_Info(obj, member_name);
		if (pi != null) return pi.PropertyType;

		FieldInfo fi = Field_Info(obj, member_name);
		if (fi != null) return fi.FieldType;

		return null;
		}

	/// <summary>Sets field or property.</summary>
	///
	/// <example><code>
	/// class Thing { public int Number; public int Square { get { return Number*Number; } } }
	/// Thing thing = new Thing(); Set(thing, "Number", 4); thing.Square // yields 16
	/// </code>
	/// <para>See also Get()</para>
	/// </example>
	public static void Set(object obj, string member_name, object value)
		{
		MemberInfo mi = Field_Or_Property_Info(obj, member_name);
		if (mi == null) throw new TIException("{} does not have a member named '{}'", obj.GetType(), member_name);

		PropertyInfo pi = mi as PropertyInfo;
		// SetValue throws if the value's type does not match, and does no conversion itself.
		if (pi != null) { pi.SetValue(obj, value, null); return; }
		FieldInfo fi = mi as FieldInfo;
		if (fi != null) { fi.SetValue(obj, value); return; }
		throw new Exception("fatal error in Set_Field_Or_Property");
		}

	/// <summary>Returns the value of the given field or property.</summary>
	public static object Get(object obj, string member_name)
		{
		MemberInfo mi = Field_Or_Property_Info(obj, member_name);
		if (mi == null) throw new TIException("{} does not have a member named '{}'", obj.GetType(), member_name);

		PropertyInfo pi = mi as PropertyInfo;
		if (pi != null) return pi.GetValue(obj, null);
		FieldInfo fi = mi as FieldInfo;
		if (fi != null) return fi.GetValue(obj);
		throw new Exception("fatal error in Set_Field_Or_Property");
		}

	/// <summary>Get generic version of get</summary>
	public static T Get<T>(object instance, string member_name)
		{ return (T) Get(instance, member_name); }

	/// <summary>Invoke a method in an object</summary>
	public static object Invoke_Method(object obj, string method_name, params object[] args)
		{
		MethodInfo mi = Method_Info(obj, method_name);
		if (mi == null) throw new TIException("{} does not have a method named '{}'", obj.GetType(), method_name);
		return mi.Invoke(obj, args);
		}

	/// <summary>Returns the list of members in an enum type</summary>
	public static TIList<System.Reflection.MemberInfo> Enum_Members(Type enum_type)
		{
		TIList<System.Reflection.MemberInfo> members = new TIList<System.Reflection.MemberInfo>();
		foreach (MemberInfo mi in enum_type.GetMembers())
			{
			// Skips the inherited members and the compiler-generated backing field "value__",
			// leaving only the named constants.
			if (mi.MemberType == MemberTypes.Field && mi.DeclaringType == enum_type && mi.Name != "value__")
				members.Add(mi);
			}
		return members;
		}

	/// <summary>Creates a debug string with the fields and properties of an object
	/// neatly, with no indent. An empty string results in a blank line in the output</summary>
	///
	/// <example><code>
	/// object foo = thingamundy.output_object;
	/// Console.WriteLine(Debug_Fields_And_Properties(foo, "Duration", "Receiver", ""));
	///	// prints out something like
	///	//  Duration: 00:01:03
	///	//  Receiver: Encoding.Tone
	///	//
	/// </code></example>
	public static string Debug_Fields_And_Properties(string indent, object o, params string[] field_or_property_names)
		{
		TIStringBuilder sb = new TIStringBuilder();
		int max_size = 0;
		// Labels are padded to the longest name plus one, so the colons line up; the indent
		// argument is not applied.
		foreach (string field in field_or_property_names) if (field.Length > max_size) max_size = field.Length;
		foreach (string field in field_or_property_names)
			if (string.IsNullOrEmpty(field)) sb.AppendLine();
			else sb.AppendLine(field.PadLeft(max_size+1) + ": " + Get(o, field));
		return sb.ToString();
		}

	public static string Debug_Fields_And_Properties(object o, params string[] field_or_property_names)
		{ return Debug_Fields_And_Properties("", o, field_or_property_names); }

	/// <summary>Generate field, without empty or null fields.</summary>
	///
	/// This makes pretty output, anyway
	private static string Gen_Field(object Obj)
		{
		string ret = null;
		if (Obj == null) return "<null>";
		ret = Obj.ToString();
		if (ret == "") ret = "<empty>";
		return ret;
		}

	private static string Gen_Key(byte[] Key)
		{
		if (Key == null) return "<null>";
		// Any non-null array is formatted, including an empty token from an unsigned assembly.
		StrongNamePublicKeyBlob SNPKB = new StrongNamePublicKeyBlob(Key);
		return SNPKB.ToString();
		}
	}

/// <summary>Item to place in a list and an indexing string</summary>
///
/// <remarks>A member of 'SortItemList'</remarks>
public class SortItem : IComparable<SortItem>
	{
	public Object Item;
	public string String;

	public int CompareTo(SortItem other)
		{ return String.CompareTo(other.String); }
	}

/// <summary>A list  that sorts on an item's string using the item's ToString (if unipecified) or using the string specified at add time.</summary>
///
/// <remarks>Elements are Objects.
/// It is assumed that the items in the list have a ToString that descirbes them in a
/// uniq way (if you don't supply the sort text manually)</remarks>
public class SortItemList : TIList<SortItem>
	{
	/// <summary><para>Adds an item to a list.</para>
	///
	/// <para>Routine assumes the item can be sorted using the item's ToString and adds to the list accordingly</para>
	/// </summary>
	public void Add(object item)
		{ Add(item, item.ToString()); }

	/// <summary><para>Add an item to a list with a little additional text to use for sorting the item</para>
	/// </summary>
	public void Add(object item, string sort_text)
		{
		SortItem di = new SortItem();
		di.Item = item;
		di.String = sort_text;
		base.Add(di);
		}

	/// <summary>Returns an array of the sorted items (items not considered sort items anymore) without manually sorting the list</summary>
	///
	/// This is different from List.ToArray in that SortItemList.Sorted() returns only the elements, not the sort elements.
	public object[] Sorted()
		{
		// Sorts in place, so the list stays sorted after this call.
		this.Sort();
		object[] ret = new object[this.Count];
		for (int i=0; i<this.Count; i++) ret[i] = this[i].Item;
		return ret;
		}
	}

// ===========================================================================

/// <summary>A list  that sorts on an item's string using the item's ToString (if unipecified) or using the string specified at add time.</summary>
/// <remarks>Uses generics, so elements may be either of a specific type, or Objects.
/// It is assumed that the items in the list have a ToString that descirbes them in a
/// uniq way (if you don't supply the sort text manually)</remarks>
public class SortItemList<T> : TIList<SortItem>
	{
	/// <summary><para>Adds an item to a list.</para>
	///
	/// Found generics to be a bit of a pain, so I just punted things.
	/// <para>Routine assumes the item can be sorted using the item's ToString and adds to the list accordingly</para>
	/// </summary>
	public void Add(T item)
		{
		SortItem di = new SortItem();
		di.Item = item;
		di.String = item.ToString();
		this.Add(di);
		}

	/// <summary><para>Add an item to a list with a little additional text to use for sorting the item</para>
	///
	/// Found generics to be a bit of a pain, so I just punted things.
	/// </summary>
	public void Add(T item, string sort_text)
		{
		SortItem di = new SortItem();
		di.Item = item;
		di.String = sort_text;
		this.Add(di);
		}

	/// <summary>Returns an array of the sorted items (items not considered sort items anymore) without manually sorting the list</summary>
	///
	/// This is different from List.ToArray (which doesn't exist, here) in that SortItemList.Sorted() returns only the elements, not the sort elements.
	public T[] Sorted()
		{
		int i;
		T[] ret = new T[this.Count];

		this.Sort();
		// The cast throws if a SortItem holding another type was added through the base list.
		for (i=0; i<this.Count; i++) ret[i] = (T) this[i].Item;

		return ret;
		}
	}
}
