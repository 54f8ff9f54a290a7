/*
 * Writes XML like XmlTextWriter, except that WriteStartDocument does nothing, so no XML
 * declaration is emitted.
 */
using System.IO;
using System.Xml;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Summary description for PropertyInfoXmlTextWriter.
	/// </summary>
	internal class PropertyInfoXmlTextWriter : XmlTextWriter
	{

		public PropertyInfoXmlTextWriter(TextWriter w)
			: base(w)
		{
		}

		public override void WriteStartDocument()
		{
		}
	}
}
