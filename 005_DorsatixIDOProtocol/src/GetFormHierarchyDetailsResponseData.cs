/*
 * Payload carrying one FormHierarchyDetails value, read back from XML whose root element is
 * GetFormHierarchyDetails.
 */
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializerAttribute]
    [XmlRoot("GetFormHierarchyDetails")]
    public class GetFormHierarchyDetailsResponseData : PayloadBase
    {
        public GetFormHierarchyDetailsResponseData()
            : base()
        {
        }

        /// <summary>
        /// Deserializes through XmlSerializableObject and casts with as, so a result of any other
        /// type comes back as null instead of throwing.
        /// </summary>
        public static GetFormHierarchyDetailsResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(GetFormHierarchyDetailsResponseData), xml) as GetFormHierarchyDetailsResponseData;
        }

        /// <summary>
        /// Unwraps the payload XML of a ResponseData and hands it to FromXml.
        /// </summary>
        public static GetFormHierarchyDetailsResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        public FormHierarchyDetails HierarchyDetails { get; set; }
    }
}
