using System.Xml;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// A method call on an IDO: &lt;Name&gt;, &lt;Method&gt; and
	/// &lt;Parameters&gt;&lt;Parameter ByRef&gt; as children of the request or response data.
	/// </summary>
	public class InvokeDataBase : PayloadBase
	{
		private InvokeParameterList parameters = new InvokeParameterList();

		protected InvokeDataBase() { }

		[XmlElement("Name")]
		public string IDOName { get; set; }

		[XmlElement("Method")]
		public string MethodName { get; set; }

		[XmlArray("Parameters"), XmlArrayItem("Parameter", typeof(InvokeParameter))]
		public InvokeParameterList Parameters
		{
			get { return parameters; }
			set { parameters = value ?? new InvokeParameterList(); }
		}

		public void InitFrom(InvokeDataBase fromData)
		{
			IDOName = fromData.IDOName;
			MethodName = fromData.MethodName;
			Parameters = new InvokeParameterList(fromData.Parameters);
		}

		/// <summary>
		/// The children of the payload's root, which the envelope's RequestData or ResponseData
		/// element holds.
		/// </summary>
		public override XmlElement[] GetSerializationElements()
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(ToXml());
			XmlNodeList children = doc.DocumentElement.SelectNodes("*");
			XmlElement[] elements = new XmlElement[children.Count];
			for (int i = 0; i < children.Count; i++)
				elements[i] = (XmlElement)children[i];
			return elements.Length == 0 ? null : elements;
		}
	}
}
