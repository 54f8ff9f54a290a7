/*
 * IDOItem holds an item ID, an ordered list of property values and a list of nested LoadCollection
 * responses, and converts them to and from XML and the binary format. For XML, the
 * SerializationElements property turns each value into a "P" element carrying its text and an
 * optional Modified="Y" attribute, then appends one element per nested response; reading rebuilds
 * both lists only while they are still empty. The binary path writes the ID, the value count and
 * values, then the nested count with a type name before each nested object. PropertyAccessor finds
 * values by the position of their names in a separate PropertyList. CustomLoadMethod carries a
 * method name and parameter list, with its own binary form and a readable call text.
 */
using System;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using System.Text;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// IDOItem is the primary class used to encapsulate and serialize data in an IDO response or
	/// request. IDOItem uses several custom serializations methods, and can be converted to and
	/// from XML or the Dorsatix.Core.Common.BinarySerializer.
	/// </summary>
	[MGPreGenSerializer]
	public class IDOItem : IBinarySerializable
	{
		private string itemID = string.Empty;
		private IDOPropertyValueList propertyValues = new IDOPropertyValueList();
		/// <summary>
		/// Entries are LoadCollectionResponseData objects, and GetSerializationElements casts each
		/// entry to that type.
		/// </summary>
		private ArrayList nestedItems = new ArrayList();

		public IDOItem()
		{ }

		[XmlAttribute("ID")]
		public string ItemID
		{
			get { return itemID; }
			set { itemID = value; }
		}

		[XmlIgnore]
		public IDOPropertyValueList PropertyValues
		{
			get { return propertyValues; }
			set { propertyValues = value; }
		}

		/// <summary>
		/// The XML serializer reads this getter to write the item's child elements and passes the
		/// setter the child elements that no other member binds.
		/// </summary>
		[XmlAnyElement]
		public XmlElement [] SerializationElements
		{
			get
			{
				return GetSerializationElements();
			}

			set
			{
				SetSerializationElements( value );
			}
		}

		public void AddNestedResponse( LoadCollectionResponseData responseData )
		{
			nestedItems.Add( responseData );
		}

		[XmlIgnore]
		public ICollection NestedResponses 
		{
			get { return nestedItems; }
		}

		/// <summary>
		/// The accessor is handed this item's current value list rather than a copy, so later edits
		/// to those values show through it.
		/// </summary>
		public IIDOItemPropertyAccessor CreatePropertyAccessor( PropertyList responsePropertyList )
		{
			return new PropertyAccessor( responsePropertyList, PropertyValues );
		}

		/// <summary>
		/// Returns null rather than an empty array when there are no values and no nested
		/// responses, so no child elements are produced. Example: 3 values and 1 nested response
		/// give a 4-slot array, with the values in slots 0-2 and the nested element in slot 3.
		/// </summary>
		private XmlElement [] GetSerializationElements()
		{
			XmlElement [] elems = null;

			// Determine the number of sub elements, which will the number of children elements
			// plus the number of name/value pairs
			int totalChildren = PropertyValues.Count + nestedItems.Count;

			if( totalChildren > 0 )
			{
				XmlDocument doc = new XmlDocument();
				
				int index = 0;
				elems = new XmlElement[ totalChildren ];

				// Serialize the property values first
				foreach ( IDOPropertyValue value in PropertyValues )
				{
					// The value text and, when set, the Modified flag, which FromXmlElement reads
					// back. A null value becomes a "P" element with no text.
					elems[index] = doc.CreateElement( "P" );
					
					if ( !value.IsNull )
						elems[index].InnerText = value.Value;

					if ( value.Modified )
						elems[index].SetAttribute( "Modified", value.XmlModifiedFlag );

					index ++;
				}

				// Store the nested item serialization into the element array
				foreach ( LoadCollectionResponseData childData in nestedItems )
				{
					// Only the first element of the nested response's own serialization is kept.
					elems[index++] = childData.GetSerializationElements()[0];
				}

			}

			return elems;
		}

		/// <summary>
		/// Elements are applied only while both lists are empty, so calling this on a populated
		/// item changes nothing. Elements not named "P" or "LoadCollection" are ignored, and values
		/// keep document order, which the positional lookup in PropertyAccessor depends on.
		/// </summary>
		void SetSerializationElements( XmlElement [] elements )
		{
			if ( elements != null && 
				nestedItems.Count == 0 &&
				propertyValues.Count == 0 )
			{
				foreach ( XmlElement serializedElement in elements )
				{
					if ( serializedElement.Name == "P" )
					{
						propertyValues.Add( IDOPropertyValue.FromXmlElement( serializedElement ) );
					}
					else if ( serializedElement.Name == "LoadCollection" )
					{
						// This child data is a nested LoadCollection response

						nestedItems.Add( FromElement( serializedElement ) );
					}
				}
			}
		}

		private LoadCollectionResponseData FromElement( XmlElement element )
		{
			// Rebuilds the nested response by parsing the element's outer XML text.
			return LoadCollectionResponseData.FromXml( element.OuterXml );
		}


		#region IBinarySerializable Members

		/// <summary>
		/// Reading must consume fields in the same order writing produces them: ID, value count,
		/// values, nested count, then a type name and object for each nested response.
		/// </summary>
		void IBinarySerializable.OnBinaryConvert(Dorsatix.Core.Common.BinarySerializer serializer)
		{
			if( serializer.Serializing)
			{
				// Write out the item ID
				serializer.Write( itemID );

				// Write out the property values as a collection
				serializer.Write( propertyValues.Count );
				for (int index = 0; index < propertyValues.Count ; index++ )
				{
					serializer.WriteObject( propertyValues[index] as IBinarySerializable );
				}

				// Write out the nested item collection responses as a collection
				serializer.Write( nestedItems.Count );
				for ( int index = 0; index < nestedItems.Count ; index++ )
				{
					object response = nestedItems[index];

					if ( response is IBinarySerializable )
					{
						// Write out the type name of the nested item
						serializer.Write( response.GetType().Name );

						// Write out the nested item
						serializer.WriteObject( response as IBinarySerializable );
					}
				}
			}
			else
			{
				// Read the item ID
				itemID = serializer.ReadString();
			
				// Read the property value list
				int count = serializer.ReadInt32();
				// Pre-sizing only reserves room; the list itself still starts from its current
				// contents.
				PropertyValues.Capacity = count;
				for (int index = 0; index < count ; index ++ )
				{
					PropertyValues.Add( serializer.Deserialize<IDOPropertyValue>() );
				}

				// Read the nested item responses
				count = serializer.ReadInt32();
				for (int index = 0; index < count ; index ++ )
				{
					string typeName = serializer.ReadString();

					if ( typeName == "LoadCollectionResponseData" )
					{
						nestedItems.Add( serializer.Deserialize<LoadCollectionResponseData>() );
					}
				}

			}
		}

		#endregion

		#region IIDOItemPropertyAccessor Members

		/// <summary>
		/// Maps a property name to a value through its index in the response property list, so the
		/// value list must be in the same order. Example: with properties A, B, C, asking for "B"
		/// returns the value at index 1; an unknown name returns null.
		/// </summary>
		private class PropertyAccessor : IIDOItemPropertyAccessor
		{
			PropertyList propertyList;
			IDOPropertyValueList valueList;

			public PropertyAccessor( PropertyList properties, IDOPropertyValueList values )
			{
				propertyList = properties;
				valueList = values;
			}

			public string GetPropertyValue( string name )
			{
				int index = propertyList.IndexOf( name );
				string retResult = null;

				if ( index > -1 )
				{
					retResult = valueList[ index ].Value;
				}

				return retResult;
			}
		}

		#endregion

	}

	[MGPreGenSerializer]
	public class IDOPropertyValueList : System.Collections.Generic.List< IDOPropertyValue >
	{
		public IDOPropertyValueList() { }

		/// <summary>
		/// An argument whose exact type is IDOPropertyValue is stored as it is; anything else,
		/// including a subclass, is wrapped in a new IDOPropertyValue. A null argument throws
		/// because GetType is called on it.
		/// </summary>
		public void Add( object propValue )
		{
			if ( propValue.GetType() == typeof( IDOPropertyValue ) )
				base.Add( propValue as IDOPropertyValue );
			else
				base.Add( new IDOPropertyValue( propValue ) );
		}

		/// <summary>
		/// Empties the list and refills it with count new values, so indexes 0 to count-1 are
		/// usable afterwards; SetCapacity(3) leaves three fresh entries.
		/// </summary>
		public void SetCapacity( int count )
		{
			Clear();
			Capacity = count;
			for ( int index = 0 ; index < count ; index ++ )
			{
				base.Add( new IDOPropertyValue() );
			}
		}
	}

	[XmlRoot( "P" ), MGPreGenSerializer]
	public class IDOPropertyValue : IDOValueType
	{
		private bool modified = false;

		public IDOPropertyValue() { }
		public IDOPropertyValue( object propValue) : base( propValue ) { }

		public static IDOPropertyValue FromXml( string xml )
		{
			return XmlSerializableObject.FromXml( typeof( IDOPropertyValue ), xml ) as IDOPropertyValue;
		}

		/// <summary>
		/// The element text becomes the value, and Modified becomes true only when the attribute
		/// reads "Y"; a missing attribute leaves it false.
		/// </summary>
		public static IDOPropertyValue FromXmlElement( XmlElement element )
		{
			IDOPropertyValue value = new IDOPropertyValue();
			value.Value = element.InnerText;

			XmlNode modifiedNode = element.Attributes.GetNamedItem( "Modified" );
			if( modifiedNode != null )
				value.XmlModifiedFlag = modifiedNode.Value;

			return value;
		}

		[XmlIgnore]
		public bool Modified
		{
			get {return modified;}
			set {modified = value;}
		}

		[XmlText]
		public string Value 
		{
			get { return ToString(); }
			set	{ SetValue( value ); }
		}

		[XmlAttribute("Modified")]
		public string XmlModifiedFlag
		{
			get
			{
				// Null keeps the attribute out of the XML when the value is unmodified.
				return ( ( modified == true ) ? "Y" : null );
			}

			set
			{
				modified = ( value == "Y" );
			}
		}

		/// <summary>
		/// The modified flag sits after the base class's data and is read back at the same point.
		/// </summary>
		protected override void HandleBinarySerialization(BinarySerializer serializer)
		{
			base.HandleBinarySerialization (serializer);

			if ( serializer.Serializing )
			{
				serializer.Write( modified );
			}
			else
			{
				modified = serializer.ReadBoolean();
			}
		}
	}

	#region CustomLoadMethod and related classes

	[MGPreGenSerializer]
	public class CustomLoadMethod : Dorsatix.Core.Common.IBinarySerializable
	{
		private string methodName = string.Empty;
		private InvokeParameterList parameters = new InvokeParameterList();

		public CustomLoadMethod()
		{
		}

		[XmlAttribute()]
		public string Name
		{
			get {return methodName;}
			set {methodName = value;}
		}

		[XmlArray("Parameters" )]
		[XmlArrayItem("Parameter", typeof(InvokeParameter))]
		public InvokeParameterList Parameters
		{
			// Recreated on demand when it is null, because the setter accepts null.
			get
			{
				if ( parameters == null )
					parameters = new InvokeParameterList();

				return parameters;
			}

			set { parameters = value; }
		}
		/// <summary>
		/// Builds call-like text. Example: name Foo with a plain parameter 1 and a by-reference
		/// parameter x gives "Foo(1,BYREF x)".
		/// </summary>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
			builder.AppendFormat("{0}(", methodName ?? string.Empty);
			if (parameters != null)
			{
				for (int i = 0; i < parameters.Count; ++i)
				{
					builder.AppendFormat("{0}{1}{2}",
						parameters[i].ByRef ? "BYREF " : string.Empty,
						parameters[i].Value,
						i < parameters.Count - 1 ? "," : string.Empty);
				}
			}
			builder.Append(")");
			return builder.ToString();
		}
		
		#region IBinarySerializable Members

		/// <summary>
		/// Writing goes through the Parameters getter, so a null list is written as an empty one.
		/// </summary>
		void Dorsatix.Core.Common.IBinarySerializable.OnBinaryConvert(Dorsatix.Core.Common.BinarySerializer serializer)
		{
			if ( serializer.Serializing )
			{
				serializer.Write( methodName );
				serializer.WriteObject( Parameters  );
			}
			else
			{
				methodName = serializer.ReadString();
				parameters = serializer.Deserialize<InvokeParameterList>();
			}
		}

		#endregion
	}
	#endregion

}
