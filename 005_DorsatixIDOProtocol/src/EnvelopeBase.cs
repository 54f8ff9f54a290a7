/*
 * Holds the protocol version and session ID shared by protocol envelopes, both serialized as XML
 * attributes, and parses the dotted version string into integer major and minor parts on each
 * call.
 */
using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for EnvelopeBase.
	/// </summary>
	public class EnvelopeBase : XmlSerializableObject
	{
		private string protocolVersion;
		private string sessionID = string.Empty;

		protected EnvelopeBase() : base()
		{
			// New envelopes default to version 5.02, which ProtocolMajorVersion and
			// ProtocolMinorVersion read as 5 and 2.
			protocolVersion = "5.02";
		}
		[XmlAttribute]
		public string ProtocolVersion
		{
			get { return this.protocolVersion; }
			set { this.protocolVersion = value; }
		}
		[XmlAttribute]
		public string SessionID
		{
			get { return this.sessionID; }
			set { this.sessionID = value; }
		}

		///<summary>
		///<para> ProtocolMajorVersion </para>
		///</summary>
		public int ProtocolMajorVersion()
		{
			string[] protocolParts = this.ProtocolVersion.Split('.');
			int protocolVersionMajor = 0;
			if (protocolParts.Length > 0)
			{
				// Parsing uses the invariant culture; a non-numeric first part makes
				// Convert.ToInt32 throw FormatException.
				protocolVersionMajor = Convert.ToInt32( protocolParts[0], System.Globalization.CultureInfo.InvariantCulture );
			}
			return protocolVersionMajor;
		}

		///<summary>
		///<para> ProtocolMinorVersion </para>
		///</summary>
		public int ProtocolMinorVersion()
		{
			string[] protocolParts = this.ProtocolVersion.Split('.');
			int protocolMinorVersion = 0;
			// Minor is 0 when there is no dot; "5.02" and "5.2" both give 2 because leading zeros
			// are dropped.
			if (protocolParts.Length > 1)
			{
				protocolMinorVersion = Convert.ToInt32( protocolParts[1], System.Globalization.CultureInfo.InvariantCulture );
			}
			return protocolMinorVersion;
		}

	}
}
