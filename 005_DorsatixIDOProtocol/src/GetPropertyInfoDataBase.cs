using System.Xml;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
	public class GetPropertyInfoDataBase : PayloadBase
	{
		private string idoName = string.Empty;

		// Include class notes in the property info response
		// By default, class notes are left out for performance
		private bool includeClassNotesFlag = false;

		public GetPropertyInfoDataBase()
		{
		}

		[XmlAttribute("Name")]
		public string IDOName
		{
			get
			{
				return idoName;
			}
			set
			{
				idoName = value;
			}
		}

		[XmlIgnore]
		public bool IncludeClassNotesFlag
		{
			get
			{
				return includeClassNotesFlag;
			}
			set
			{
				includeClassNotesFlag = value;
			}
		}
		// Setting this property to "Y" will cause the reponse to contain class notes.
		[XmlAttribute("IncludeClassNotesFlag")]
		public string XmlIncClassNotesFlag
		{
			get
			{
				// Always written as "Y" or "N". On read only an exact "Y" sets the flag; "y", "N",
				// null or any other text leaves it false.
				return (includeClassNotesFlag ? "Y" : "N" );
			}
			set
			{
				// include class notes if value is "Y". Leave as default, false otherwise
				includeClassNotesFlag = (value == "Y");
			}
		}

		[XmlIgnore] 
		public bool IncludeSuspendingInsertInfo
		{
			get { return GetAdditionalAttribute("IncludeSuspendingInsertInfo") == "Y"; }
			set
			{
				// Turning the flag off writes "N" only when the attribute already exists, so a
				// flag that was never set stays out of the payload.
				if (value) 
					SetAdditionalAttribute("IncludeSuspendingInsertInfo", "Y");
				else if (GetAdditionalAttribute("IncludeSuspendingInsertInfo") != string.Empty)
					SetAdditionalAttribute("IncludeSuspendingInsertInfo", "N");
			}
		}

		/// <summary>
		/// Unlike OpenSession, this returns the whole document element as a single entry rather
		/// than its children. The result is null only when there is no root.
		/// </summary>
		public override System.Xml.XmlElement[] GetSerializationElements()
		{
			XmlElement[] elems = null;
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(ToXml());
			if (doc.DocumentElement != null)
			{
				elems = new XmlElement[1];
				elems[0] = doc.DocumentElement;
			}

			return elems;
		}

	}
}
