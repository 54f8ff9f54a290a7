using System;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Base class for wrapping IDO protocol XML payloads in a form accessible
	/// within a client assembly.
	/// </summary>
	public class ProtocolDataBase : XmlSerializableObject
	{
		private XmlElement[] serializationElements;
		private string textValue;
		protected ProtocolDataBase() { }

		/// <summary>
		/// Array of child elements that will be serialized.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] SerializationElements
		{
			get { return serializationElements; }
			set { serializationElements = value; }
		}


		/// <summary>
		/// Simple value data from an element.
		/// </summary>
		[XmlText]
		public String Value
		{
			get { return textValue; }
			set { textValue = value; }
		}


		/// <summary>
		/// Access a child element's text body.
		/// </summary>
		public String GetElementText(String elementName)
		{
			XmlElement element = GetElement(elementName);
			string retVal = string.Empty;
			if(element != null)
				retVal = element.InnerText;
			return retVal;
		}


		/// <summary>
		/// Access an attribute of a child element.
		/// </summary>
		public String GetElementAttr(String elementName, String attrName)
		{
			XmlElement element = GetElement(elementName);

			string retVal = string.Empty;
			if(element != null)
			{
				XmlAttribute attr = element.Attributes[attrName];
				if (attr != null)
					retVal = attr.Value;
			}
			return retVal;
		}


		/// <summary>
		/// Return the raw XML of an element.
		/// </summary>
		public String GetElementXml(String elementName)
		{
			XmlElement element = GetElement(elementName);
			if(element != null)
			{
				return element.OuterXml;
			}

			return string.Empty;
		}


		/// <summary>
		/// Return the payload's serialization elements as a single XML payload string.
		/// If there is more than one serialization element, then no payload string
		/// is returned.
		/// </summary>
		public string GetPayloadXml()
		{
			string payloadXml = string.Empty;

			// More than one element, or none, yields an empty string.
			if (serializationElements != null && this.SerializationElements.Length == 1)
				payloadXml = serializationElements[0].OuterXml;

			return payloadXml;
		}


		/// <summary>
		/// Sets the payload's serialization elements from the top-level elements
		/// of an XML fragment.
		/// </summary>
		public void SetPayloadXml(string innerXml)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			// Wrapping in a dummy root lets a fragment with several top-level elements load.
			doc.LoadXml("<PayloadData/>");
			doc.DocumentElement.InnerXml = innerXml;

			// Only element children are kept; top-level text and comments are dropped.
			XmlNodeList nodes = doc.SelectNodes("PayloadData/*");
			XmlElement[] ses = null;
			if (nodes.Count > 0)
			{
				ses = new XmlElement[nodes.Count];
				for (int i = 0; i < nodes.Count; i++)
					ses[i] = nodes[i] as XmlElement;
			}
			this.SerializationElements = ses;
		}


		//------------------------------------------------------------ Private members

		private XmlElement GetElement(String elementName)
		{
			bool found = false;
			int i = 0;
			while(!found && serializationElements != null && i < serializationElements.Length)
			{
				// Compares the qualified name; the first match wins.
				if(serializationElements[i].Name == elementName)
					found = true;
				else
					i++;
			}

			if(!found)
				return null;

			return serializationElements[i];
		}
	}
}
