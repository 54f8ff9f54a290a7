using System.Xml.Serialization;
using System.Xml;
using System.Xml.Xsl;

namespace Dorsatix.IDO.Protocol
{
	public class OpenSessionDataBase : PayloadBase
	{
		private string userName = string.Empty;
		private string languageID = string.Empty;

		protected OpenSessionDataBase() 
		{
		}

		/// <summary>
		/// Returns the child elements of the payload's own XML root as separate entries. When the
		/// root has no children the result is null, not an empty array.
		/// </summary>
		public override XmlElement[] GetSerializationElements()
		{
			XmlElement[] elems = null;

			XmlDocument doc = new XmlDocument();
			doc.LoadXml( ToXml() );

			XmlNodeList children = doc.DocumentElement.SelectNodes("*");
			if ( children.Count > 0 )
			{
				int index = 0;
				elems = new XmlElement[ children.Count ];
				foreach( XmlElement el in children)
				{
					elems[index++] = el;
				}
			}

			return elems;
		}

		[XmlElement("UserID")]
		public string UserName
		{
			get
			{
				return userName;
			}
			set
			{
				userName = value;
			}
		}

		public string LanguageID
		{
			get
			{
				return languageID;
			}
			set
			{
				// A null assignment is stored as an empty string, so LanguageID never returns
				// null.
				languageID = (value == null ? string.Empty : value);
			}
		}

		// Specifies whether to send just web form data: the flag is "Y" for only
		// web form data and null otherwise, so that it is not serialized.
		[XmlIgnore]
		public bool WebFormOnly
		{
			get
			{
				return (XmlWebFormOnlyFlag ?? "") == "Y";
			}
			set
			{
				if (value)
					XmlWebFormOnlyFlag = "Y";
				else
					XmlWebFormOnlyFlag = null;
			}
		}

		public string XmlWebFormOnlyFlag { get; set; }
	}
}
