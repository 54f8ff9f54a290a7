using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Wrapper for password information
	/// </summary>
	[MGPreGenSerializer, XmlRoot("Password")]
	public class LogonPassword : XmlSerializableObject
	{
		private bool passwordEncrypted;
		private string password = string.Empty;

		/// <summary>
		/// Zero-arg constructor.
		/// </summary>
		public LogonPassword()
		{
		}


		/// <summary>
		/// Literal.
		/// </summary>
		[XmlText]
		public string Value
		{
			get { return password; }
			set { password = value; }
		}

		#region Serialization extensions

		/// <summary>
		/// Is password encrypted?
		/// </summary>
		[XmlIgnore]
		public bool Encrypted
		{
			get { return passwordEncrypted; }
			set { passwordEncrypted = value; }
		}


		[XmlAttribute("Encrypted")]
		public string XmlEncryptedFlag
		{
			get { return passwordEncrypted ? "Y" : "N"; }
			// Only an exact "Y" marks the password encrypted; any other text reads as not
			// encrypted.
			set { passwordEncrypted = (value == "Y"); }
		}

		#endregion
	}
}
