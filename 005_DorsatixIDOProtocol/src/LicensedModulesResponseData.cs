using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Reflection;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A single licensed module.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("Module")]
    public class LicensedModule : XmlSerializableObject
    {
        [XmlAttribute]
        public string Name = string.Empty;

        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public LicensedModule()
            : base()
        {
        }

        public LicensedModule(string name)
            : this()
        {
            Name = name;
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a LicensedModule object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of LicensedModule</param>
        /// <returns>An instance of LicensedModule</returns>
        public static LicensedModule FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LicensedModule), xml) as LicensedModule;
        }

        #endregion
    }

    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains a list
    /// of licensed modules.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("Modules")]
    public class LicensedModulesResponseData : PayloadBase
    {
        /// <summary>
        /// The list is untyped, so any object can be stored. The indexer's "as" cast returns null
        /// for anything that is not a LicensedModule.
        /// </summary>
        private ArrayList mModules = new ArrayList();

        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public LicensedModulesResponseData()
            : base()
        {
        }

        public int Count
        {
            get { return mModules.Count; }
        }

        public void Add(LicensedModule module)
        {
            mModules.Add(module);
        }

        [XmlIgnore]
        public LicensedModule this[int index]
        {
            // Out-of-range indexes throw from the ArrayList.
            get { return mModules[index] as LicensedModule; }
            set { mModules[index] = value; }
        }

        // Workaround for Xml serializer not being able to handle an array of objects (in this case LicensedModule)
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

                    // A scratch document whose root only hosts the fragments. Its own root element
                    // is never returned.
                    doc.LoadXml(@"<Modules/>");

                    XmlDocumentFragment frag;
                    foreach (LicensedModule item in mModules)
                    {
                        frag = doc.CreateDocumentFragment();
                        // Each module's own XML is parsed back into nodes, so the XML that ToXml
                        // produces must be well formed.
                        frag.InnerXml = item.ToXml();
                        doc.DocumentElement.AppendChild(frag);
                    }

                    // get list of nodes containing serialized Module elements

                    result = new XmlElement[Count];

                    // GetElementsByTagName searches every depth, so the result array only fits if
                    // exactly Count Module elements exist under the root.
                    XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName(@"Module");

                    foreach (XmlElement node in nodeList)
                    {
                        result[ii++] = node;
                    }
                }

                // With no modules this returns null, so nothing extra is written under Modules.
                return result;
            }
            set
            {
                // Under Mono the serializer first hands this setter a null, because the base class
                // has a catch-all attributes property.
                foreach (XmlElement ele in value ?? new XmlElement[0])
                {
                    // Each element is re-read through its outer XML. Modules are appended after
                    // any that already exist.
                    Add(LicensedModule.FromXml(ele.OuterXml));
                }

            }
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a LicensedModulesResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of LicensedModulesResponseData</param>
        /// <returns>An instance of LicensedModulesResponseData</returns>
        public static LicensedModulesResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LicensedModulesResponseData), xml) as LicensedModulesResponseData;
        }

        /// <summary>
        /// De-serialize the payload of a ResponseData object.
        /// </summary>
        /// <param name="responseData">A ResponseData object</param>
        /// <returns>An instance of LicensedModulesResponseData from the payload of the given ResponseData object</returns>
        public static LicensedModulesResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        #endregion
    }
}
