using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains a list
    /// of IDO names.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("IDONames")]
    public class GetIDONamesResponseData : PayloadBase
    {
        private string[] idoNames;

        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public GetIDONamesResponseData()
            : base()
        {
        }

        [XmlIgnore]
        public int Count
        {
            // A null array counts as zero names.
            get { return idoNames != null ? idoNames.Length : 0;  }
        }

        [XmlIgnore]
        public string[] IDONames
        {
            get { return idoNames; }
            set { idoNames = value; }
        }

        // Each IDO name is serialized as an element named after it
        [XmlAnyElement]
        public XmlElement[] SerializationElements
        {
            get
            {
                XmlElement[] result = null;

                if (Count > 0)
                {
                    // load serialized items into output document

                    XmlDocument doc = new XmlDocument();
                    int ii = 0;

                    doc.LoadXml(@"<IDONames/>");

                    foreach (string item in idoNames)
                    {
                        // Each name becomes an element tag. CreateElement throws XmlException for
                        // a name that is not a valid XML name, such as one with a space or a
                        // leading digit.
                        doc.DocumentElement.AppendChild(doc.CreateElement(item));
                    }

                    // get list of nodes containing the serialized name elements

                    result = new XmlElement[Count];

                    // "*" matches every descendant element. The names are leaf elements, so this
                    // yields exactly Count entries in the original order.
                    XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName(@"*");

                    foreach (XmlElement node in nodeList)
                    {
                        result[ii++] = node;
                    }
                }

                return result;
            }
            set
            {
                if (value != null && value.Length > 0)
                {
                    string[] list = new string[value.Length];
                    for (int i = 0; i < value.Length; i++)
                    {
                        // The name is read back from the tag, not from any content, so a round
                        // trip of "A","B" gives elements <A/><B/> and then "A","B" again.
                        list[i] = value[i].Name;
                    }
                    idoNames = list;
                }
                else
                    idoNames = null;
            }
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a GetIDONamesResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of GetIDONamesResponseData</param>
        /// <returns>An instance of GetIDONamesResponseData</returns>
        public static GetIDONamesResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(GetIDONamesResponseData), xml) as GetIDONamesResponseData;
        }

        /// <summary>
        /// De-serialize the payload of a ResponseData object.
        /// </summary>
        /// <param name="responseData">A ResponseData object</param>
        /// <returns>An instance of GetIDONamesResponseData from the payload of the given ResponseData object</returns>
        public static GetIDONamesResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        /// <summary>
        /// Get the list of XmlElement nodes that represent nodes of an XML document to serialize
        /// as part of this object (as opposed to XmlElement or XmlAttribute attributes which are processed
        /// internally to the serialization/de-serialization logic).  Returns the document element of this
        /// object's own XML.
        /// </summary>
        /// <returns>XmlElement[]</returns>
        public override XmlElement[] GetSerializationElements()
        {
            XmlElement[] result = null;

            XmlDocument doc = new XmlDocument();

            // The object is serialized and reparsed, so the single returned element is its
            // IDONames root with all the name children.
            doc.LoadXml(this.ToXml());

            if (doc.DocumentElement != null)
            {
                result = new XmlElement[1];
                result[0] = doc.DocumentElement;
            }

            return result;
        }
        #endregion
    }
}
