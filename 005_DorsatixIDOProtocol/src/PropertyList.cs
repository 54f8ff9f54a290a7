using System;
using System.Diagnostics;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Text;
using System.Collections.Generic;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for PropertyList.
	/// </summary>
	[MGPreGenSerializer]
	public class PropertyList : XmlSerializableObject
	{
		List<string> propertyList = new List<string>();

		/// <summary>
		/// Ctor
		/// </summary>
		public PropertyList()
		{
		}

		/// <summary>
		/// Ctor that accepts a comma-delimited string containing properties to add to the collection
		/// </summary>
		/// <param name="propertyList">Properties to add to the collection</param>
		public PropertyList(string propertyList)
		{
			this.SetProperties(propertyList);
		}

		/// <summary>
		/// Initializes an instance of PropertyList with the names of another PropertyList.
		/// </summary>
		/// <param name="propertyList">The PropertyList whose names are copied.</param>
		public PropertyList(PropertyList propertyList)
		{
			this.propertyList.AddRange(propertyList.propertyList);
		}
	
		/// <summary>
		/// Initializes an instance of PropertyList and adds the specified property names to the list.
		/// </summary>
		/// <param name="propertyList">An array of property names to add to the list.</param>
		public PropertyList(string[] propertyList)
		{
			this.SetProperties(propertyList);
		}

		/// <summary>
		/// Removes all names in the PropertyList collection.
		/// </summary>
		public void Clear()
		{
			this.propertyList.Clear();
		}

		/// <summary>
		/// Replaces all named properties in the list with the names specified by the string array.
		/// </summary>
		/// <param name="propArray">An array containing the new names that make up the propety list.</param>
		public void SetProperties(string[] propArray)
		{
			// Only entries that contain a space are trimmed; tabs or other whitespace are kept
			// unless a space is also present. For example, "A, B" splits into "A" and " B", and
			// trimming gives "B".
			for (int i=0; i<propArray.Length; i++)
			{
				// A null element in the array would throw here before the list is touched.
				if(propArray[i].IndexOf(" ") != -1)
				{
					propArray[i] = propArray[i].Trim();
				}
			}
			// The caller's array is modified in place by the trim above and then copied; the old
			// contents are discarded.
			this.propertyList.Clear();
			this.propertyList.AddRange(propArray);
		}

		/// <summary>
		/// Delimits the specified property names and calls ProperyList.SetProperties( string[] propArray )
		/// </summary>
		/// <param name="propertyList">Comma-delimited property names.</param>
		public void SetProperties(string propertyList)
		{
			// An empty string splits into one empty name, so Count becomes 1, not 0.
			this.SetProperties(propertyList.Split(','));
		}

		/// <summary>
		/// Gets the number of names in the PropertyList collection.
		/// </summary>
		public int Count
		{
			get
			{
				return this.propertyList.Count;
			}
		}

		/// <summary>
		/// Replaces a name in the PropertyList with another specified name.
		/// </summary>
		[XmlIgnore]
		public string this [ int index ]
		{
			get
			{
				// Only the upper bound is checked; a negative index is left to List<T>, which also
				// throws ArgumentOutOfRangeException.
				if (index >= this.propertyList.Count)
				{
					Trace.WriteLine("PropertyList class indexer(get): index out of range", "Exception");
					throw new ArgumentOutOfRangeException();
				}
				else
				{
					return this.propertyList[index];
				}
			}
			set
			{
				if (index >= this.propertyList.Count)
				{		
					Trace.WriteLine("PropertyList class indexer(set): Index out of range", "Exception");
					throw new ArgumentOutOfRangeException();
				}
				else
				{
					this.propertyList[index] = value;
				}
			}
		}

		/// <summary>
		/// Adds a name to the end of the PropertyList.
		/// </summary>
		/// <param name="propertyName">string containing the property name to add to the PropertyList collection</param>
		public void Add(string propertyName)
		{
			this.propertyList.Add(propertyName);
		}

		/// <summary>
		/// Returns the index at which the specfied property name resides.  If the name is 
		/// not found a -1 is returned.
		/// </summary>
		/// <param name="propertyName">The name used to search the list</param>
		/// <returns> Index at which the specified property name resides, -1 if the
		/// name is not found
		/// </returns>
		public int IndexOf(string propertyName)
		{
			return this.propertyList.IndexOf(propertyName);
		}

		/// <summary>
		/// Returns the list as an array of strings.
		/// </summary>
		public string[] GetArray()
		{
			string[] returnArray = new string[this.propertyList.Count];
			this.propertyList.CopyTo(returnArray);
			return returnArray;
		}

		/// <summary>
		/// Overrides the inherited ToString() with one that returns the propert names currently
		/// in the collection, delimited by commas.
		/// </summary>
		public override string ToString()
		{
			// The delimiter starts empty and becomes "," after the first item, so "A,B,C" has no
			// leading or trailing comma.
			StringBuilder returnString = new StringBuilder();
			string delimiter = string.Empty;
			for (int i=0; i<this.Count; i++)
			{
				returnString.Append(delimiter);
				returnString.Append(this[i]);
				if (string.IsNullOrEmpty(delimiter))
				{
					delimiter = ",";
				}
			}
			return returnString.ToString();
		}

		#region Serialization Members
		/// <summary>
		/// Makes the List available to the XML serializer.
		/// </summary>
		[XmlIgnore]
		public List<string> List
		{
			get
			{
				return this.propertyList;
			}
		}

		/// <summary>
		/// PropertyList serializer.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] XmlPropertyList 
		{
			get
			{
				// Each name becomes an empty element whose tag is the property name, so names must
				// be valid XML element names or CreateElement throws.
				XmlDocument elementFactory = new XmlDocument();
				XmlElement[] elements = new XmlElement[this.Count];
				for (int i = 0; i < this.Count; i++)
				{
					elements[i] = elementFactory.CreateElement(this[i]);
				}
				return elements;
			}
			set
			{
				// Deserialization replaces the list; a null array leaves it empty.
				this.Clear();
				if ( value != null )
				{
					for ( int i = 0; i < value.Length; i++ )
					{
						this.Add( value[i].Name );
					}
				}
			}
		}
		#endregion // Serialization Members

		#region Deserialize Methods
		/// <summary>
		/// Deserializes an PropertyList from an XML string.
		/// </summary>
		/// <param name="xml">the serialized string to deserialize</param>
		/// <returns>Returns a deserialized PropertyList</returns>
		public static PropertyList FromXml( string xml )
		{
			return XmlSerializableObject.FromXml( typeof( PropertyList ), xml ) as PropertyList;
		}
		#endregion // Deserialize Methods
		
		/// <summary>
		/// Implementation for PropertyList class
		/// </summary>
		protected override void HandleBinarySerialization(BinarySerializer serializer)
		{
			// The count is written before the names so that reading knows how many strings follow;
			// reading and writing must keep the same order.
			base.HandleBinarySerialization(serializer);

			if(serializer.Serializing)
			{
				serializer.Write(this.propertyList.Count);
				for (int i = 0; i < this.propertyList.Count; i++)
				{
					serializer.Write(this.propertyList[i]);
				}
			}
			else
			{
				// Reading appends to the existing list without clearing it first.
				int count = serializer.ReadInt32();
				for (int i = 0; i < count; i++)
				{
					this.propertyList.Add(serializer.ReadString());
				}
			}
		}
	}
}
