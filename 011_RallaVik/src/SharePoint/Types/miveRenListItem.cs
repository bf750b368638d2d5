/*
 * Builds list items from row XML, element attributes, serialized items or plain dictionaries, and
 * reads values back out of one case-insensitive dictionary that all properties share. Stored
 * values may carry a leading "id;#" prefix. The named properties strip it with RemoveId using the
 * item's own id, while GetFieldValue drops everything up to the first ";#" through
 * CleanFieldValue. SerializableDictionary supplies that dictionary's string comparer and an
 * item/key/value XML form for XmlSerializer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// Wraps one list item as a case-insensitive map of field names to raw values, keyed with the
    /// "ows_" prefix the server uses on row attributes. Its data contract is Values alone; the
    /// setters that throw exist only so other serializers see read/write properties.
    /// </summary>
    [DataContract]
    public class miveRenListItem : ISPListItem
    {
        #region Private Members

        /// <summary>
        /// Created through SerializableDictionary's default constructor, so keys ignore case.
        /// DataContractSerializer runs no constructors or initializers, so a deserialized item gets
        /// its dictionary only from the Values member.
        /// </summary>
        private SerializableDictionary<string, string> _values = new SerializableDictionary<string, string>();

        private const string CheckedOutFieldName = "ows_CheckoutUser";

        #endregion

        #region Constructors

        public miveRenListItem() {}

        public miveRenListItem(SerializableDictionary<string, string> values)
        {
            foreach (var item in values)
            {
                // Keys are normalized: "Title" becomes "ows_Title", "_Level" becomes "ows_Level",
                // and "ows_Title" is kept as it is.
                var newKey = item.Key;
                // check for required ows_ prefix in key to ensure value is found properly
                if (!newKey.StartsWith("ows_"))
                    newKey = newKey.StartsWith("_")
                        ? "ows" + newKey
                        : "ows_" + newKey;

                // When two source keys map to one stored key, for example "Title" and "ows_Title",
                // the first one enumerated wins.
                if (!_values.ContainsKey(newKey))
                    _values.Add(newKey, item.Value);
            }
        }

        public miveRenListItem(XmlNode n)
        {
            // Non-element nodes have no attribute collection and give an empty item.
            if (n.Attributes == null) return;
            foreach (XmlAttribute attribute in n.Attributes)
            {
                // Attribute names are stored as given, so row attributes keep their own ows_
                // prefix; two names differing only in case make Add throw.
                _values.Add(attribute.Name, attribute.Value);
            }
        }

        public miveRenListItem(XElement n)
        {
            foreach (XAttribute attribute in n.Attributes())
            {
                // A namespaced attribute's XName text is "{namespace}local", and that whole text
                // becomes the key.
                _values.Add(attribute.Name.ToString(), attribute.Value);
            }
        }

        #endregion

        #region Properties

        public string PermissionMask => !_values.ContainsKey("ows_PermMask")
            ? string.Empty
            : _values["ows_PermMask"];

        public string Title
        {
            get
            {
                // With Id "5", a stored "5;#Report" reads as "Report"; a missing title reads as
                // empty text.
                return !_values.ContainsKey("ows_Title") ? string.Empty : RemoveId(_values["ows_Title"], this.Id);
            }
            set
            {
                throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization.");
            }
        }

        public string URL
        {
            get
            {
                // This key has no ows_ prefix; the comparer makes "URL" and "url" the same key.
                return !_values.ContainsKey("url") ? string.Empty : _values["url"];
            }
            set
            {
                throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization.");
            }
        }

        public string FileName
        {
            get
            {
                // FileLeafRef is preferred over LinkFilename, and with neither the result is
                // empty, whereas the FileLeafRef property throws.
                if (_values.ContainsKey("ows_FileLeafRef"))
                    return RemoveId(_values["ows_FileLeafRef"], Id);

                return !_values.ContainsKey("ows_LinkFilename") ? "" : RemoveId(_values["ows_LinkFilename"], Id);
            }
            set
            {
                throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization.");
            }
        }

        public string Id
        {
            // An empty id makes RemoveId return its input, so Id is the raw ows_ID text. The
            // indexer throws KeyNotFoundException when ows_ID is absent, and getters that pass Id
            // throw the same way even when their own field exists.
            get { return RemoveId(_values["ows_ID"], string.Empty); }
            set
            {
                throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization.");
            }
        }

        public string UniqueID
        {
            get
            {
                // Braces are removed after the id prefix: "7;#{AB12}" with Id "7" gives "AB12".
                return RemoveId(this.Values["ows_UniqueId"], this.Id).Replace("{", "").Replace("}", "");
            }
            set
            {
                throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization.");
            }
        }

        public string FileLeafRef
        {
            get { return RemoveId(this.Values["ows_FileLeafRef"], this.Id); }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string FileRef
        {
            get {
                // Returns null, not empty text, when the field is absent.
                if (this.Values.ContainsKey("ows_FileRef") == false)
                    return null;
                return RemoveId(this.Values["ows_FileRef"], this.Id);
            }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string EncodedAbsUrl
        {
            get { return RemoveId(_values["ows_EncodedAbsUrl"], this.Id); }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string RootServerURL
        {
            // Read without a prefix and without a presence check, so it throws when the entry is
            // absent.
            get { return this.Values["RootServerURL"]; }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string ContentType
        {
            get
            {
                // Null when absent, which callers can tell apart from an empty stored value.
                return _values.ContainsKey("ows_ContentType")
                    ? RemoveId(_values["ows_ContentType"], Id)
                    : null;
            }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string ContentTypeId
        {
            get
            {
                return _values.ContainsKey("ows_ContentTypeId")
                    ? RemoveId(_values["ows_ContentTypeId"], Id)
                    : null;
            }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public string Guid
        {
            get
            {
                return RemoveId(_values["ows_GUID"], Id);
            }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        string ISPListItem.GUID => this.Guid;

        public string Modified
        {
            get { return _values["ows_Modified"]; }
            set { throw new NotImplementedException("This is a read-only property and it's value is set in constructor. The Set method only exists to allow serialization."); }
        }

        public bool IsCheckedOut()
        {
            // GetFieldValue cleans the value and returns empty text for a missing field, so only a
            // non-blank user after the first ";#" counts as checked out.
            return !string.IsNullOrWhiteSpace(GetFieldValue(CheckedOutFieldName));
        }

        public bool FieldExists(string internalName)
        {
            // Scans every entry with its own case-insensitive comparison, so the answer holds even
            // when Values was replaced by a dictionary with another comparer.
            return Values.Any(property => string.Equals(property.Key, internalName, StringComparison.CurrentCultureIgnoreCase));
        }

        public string GetFieldValue(string internalName)
        {
            // The name must include the stored prefix, e.g. "ows_Title"; the first matching entry
            // is cleaned and returned, and a missing field gives empty text.
            foreach (var property in Values)
                if (property.Key.Equals(internalName, StringComparison.CurrentCultureIgnoreCase))
                    return CleanFieldValue(property.Value);

            return string.Empty;
        }

        /// <summary>
        /// The setter swaps in the caller's dictionary itself, keeping its comparer, and every
        /// property then reads from it.
        /// </summary>
        [DataMember]
        public SerializableDictionary<string, string> Values
        {
            get
            {
                return _values;
            }
            set { _values = value; }
        }

        IDictionary<string, string> ISPListItem.Values => Values;

        #endregion

        #region Methods

        /// <summary>
        /// Dispatches on the root tag in the outer XML. A serialized miveRenListItem goes through
        /// DataContractSerializer, an SPFileItem is read from child elements or from a fields node,
        /// and any other node takes its attributes. Error and notfound nodes, and any exception,
        /// all return null, and the exception is also logged.
        /// </summary>
        public static miveRenListItem CreateFromXML(XmlNode n)
        {
            try
            {
                if (n.OuterXml.StartsWith("<miveRenListItem"))
                {
                    var ser = new DataContractSerializer(typeof(miveRenListItem));

                    var sr = new StringReader(n.OuterXml);
                    var r = XmlReader.Create(sr);

                    // Expects the DataContract form written for this type; anything else throws
                    // and is caught below.
                    return (miveRenListItem)ser.ReadObject(r);
                }
                if (n.OuterXml.StartsWith("<SPFileItem"))
                {
                    var values = new SerializableDictionary<string, string>();
                    // ".//fields" searches this node only, so a fields element elsewhere in the
                    // same document does not switch this path.
                    if (n.SelectSingleNode(".//fields") == null)
                    {
                        foreach (var node in n.ChildNodes)
                        {
                            var childNode = (XmlNode)node;
                            // Names compare lowercased, so "Fields" or "VALUES" children are
                            // skipped too; each remaining child becomes a key holding its inner
                            // text.
                            if (childNode.Name.ToLowerInvariant() != "fields" && childNode.Name.ToLowerInvariant() != "fieldnamemappings" && childNode.Name.ToLowerInvariant() != "values")
                            {
                                // A repeated child name, with case ignored, makes Add throw, and
                                // the whole call then returns null.
                                values.Add(childNode.Name, childNode.InnerText);

                                // if contains checked out user, also add key "CheckoutUser" in order to parse properly
                                if (childNode.Name == "CheckedOutUser")
                                {
                                    // Stored under a second name so that, once the constructor
                                    // adds ows_, it becomes the key IsCheckedOut reads.
                                    values.Add("CheckoutUser", childNode.InnerText);
                                }
                            }
                        }

                        return new miveRenListItem(values);
                    }

                    // Here the attributes of the fields element are taken as they are, without
                    // prefixing.
                    return new miveRenListItem(n.SelectSingleNode(".//fields"));
                }

                return n.OuterXml.StartsWith("<error") || n.OuterXml.StartsWith("<notfound") ? null : new miveRenListItem(n);

            }
            catch (Exception ex)
            {
                Logger.WriteError($"{ex}");
                return null;
            }
        }

        /// <summary>
        /// Creates a miveRenListItem object from an IDictionary.
        /// </summary>
        /// <param name="values">The source IDictionary</param>
        /// <returns>An miveRenListItem object with all the values in the dictionary.</returns>
        public static miveRenListItem CreateFromLiteValues(IDictionary<string, string> values)
        {
            if (values == null) return null;

            var retVal = new miveRenListItem();

            // Every key gets "ows_" unconditionally, so "Title" becomes "ows_Title" but
            // "ows_Title" becomes "ows_ows_Title"; when two keys collide, the first one wins.
            foreach (var keyValuePair in values)
                if (!retVal._values.ContainsKey("ows_" + keyValuePair.Key))
                    retVal._values.Add("ows_" + keyValuePair.Key, keyValuePair.Value);

            return retVal;
        }

        /// <summary>
        /// Creates a clone (deep copy) of the miveRenListItem object.
        /// </summary>
        /// <returns>An exact copy of the miveRenListItem object</returns>
        public miveRenListItem Clone()
        {
            // Keys and string values go into a new dictionary with the default case-insensitive
            // comparer, so later changes to either item do not reach the other.
            var clone = new miveRenListItem { _values = new SerializableDictionary<string, string>() };
            foreach (var property in _values)
                clone._values.Add(property.Key, property.Value);

            return clone;
        }

        /// <summary>
        /// Removes the id from a string
        /// </summary>
        public static string RemoveId(string originalValue, string id)
        {
            // Only a leading "<id>;#" is removed: with id "5", "5;#Report" gives "Report",
            // "6;#Report" and "Report" stay unchanged, and "5;#A;#B" gives "A;#B". A null value
            // throws.
            if (!originalValue.Contains(";#")) return originalValue;
            if (!string.IsNullOrWhiteSpace(id) && originalValue.StartsWith(id + ";#"))
                originalValue = originalValue.Substring((id + ";#").Length);

            return originalValue;
        }

        /// <summary>
        /// Drops everything up to and including the first ";#". For "float;#12.500000" the result
        /// is "12.5", and for "float;#3.000" it is "3". A value without a dot, such as
        /// "float;#10", keeps its zeros.
        /// </summary>
        private static string CleanFieldValue(string value)
        {
            if (value.StartsWith("float;#"))
            {
                var index = value.IndexOf(";#", StringComparison.OrdinalIgnoreCase) + 2;
                value = value.Substring(index, value.Length - index);
                if (value.Contains("."))
                    value = value.TrimEnd('0').TrimEnd('.');
            }
            else if (value.Contains(";#"))
            {
                // Other values keep only the text after the first delimiter: "3;#Alpha" gives
                // "Alpha", and "1;#A;#2;#B" gives "A;#2;#B".
                var index = value.IndexOf(";#", StringComparison.OrdinalIgnoreCase) + 2;
                value = value.Substring(index, value.Length - index);
            }
            return value;
        }

        #endregion

        /// <summary>
        /// Blank keys or values are ignored. The key is used as given, without adding ows_: a
        /// missing key is added, a blank existing value is replaced, and a non-blank one is kept.
        /// </summary>
        public void EnsureNonEmptyValue(string key, string value)
        {
            if (string.IsNullOrWhiteSpace(key)) return;
            if (string.IsNullOrWhiteSpace(value)) return;

            // add value for key if it doesn't exist
            if (!Values.ContainsKey(key))
                Values.Add(key, value);

            // update value for key if it's empty
            if (string.IsNullOrWhiteSpace(Values[key]))
                Values[key] = value;
        }
    }

    /// <summary>
    /// XmlSerializer writes and reads this type under a dictionary root through the
    /// IXmlSerializable methods below.
    /// </summary>
    [Serializable]
    [XmlRoot("dictionary")]
    public class SerializableDictionary<TKey, TValue>
        : Dictionary<TKey, TValue>, IXmlSerializable
    {
        #region Constructors

        /// <summary>
        /// The StringComparer cast succeeds only when TKey is string; any other key type throws
        /// InvalidCastException on construction.
        /// </summary>
        public SerializableDictionary() : base((IEqualityComparer<TKey>)(object)StringComparer.CurrentCultureIgnoreCase) { }

        /// <summary>
        /// Entries are copied under the case-insensitive comparer, so source keys that differ only
        /// in case throw ArgumentException.
        /// </summary>
        public SerializableDictionary(Dictionary<TKey, TValue> dictionary) : base(dictionary, (IEqualityComparer<TKey>)(object)StringComparer.CurrentCultureIgnoreCase)
        {
        }

        #endregion

        #region IXmlSerializable Members
        
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reads the shape that WriteXml produces: each item holds a key element and a value
        /// element, each wrapping the XmlSerializer output for its type. A repeated key keeps its
        /// first value.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            var keySerializer = new XmlSerializer(typeof(TKey));
            var valueSerializer = new XmlSerializer(typeof(TValue));

            var wasEmpty = reader.IsEmptyElement;
            reader.Read();
            // An empty wrapper element was consumed by the Read above and has no end tag, so
            // reading stops here.
            if (wasEmpty)
            {
                return;
            }
            while (reader.NodeType != XmlNodeType.EndElement)
            {
                reader.ReadStartElement("item");
                reader.ReadStartElement("key");
                var key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();

                reader.ReadStartElement("value");
                var value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();

                if (!ContainsKey(key))
                    Add(key, value);
                reader.ReadEndElement();
                // Skips whitespace so the loop test sees either the next item or the wrapper's end
                // tag.
                reader.MoveToContent();
            }
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            var keySerializer = new XmlSerializer(typeof(TKey));
            var valueSerializer = new XmlSerializer(typeof(TValue));
            // Each key becomes an item element holding a key element and a value element; the
            // wrapper element itself is written by the caller.
            foreach (TKey key in Keys.ToList())
            {
                writer.WriteStartElement("item");

                writer.WriteStartElement("key");
                keySerializer.Serialize(writer, key);
                writer.WriteEndElement();
                
                writer.WriteStartElement("value");
                if (ContainsKey(key))
                {
                    var value = this[key];
                    valueSerializer.Serialize(writer, value);
                }
                writer.WriteEndElement();

                writer.WriteEndElement();
            }
        }
        #endregion
    }
}
