/*
 * Wraps a list of IDO responses in an IDOResponse root element and reuses the version and session
 * attributes from EnvelopeBase. The list itself is hidden from the serializer. Instead,
 * SerializationElements turns each response into an XmlElement on write and rebuilds the list from
 * the elements on read, so every element child is treated as a response.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for IDOResponseEnvelope.
	/// </summary>
	[XmlRootAttribute("IDOResponse", Namespace = null)]
	[MGPreGenSerializer]
	public class IDOResponseEnvelope : EnvelopeBase
	{
		private IDOResponseList idoResponses = new IDOResponseList();
		
		public IDOResponseEnvelope()
		{
		}

		public IDOResponseEnvelope( string sessionID ) : this()
		{
			this.SessionID = sessionID;
		}
		
		/// <summary>
		/// The Guid is turned into the session string by TextUtil.FormatNormalizedString before the
		/// string constructor stores it.
		/// </summary>
		public IDOResponseEnvelope( Guid sessionID ) : this( TextUtil.FormatNormalizedString( sessionID ) )
		{
		}

		[XmlIgnore]
		public IDOResponseList Responses
		{
			get { return this.idoResponses; }
		}

		[XmlAnyElement]
		public XmlElement[] SerializationElements
		{
			get { return this.idoResponses.GetSerializationElements(); }
			// Setting replaces every response already in the list.
			set { this.idoResponses.SetSerializationElements(value); }
		}

		public static IDOResponseEnvelope FromXml(string xml)
		{
			return XmlSerializableObject.FromXml(typeof(IDOResponseEnvelope), xml) as IDOResponseEnvelope;
		}

		public static IDOResponseEnvelope FromFile(string path)
		{
			return XmlSerializableObject.FromFile(typeof(IDOResponseEnvelope), path) as IDOResponseEnvelope;
		}

		/// <summary>
		/// Deserializes an IDOResponseEnvelope from the specified xml stream.
		/// </summary>
		public static IDOResponseEnvelope FromXml(System.IO.Stream xmlStream)
		{
			return Dorsatix.Core.Common.XmlSerializableObject.GetClassSerializer( typeof(IDOResponseEnvelope) ).Deserialize(xmlStream) as IDOResponseEnvelope;
		}
	}
}
