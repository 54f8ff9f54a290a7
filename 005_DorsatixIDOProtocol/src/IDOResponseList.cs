using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for IDOResponseList.
	/// </summary>
	[MGPreGenSerializer]
	public class IDOResponseList : List<IDOResponse>
	{
		public IDOResponseList()
		{
		}

		public IDOResponse Add(RequestType requestType)
		{
			IDOResponse idoResponse = new IDOResponse(requestType);
			this.Add(idoResponse);
			return idoResponse;
		}
		
		/// <summary>
		/// Gets the elements used by the XML serializer to serialize the responses to their
		/// proper xml format.
		/// </summary>
		/// <returns>XmlElement object</returns>
		public XmlElement[] GetSerializationElements()
		{
			// An empty list returns null, so no child elements are written.
			XmlElement[] requestHeaders = null;
			if (this.Count > 0)
			{
				XmlDocument fragmentHandler = new XmlDocument();

				int index = 0;
				// The elements must belong to a document, so each one is parsed as a fragment
				// under a throwaway root. The cast assumes ToXml yields exactly one element.
				fragmentHandler.LoadXml( "<IDOResponse/>" );
				requestHeaders = new XmlElement[this.Count];
				foreach (IDOResponse response in this)
				{
					XmlDocumentFragment frag = fragmentHandler.CreateDocumentFragment();
					frag.InnerXml = response.ToXml();
					requestHeaders[index++] = fragmentHandler.DocumentElement.AppendChild( frag ) as XmlElement;
				}
			}
			return requestHeaders;
		}

		/// <summary>
		/// Replaces the responses in the list with those deserialized from the set of XmlElements contained
		/// in the requestHeaders parameter.
		/// </summary>
		/// <param name="requestHeaders">array of XmlElements provided by the XML reader</param>
		public void SetSerializationElements(XmlElement[] requestHeaders)
		{
			// Deserialization replaces any existing responses, in element order.
			this.Clear();
			if (requestHeaders != null)
			{
				for (int index = 0; index < requestHeaders.Length; index++)
				{
					this.Add(IDOResponse.FromXml(requestHeaders[index].OuterXml));
				}
			}
		}
	}
}
