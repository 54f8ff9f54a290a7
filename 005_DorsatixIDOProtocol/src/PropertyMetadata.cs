/*
 * Keeps a property's metadata as child elements of a private Metadata XML document, one element
 * per PropertyMDItem, named by the enum value's text. A flag is an element with no content, so
 * HasItem tells present from absent, while GetItemValue returns an empty string for a flag and
 * null for a missing item. The element array accessors let an XmlAnyElement property move the
 * whole set in and out of serialization.
 */
using System.Xml;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for PropertyMetadata.
	/// </summary>
	public class PropertyMetadata
	{
		private XmlDocument attributesDoc = new XmlDocument();
		
		public PropertyMetadata()
		{
			attributesDoc.LoadXml( "<Metadata/>" );
		}

		public void SetItem(PropertyMDItem mdItem, string itemValue)
		{
			XmlElement mdElement = this.GetMetadataElement(mdItem, true);
			// Null or empty values still create the element, which is how flags are set.
			if (itemValue != null && itemValue != string.Empty)
			{
				mdElement.InnerText = itemValue;
			}
		}

		public void SetItemXml(PropertyMDItem mdItem, string itemXml)
		{
			XmlElement mdElement = this.GetMetadataElement(mdItem, true);
			if (itemXml != null && itemXml != string.Empty)
			{
				mdElement.InnerXml = itemXml;
			}
		}

		public void SetItemAttribute(PropertyMDItem mdItem, string attrName, string attrValue)
		{
			XmlElement mdElement = this.GetMetadataElement(mdItem, true);
			XmlAttribute attr = this.attributesDoc.CreateAttribute(attrName);
			attr.Value = attrValue;
			// SetNamedItem replaces an attribute of the same name, so setting Length twice keeps
			// only the last value.
			mdElement.Attributes.SetNamedItem(attr);
		}

		public string GetItemValue(PropertyMDItem mdItem)
		{
			string returnValue = null;
			XmlElement mdElement = this.GetMetadataElement(mdItem, false);
			if (mdElement != null)
			{
				returnValue = mdElement.InnerText;
			}
			return returnValue;
		}

		public string GetItemXml(PropertyMDItem mdItem)
		{
			string returnValue = null;
			XmlElement mdElement = this.GetMetadataElement(mdItem, false);
			if (mdElement != null)
			{
				returnValue = mdElement.InnerXml;
			}
			return returnValue;
		}

		public bool HasItem(PropertyMDItem mdItem)
		{
			return (this.GetMetadataElement(mdItem, false) != null);
		}

		public string GetItemAttribute(PropertyMDItem mdItem, string attrName)
		{
			string returnValue = null;
			XmlElement mdElement = this.GetMetadataElement(mdItem, false);
			if (mdElement != null)
			{
				XmlAttribute attr = mdElement.Attributes[attrName];
				if (attr != null)
				{
					returnValue = attr.Value;
				}
			}
			return returnValue;
		}

		public XmlElement[] GetMetadataElementArray()
		{
			XmlNodeList metadataNodes;
			XmlElement[] metadataElements = null;
			metadataNodes = this.attributesDoc.SelectNodes( "/Metadata/*" );
			// Returns null rather than an empty array when no items exist.
			if (metadataNodes.Count > 0)
			{
				metadataElements = new XmlElement[metadataNodes.Count];
				for (int i = 0; i < metadataNodes.Count; i++)
				{
					metadataElements[i] = metadataNodes[i] as XmlElement;
				}
			}
			return metadataElements;
		}

		public void SetMetadataElementArray(XmlElement[] metadataElements)
		{
			// Reloading the root first discards all previous items.
			attributesDoc.LoadXml( "<Metadata/>" );
			if (metadataElements != null)
			{
				for (int i = 0; i < metadataElements.Length; i++)
				{
					XmlDocumentFragment mdfrag = this.attributesDoc.CreateDocumentFragment();
					// Each incoming element belongs to the serializer's document, so it is
					// reparsed from its OuterXml into a fragment of this document rather than
					// appended directly.
					mdfrag.InnerXml = metadataElements[i].OuterXml;
					this.attributesDoc.DocumentElement.AppendChild(mdfrag);
				}
			}
		}

		private XmlElement GetMetadataElement(PropertyMDItem mdItem, bool createIfMissing)
		{
			// Missing elements are created only when asked, so reads never add items.
			XmlElement mdElement = this.attributesDoc.SelectSingleNode( "/Metadata/" + mdItem.ToString() ) as XmlElement;
			if (mdElement == null)
			{
				if (createIfMissing)
				{
					mdElement = this.attributesDoc.CreateElement(mdItem.ToString());
					this.attributesDoc.DocumentElement.AppendChild(mdElement);
				}
			}
			return mdElement;
		}
	}
}
