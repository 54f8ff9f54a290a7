/*
 * Payload holding a FormHierarchyMap, deserialized from XML whose root element is
 * GetFormHierarchy.
 */
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("GetFormHierarchy")]
    [MGPreGenSerializerAttribute]
    public class GetFormHierarchyResponseData : PayloadBase
    {
        public GetFormHierarchyResponseData()
            : base()
        {
        }

        public static GetFormHierarchyResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(GetFormHierarchyResponseData), xml) as GetFormHierarchyResponseData;
        }

        /// <summary>
        /// Takes the payload XML from the ResponseData and parses it with FromXml; the as cast
        /// there yields null for a mismatched type.
        /// </summary>
        public static GetFormHierarchyResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        public FormHierarchyMap HierarchyMap { get; set; }
    }
}
