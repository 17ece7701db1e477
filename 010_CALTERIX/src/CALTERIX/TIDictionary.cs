/*
 * Extends Dictionary with helpers for setting one value under several keys, lookups that fall back
 * to a default, reverse lookups from value to key, and copies of the whole map or of its keys and
 * values. Through IXmlSerializable it writes each entry as an item element holding a key element
 * and a value element, and reads that same layout back. Clone builds an instance of the runtime
 * type, copies each entry through TIUtils.Clone with separate modes for keys and values, and then
 * calls the virtual After_Clone so subclasses can finish the copy.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace CALTERIX
{
public class TIDictionary<TKey,TValue> : Dictionary<TKey,TValue>, IXmlSerializable
{
public void Add (TValue value, params TKey[] keys)
{
    // The indexer overwrites, so keys already present take the new value, and passing no keys does
    // nothing.
    foreach (TKey key in  keys)  this [key] = value;
}

public TValue Value_Or_Default (TKey key)
{
    // A missing key gives default(TValue), which cannot be told apart from a stored default value;
    // Value_Or lets the caller pick the fallback.
    if (this.ContainsKey(key))  return this[key];
    return default(TValue);
}

public TValue Value_Or (TKey key, TValue fallback)
{
    if (this.ContainsKey(key))  return this[key];
    return fallback;
}

//###############################################################################
//###############################################################################
//###############################################################################
// Get a shallow clone of the dictionary
//###############################################################################
//###############################################################################
//###############################################################################
public new TIDictionary<TKey,TValue>    Copy ()
{
    if (this == null)  return null;
    // The copy is built with the default key comparer, whatever comparer this instance uses.
    TIDictionary<TKey,TValue> clone = new TIDictionary<TKey,TValue> ();
    foreach (TKey key in  this.Keys)  clone[key] = this[key];
    return clone;
}

//###############################################################################
//###############################################################################
//###############################################################################
// Useful for iteratively removing keys while enumerating
//###############################################################################
//###############################################################################
//###############################################################################
public TKey[]  Clone_Keys ()
{
    // The array is a snapshot, so keys can be removed from the dictionary while looping over it;
    // looping over Keys itself would throw InvalidOperationException once the dictionary changes.
    TKey[] clone = new TKey[this.Keys.Count];
    this.Keys.CopyTo (clone, 0);
    return clone;
}

//###############################################################################
//###############################################################################
//###############################################################################
// Useful for iteratively clearing values while enumerating
//###############################################################################
//###############################################################################
//###############################################################################
public TValue[]  Clone_Values ()
{
    TValue[] clone = new TValue[this.Values.Count];
    this.Values.CopyTo (clone, 0);
    return clone;
}

//###############################################################################
//###############################################################################
//###############################################################################
// IXmlSerializable implementation
//###############################################################################
//###############################################################################
//###############################################################################
public XmlSchema GetSchema () {  return null;  }

public void ReadXml (XmlReader reader)
{
    // Expects the wrapper element to hold items shaped as
    // <item><key>…</key><value>…</value></item>, each key and value written by its own
    // XmlSerializer.
    XmlSerializer keyserializer = new XmlSerializer(typeof(TKey));
    XmlSerializer valueserializer = new XmlSerializer(typeof(TValue));

    bool wasEmpty = reader.IsEmptyElement;
    reader.Read ();
    // An empty wrapper such as <dict/> has no end tag, so after stepping past it the method
    // returns before the loop would look for one.
    if (wasEmpty)  return;

    while (reader.NodeType != XmlNodeType.EndElement) {
	reader.ReadStartElement ("item");

	reader.ReadStartElement ("key");
	TKey key = (TKey) keyserializer.Deserialize (reader);
	reader.ReadEndElement ();

	reader.ReadStartElement ("value");
	TValue value = (TValue) valueserializer.Deserialize (reader);
	reader.ReadEndElement ();

	// This is Dictionary.Add, which throws ArgumentException on a duplicate key; entries already
	// in the dictionary are kept, not cleared.
	this.Add (key, value);
	reader.ReadEndElement ();
	// Skipping whitespace here leaves the reader on the next item or on the wrapper's end tag,
	// which the loop condition checks.
	reader.MoveToContent ();
    }
    // Consumes the wrapper's closing tag so the reader is left after this dictionary's element.
    reader.ReadEndElement ();
}

public void WriteXml (XmlWriter writer)
{
    XmlSerializer keyserializer = new XmlSerializer(typeof(TKey));
    XmlSerializer valueserializer = new XmlSerializer(typeof(TValue));

    // Only the items are written; the surrounding element is written by the XmlSerializer that
    // calls this method.
    foreach (TKey key in  this.Keys) {
	writer.WriteStartElement ("item");

	writer.WriteStartElement ("key") ;
	keyserializer.Serialize (writer, key);
	writer.WriteEndElement ();

	writer.WriteStartElement ("value");
	TValue value = this[key];
	valueserializer.Serialize (writer, value);
	writer.WriteEndElement ();

	writer.WriteEndElement ();
    }
    writer.Flush ();
}

public IEnumerable<TKey>  Find (params TValue[] values)
{
    // A TIDictionary used as a set, so a key matched by more than one of the values is returned
    // once.
    TIDictionary<TKey,bool> res = new TIDictionary<TKey,bool> ();
    foreach (KeyValuePair<TKey,TValue> kv in  this) {
	foreach (TValue value in  values) {
	    // Calls Equals on each searched value, with the stored value as argument.
	    if (value.Equals(kv.Value)) {
		res[kv.Key] = true;
	    }
	}
    }
    return res.Keys;
}

public TKey Find_First (TValue value)
{
    // Returns the first match in enumeration order; object.Equals lets null be searched for.
    foreach (KeyValuePair<TKey,TValue> kv in  this)
	if (object.Equals(kv.Value, value))
	    return kv.Key;
    // Throws when no entry holds the value.
    throw new TIException ("value {} not found in the dictionary");
}

public void  Set_Keys (TValue value, params TKey[] keys)
{
    // Has the same effect as Add(value, keys).
    foreach (TKey key in  keys)
	this[key] = value;
}

public IDictionary<TKey,TValue>  Clone (CloneMode key_clone_mode, CloneMode value_clone_mode)
{
    // Creating the runtime type, with non-public constructors allowed, gives subclasses a clone of
    // their own type; the type needs a parameterless constructor.
    IDictionary<TKey,TValue> clone = (IDictionary<TKey,TValue>) Activator.CreateInstance (this.GetType (), true);
    foreach (KeyValuePair<TKey,TValue> kv in  this) {
	TKey key = TIUtils.Clone<TKey> (key_clone_mode, kv.Key);
	TValue value = TIUtils.Clone<TValue> (value_clone_mode, kv.Value);
	clone[key] = value;
    }
    // Runs after every entry is copied, so an override sees the filled clone.
    After_Clone (key_clone_mode, value_clone_mode, clone);
    return clone;
}

/// <summary>
/// Does nothing here; subclasses override it to copy state beyond the entries.
/// </summary>
protected virtual void After_Clone (CloneMode key_clone_mode, CloneMode value_clone_mode, IDictionary<TKey,TValue> clone)
{
}

}
}
