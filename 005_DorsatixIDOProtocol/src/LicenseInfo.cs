using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Contains information regarding the current license: whether it is valid and if not, why.
	/// </summary>
	[MGPreGenSerializer, XmlRoot("License")]
	public class LicenseInfo : XmlSerializableObject
	{
		bool isValid = false;
		string message = string.Empty;

		public LicenseInfo()
		{
		}

		public LicenseInfo(bool valid, string message)
			: this()
		{
			this.isValid = valid;
			this.message = message;
		}

		[XmlIgnore]
		public bool IsValid
		{
			get { return isValid; }
			set { isValid = value; }
		}

		/// <summary>
		/// Detail about the license, if invalid.
		/// </summary>
		[XmlElement("Message")]
		public string Message
		{
			get { return message; }
			set { message = value; }
		}

		#region Serialization extensions

		[XmlAttribute("Status")]
		public string XmlStatusValue
		{
			get { return IsValid ? "VALID" : "INVALID"; }
			// Only an exact "VALID" marks the licence valid; any other status reads as invalid.
			set { IsValid = value == "VALID"; }
		}

		#endregion
	}
}
