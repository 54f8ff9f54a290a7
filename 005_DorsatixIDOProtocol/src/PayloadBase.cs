using System.Xml;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Root class for serializable request and response payloads, which are the primary
	/// part of serialized message exchange in using the mobile wrapper protocol.
	/// </summary>
	public class PayloadBase : XmlSerializableObject
	{
		/// <summary>
		/// Default constructor.
		/// </summary>
		protected PayloadBase() { }


		public virtual XmlElement[] GetSerializationElements()
		{
			XmlElement[] elements = null;
			XmlDocument doc = new XmlDocument();
			
			// Unlike the other loaders this document keeps its default resolver.
			doc.LoadXml(ToXml());
			
			if(doc.DocumentElement != null)
				elements = new XmlElement[] { doc.DocumentElement };

			return elements;
		}
	}
}
