/*
 * Describes one IDO property as a Property XML element. Name, class, key, ProgID and the
 * pseudo-key flag are attributes, while link pairs, inline list, validators and the subcollection
 * marker are child elements. Most other details, such as data type, length, defaults and formats,
 * live in a PropertyMetadata document serialized through an XmlAnyElement property, so any
 * unrecognized child element becomes a metadata item. The typed getters read that document on
 * demand and turn missing values into empty strings, zero or false. Instances are filled either
 * from an IPropertyInfoProvider or by deserializing XML.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.Text.RegularExpressions;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for PropertyInfo.
	/// </summary>
	[MGPreGenSerializer]
	[XmlRoot("Property")]
	public class PropertyInfo : XmlSerializableObject
	{
		/// <summary>
		/// Pairs of linked property names, serialized in XML as LinkBy. The public field uses the
		/// XML name rather than the usual naming standard.
		/// </summary>
		[XmlArray("LinkBy")]
		[XmlArrayItem("PropertyPair", typeof(PropertyPair))]
		public PropertyPair[] LinkBy;

		/// <summary>
		/// Owned by this instance and exposed through both Metadata and PropertyAttributes, so the
		/// two views share the same items.
		/// </summary>
		private PropertyMetadata propertyMetadata = new PropertyMetadata();
	
		public PropertyInfo()
		{
			this.Name = string.Empty;
			this.PropertyClass = string.Empty;
			this.Key = 0;
			this.PseudoKey = false;
			this.IsContainsRelationship = false;
			this.SubcollectionProgID = null;
			this.InlineList = null;
			this.Validators = null;
		}

		/// <summary>
		/// Runs the provider constructor first; the alternate default is used only when the
		/// provider gave no default, so a null provider default with alternate "0" leaves
		/// DefaultValue as "0".
		/// </summary>
		public PropertyInfo(IPropertyInfoProvider propInfo, string alternateDefaultValue) : this(propInfo)
		{
			if (string.IsNullOrEmpty(this.DefaultValue) && !string.IsNullOrEmpty(alternateDefaultValue))
				this.AddMDItemValue(PropertyMDItem.DefaultValue, alternateDefaultValue);
		}
				
		public PropertyInfo(IPropertyInfoProvider propInfo)
		{
			this.Name = propInfo.Name;
			this.Key = propInfo.KeySequence;
			this.PseudoKey = propInfo.PseudoKey;
			this.PropertyClass = propInfo.PropertyClass;
			this.SubcollectionProgID = propInfo.SubcollectionName;
			this.IsContainsRelationship = propInfo.IsContainsRelationship;
			// LinkBy stays unset when the provider's spec is null or empty.
			string linkBySpec = propInfo.LinkBySpec;
			if (!string.IsNullOrEmpty(linkBySpec))
			{
				this.SetLinkBy(linkBySpec);
			}
			// The AddMD helpers skip null provider values, so those items are left out of the
			// metadata entirely.
			this.AddMDItemValue(PropertyMDItem.DataType, propInfo.DataType);
			this.AddMDItemAttribute(PropertyMDItem.DataType, "Length", propInfo.DataLength);
			this.AddMDItemAttribute(PropertyMDItem.DataType, "DecimalPosition", propInfo.DataDecimalPos);
			this.AddMDItemValue(PropertyMDItem.LabelStringID, propInfo.LabelStringID);
			// Flag items are added as empty elements only when the provider value is neither null
			// nor "0".
			this.AddMDItem(PropertyMDItem.ReadOnly, propInfo.IsReadOnly);		
			this.AddMDItem(PropertyMDItem.Required, propInfo.IsRequired);
			this.AddMDItem(PropertyMDItem.RORecord, propInfo.IsRORecordFlag);
			this.AddMDItemValue(PropertyMDItem.BinaryDataFormat, propInfo.BinaryDataFormat);
			this.AddMDItemValue(PropertyMDItem.BoolFalse, propInfo.BoolFalseValue);
			this.AddMDItemValue(PropertyMDItem.BoolTrue, propInfo.BoolTrueValue);
			this.AddMDItemValue(PropertyMDItem.Case, propInfo.CaseFormat);
			this.AddMDItemValue(PropertyMDItem.DefaultValue, propInfo.DefaultValue);
			this.AddMDItemValue(PropertyMDItem.DefaultIMECharset, propInfo.DefaultIMECharset);
			this.AddMDItemValue(PropertyMDItem.ColumnDataType, propInfo.ColumnDataType);
			this.AddMDItemValue(PropertyMDItem.DateFormat, propInfo.DateFormat);
			this.AddMDItemValue(PropertyMDItem.DomainIDOName, propInfo.DomainIDOName);
			this.AddMDItemValue(PropertyMDItem.DomainListProperties, propInfo.DomainListProperties);
			this.AddMDItemValue(PropertyMDItem.DomainProperty, propInfo.DomainProperty);
			this.AddMDItemValue(PropertyMDItem.InputMask, propInfo.InputMask);
			this.AddMDItemValue(PropertyMDItem.Justify, propInfo.JustifyFormat);
			// Assigning through the XML string properties parses the provider's text into
			// InlineList and ValidatorList objects, or leaves them null.
			this.XmlInlineList = propInfo.InlineList;
			this.XmlValidators = propInfo.Validators;
				 
			// Identity and Warning are mutually exclusive here; when both provider flags are set,
			// only Identity is recorded.
			if (propInfo.IsItemID)
			{
				this.Metadata.SetItem(PropertyMDItem.Identity, null);
			}
			else if (propInfo.IsItemWarnings)
			{
				this.Metadata.SetItem(PropertyMDItem.Warning, null);
			}
		}	

		#region Utility Methods
		
		/// <summary>
		/// Builds propCount properties numbered from 1; with format "Field{0}" and count 3 it adds
		/// Field1, Field2 and Field3, each with the same type, length and column type.
		/// </summary>
		private static void CreateUDFPropertyInfo(List<PropertyInfo> propList, string propertyNameFmt, int propCount,
									string dataType, int propLength, string columnDataType)
		{
			string lengthStr = propLength.ToString();
			for (int i = 1; i <= propCount; i++)
			{
				PropertyInfo propInfo = new PropertyInfo();
				propInfo.Name = string.Format(propertyNameFmt, i.ToString());
				propInfo.Metadata.SetItem(PropertyMDItem.DataType, dataType);
				propInfo.Metadata.SetItem(PropertyMDItem.Length, lengthStr);
				propInfo.Metadata.SetItem(PropertyMDItem.ColumnDataType, columnDataType);
				propList.Add(propInfo);
			}
		}

		private void AddMDItemValue(PropertyMDItem mdItem, string attrValue)
		{
			if (attrValue != null)
			{
				this.Metadata.SetItem(mdItem, attrValue);
			}
		}

		private void AddMDItemAttribute(PropertyMDItem mdItem, string itemAttribute, string attrValue)
		{
			if (attrValue != null)
			{
				this.Metadata.SetItemAttribute(PropertyMDItem.DataType, itemAttribute, attrValue);
			}
		}

		private void AddMDItem(PropertyMDItem mdItem, string attrValue)
		{
			// Any other text, such as "1", marks the flag by creating an empty element.
			if (attrValue != null && attrValue != "0")
			{
				this.Metadata.SetItem(mdItem, null);
			}
		}

		private string GetMetadataString(PropertyMDItem mdItem)
		{
			string value = this.Metadata.GetItemValue(mdItem);
			if (value != null) 
				return value;
			return string.Empty;
		}

		private int GetMetadataAttrInt(PropertyMDItem mdItem, string attrName, int defaultValue)
		{
			string value = this.Metadata.GetItemAttribute(mdItem, attrName);
			int returnValue = defaultValue;
			// Accepts only optional whitespace, an optional minus sign and digits; " 12 " yields
			// 12, while "12.5" or "abc" falls back to defaultValue.
			if (value != null && Regex.IsMatch(value, @"^\s*-?\d+\s*$"))
				returnValue = int.Parse(value);
			return returnValue;
		}

		private int GetMetadataInt(PropertyMDItem mdItem, int defaultValue)
		{
			string value = this.GetMetadataString(mdItem);
			int returnValue = defaultValue;
			if (Regex.IsMatch(value, @"^\s*-?\d+\s*$"))
				returnValue = int.Parse(value);
			return returnValue;
		}
		#endregion

		#region XmlAttribute

		[XmlAttribute]
		public string Name
		{
			get;
			set;
		}

		[XmlAttribute]
		public string PropertyClass
		{
			get;
			set;
		}

		[XmlAttribute("Key")]
		public int Key
		{
			get;
			set;
		}

		[XmlIgnore]
		public bool PseudoKey
		{
			get;
			set;
		}

		[XmlAttribute("ProgID")]
		public string SubcollectionProgID
		{
			get;
			set;
		}
		#endregion

		#region Parsed Stuff
		/// <summary>
		/// Parses a spec such as "A=B,C=D" into two PropertyPair entries (A,B) and (C,D), dropping
		/// empty segments from repeated commas. Every kept segment must contain '=', and text after
		/// a second '=' is ignored.
		/// </summary>
		public void SetLinkBy(string linkBySpec)
		{
			// Clearing first means a null or empty spec removes any existing pairs.
			this.LinkBy = null;
			if (!string.IsNullOrEmpty(linkBySpec))
			{
				char[] delimitArray = new char[1];
				char[] equaldelimit = new char[1];
				delimitArray[0]=',';
				equaldelimit[0]='=';
				string[] linkByArray = linkBySpec.Split(delimitArray, StringSplitOptions.RemoveEmptyEntries);
				this.LinkBy = new PropertyPair[linkByArray.Length];
				for (int i = 0; i < linkByArray.Length; i++)
				{
					string[] linkByPair = linkByArray[i].Split(equaldelimit);
					this.LinkBy[i] = new PropertyPair(linkByPair[0], linkByPair[1]);
				}
			}
		}

		[XmlIgnore]
		public InlineList InlineList
		{
			get;
			set;
		}

		[XmlIgnore]
		public ValidatorList Validators
		{
			get;
			set;
		}
		#endregion

		#region Served Up on Metadata Demand

		[XmlIgnore]
		public Type ClrType
		{
			get { return TypeUtil.TypeFromDorsatixType(this.DataType); }
		}

		[XmlIgnore]
		public string DataType
		{
			get
			{
				string returnValue;
				// A contains relationship reports "CONTAINS" whatever data type is stored.
				if (this.IsContainsRelationship)
					returnValue = "CONTAINS";
				else
					returnValue = this.GetMetadataString(PropertyMDItem.DataType);
					
				return returnValue;
			}
		}

		[XmlIgnore]
		public int DataLength
		{
			// Length and DecimalPosition are attributes on the DataType element and default to 0
			// when absent or non-numeric.
			get { return GetMetadataAttrInt(PropertyMDItem.DataType, "Length", 0); }
		}

		[XmlIgnore]
		public int DataDecimalPos
		{
			get { return GetMetadataAttrInt(PropertyMDItem.DataType, "DecimalPosition", 0);  }
		}

		[XmlIgnore]
		public string LabelStringID
		{
			get { return this.GetMetadataString(PropertyMDItem.LabelStringID); }
		}

		[XmlIgnore]
		public bool ReadOnly
		{
			// Boolean metadata is true when the element exists, regardless of its text.
			get { return this.Metadata.HasItem(PropertyMDItem.ReadOnly); }
		}

		[XmlIgnore]
		public bool Required
		{
			get { return this.Metadata.HasItem(PropertyMDItem.Required); }
		}


		[XmlIgnore]
		public bool RORecord
		{
			get { return this.Metadata.HasItem(PropertyMDItem.RORecord); }
		}

		[XmlIgnore]
		public string BinaryDataFormat
		{
			get { return this.GetMetadataString(PropertyMDItem.BinaryDataFormat); }
		}

		[XmlIgnore]
		public string BoolFalseValue
		{
			get { return this.GetMetadataString(PropertyMDItem.BoolFalse); }
		}

		[XmlIgnore]
		public string BoolTrueValue
		{
			get { return this.GetMetadataString(PropertyMDItem.BoolTrue); }
		}

		[XmlIgnore]
		public string CaseFormat
		{
			get { return this.GetMetadataString(PropertyMDItem.Case); }
		}

		[XmlIgnore]
		public string DefaultValue
		{
			get { return this.GetMetadataString(PropertyMDItem.DefaultValue); }
		}

		[XmlIgnore]
		public string DateFormat
		{
			get { return this.GetMetadataString(PropertyMDItem.DateFormat); }
		}

		[XmlIgnore]
		public string DefaultIMECharset
		{
			get { return this.GetMetadataString(PropertyMDItem.DefaultIMECharset); }
		}

		[XmlIgnore]
		public string ColumnDataType
		{
			get { return this.GetMetadataString(PropertyMDItem.ColumnDataType); }
		}

		[XmlIgnore]
		public string DomainIDOName
		{
			get { return this.GetMetadataString(PropertyMDItem.DomainIDOName); }
		}

		[XmlIgnore]
		public string DomainListProperties
		{
			get { return this.GetMetadataString(PropertyMDItem.DomainListProperties); }
		}

		[XmlIgnore]
		public string DomainProperty
		{
			get { return this.GetMetadataString(PropertyMDItem.DomainProperty); }
		}

		[XmlIgnore]
		public string JustifyFormat
		{
			get { return this.GetMetadataString(PropertyMDItem.Justify); }
		}

		[XmlIgnore]
		public string InputMask
		{
			get { return this.GetMetadataString(PropertyMDItem.InputMask); }
		}

		[XmlIgnore]
		public bool IsItemWarnings
		{
			get { return this.Metadata.HasItem(PropertyMDItem.Warning); }
		}

		[XmlIgnore]
		public bool IsContainsRelationship
		{
			get; 
			set;
		}

		[XmlElement("Subcollection")]
		public string XmlSubcollectionIndicator
		{
			get
			{
				if (!this.IsContainsRelationship)
				{
					// Null makes the serializer omit the Subcollection element, while an empty
					// string writes an empty element that marks a contains relationship.
					return null;
				}
				return string.Empty;
			}
			set
			{
				// On read, the presence of the element, even an empty one, sets the relationship.
				this.IsContainsRelationship = (value != null);
			}
		}

		[XmlAnyElement]
		public XmlElement[] PropertyAttributes
		{
			// Returns null when no metadata exists, so nothing extra is written.
			get { return this.propertyMetadata.GetMetadataElementArray(); }
			// Setting replaces all metadata, including items added by the constructors.
			set { this.propertyMetadata.SetMetadataElementArray(value); }
		}

		[XmlIgnore]
		public PropertyMetadata Metadata
		{
			get { return this.propertyMetadata; }
		}
		#endregion
		
		#region Serialized Methods
		[XmlAttribute("PseudoKey")]
		public string XmlPseudoKeyFlag
		{
			get 
			{
				if (!PseudoKey) 
					return null;
				return "true"; 
			}
			set 
			{
				// Only the exact text "true" sets the flag; "True" or "1" clears it.
				this.PseudoKey = (value == "true");
			}
		}

		[XmlElement("InlineList")]
		public string XmlInlineList
		{
			get
			{
				if (this.InlineList != null)
					return this.InlineList.ToString();
				return null;
			}
			set
			{
				// Null clears the list; any other text, including an empty string, goes to
				// InlineList.Parse.
				this.InlineList = (value == null) ? null : InlineList.Parse(value);
			}
		}

		[XmlElement("Validators")]
		public string XmlValidators
		{
			get
			{
				if (this.Validators != null)
					return this.Validators.ToString();
				return null;
			}
			set
			{
				this.Validators = (value == null) ? null : ValidatorList.Parse(value);
			}
		}
		#endregion
		
		#region Deserialize Methods
		/// <summary>
		/// Deserializes an PropertyInfo from an XML string.
		/// </summary>
		/// <param name="xml">the serialized string to deserialize</param>
		/// <returns>Returns a deserialized PropertyInfo</returns>
		public static PropertyInfo FromXml( string xml )
		{
			return XmlSerializableObject.FromXml( typeof( PropertyInfo ), xml ) as PropertyInfo;
		}
		#endregion // Deserialize Methods
	}
}
