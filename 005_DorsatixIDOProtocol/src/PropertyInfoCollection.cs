using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for PropertyInfoCollection.
	/// </summary>
	[MGPreGenSerializer]
	public class PropertyInfoCollection : List<PropertyInfo>, IXmlSerializable
	{
		private string primaryBaseTable = string.Empty;
		private string primaryBaseTableAlias = string.Empty;

		/// <summary>
		/// Ctor
		/// </summary>
		public PropertyInfoCollection()
		{
		}

		public string PrimaryBaseTable
		{
			get { return this.primaryBaseTable; }
			set { this.primaryBaseTable = value; }
		}

		public string PrimaryBaseTableAlias
		{
			get { return this.primaryBaseTableAlias; }
			set { this.primaryBaseTableAlias = value; }
		}

		/// <summary>
		/// Accesses a PropertyInfo object for the property at the specified name
		/// </summary>
		public PropertyInfo this[string propertyName]
		{
			get
			{
				// This resolves to the string overload below, a linear search by Name that returns
				// the first match, so duplicate names shadow later entries.
				int index = this.IndexOf(propertyName);
				if (index == -1)
				{
					throw new ArgumentOutOfRangeException("propertyName", propertyName, "PropertyInfo[ string propertyName ]");
				}
				return base[index];
			}
			set
			{
				int index = this.IndexOf(propertyName);
				if (index == -1)
				{
					throw new ArgumentOutOfRangeException("propertyName", propertyName, "PropertyInfo[ string propertyName ]");
				}
				base[index] = value;
			}
		}

		/// <summary>
		/// Searchs for the specified PropertyInfo name and returns a value if it is part of the collection 
		/// or not.
		/// </summary>
		/// <param name="propertyName"></param>
		/// <returns>true is property name is found i collection, false if it is not found</returns>
		public bool Contains(string propertyName)
		{
			return !(this.IndexOf(propertyName) == -1);
		}

		/// <summary>
		/// Searchs for the specified PropertyInfo name and returns the zero-based index of 
		/// the first occurrence within the entire PropertyInfoCollection. If no name is found -1 is reutrned.
		/// </summary>
		/// <param name="propertyName">The PropertyInfo name to search for</param>
		/// <returns>>The zero-based index of the first occurrence of name if found in the
		/// PropertyInfoCollection. Otherwise -1 is returned.
		/// </returns>
		public int IndexOf(string propertyName)
		{
			int returnIndex = -1;
			for (int index = 0; index < this.Count; index++)
			{
				// Name comparison is ordinal and case-sensitive.
				if (this[index].Name == propertyName)
				{
					returnIndex = index;
					break;
				}
			}
			return returnIndex;
		}

		#region IXmlSerializable Members

		/// <summary>
		/// Serializes the object in XML format.
		/// </summary>
		/// <param name="writer"></param>
		public void WriteXml(XmlWriter writer)
		{
			// Attributes must be written before WriteRaw emits child content.
			writer.WriteAttributeString("PrimaryBaseTable", this.primaryBaseTable);
			writer.WriteAttributeString("PrimaryBaseTableAlias", this.primaryBaseTableAlias);
			foreach (PropertyInfo propertyInfo in this)
			{
				// WriteRaw inserts each property's XML unchecked, so ToXml must produce
				// well-formed Property elements.
				writer.WriteRaw(propertyInfo.ToXml());
			}
		}

		/// <summary>
		/// Returns an XML schema.
		/// </summary>
		public XmlSchema GetSchema()
		{
			return null;
		}

		/// <summary>
		/// Deserializes an object from XML format.
		/// </summary>
		/// <param name="reader"></param>
		public void ReadXml(XmlReader reader)
		{
			string attrValue = reader.GetAttribute("PrimaryBaseTable");
			if (attrValue != null)
			{
				this.primaryBaseTable = attrValue;
			}
			attrValue = reader.GetAttribute("PrimaryBaseTableAlias");
			if (attrValue != null)
			{
				this.primaryBaseTableAlias = attrValue;
			}
			// ReadInnerXml also moves the reader past this element, so the attributes must be read
			// first.
			string innerXml = reader.ReadInnerXml();
			if (innerXml != null && innerXml != string.Empty)
			{
				XmlDocument doc = new XmlDocument();
				// The inner XML can hold several sibling Property elements, so it is wrapped in a
				// single root before being queried.
				doc.LoadXml("<shell/>");
				doc.DocumentElement.InnerXml = innerXml;
				// Only direct Property children are loaded; other elements are ignored.
				XmlNodeList propertyNodes = doc.SelectNodes("/shell/Property");
				foreach (XmlElement propertyElement in propertyNodes)
				{
					this.Add(PropertyInfo.FromXml(propertyElement.OuterXml));
				}
			}
		}
		#endregion
	}
}
