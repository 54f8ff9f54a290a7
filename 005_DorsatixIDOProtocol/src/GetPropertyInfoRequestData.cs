/*
 * Request payload for property information, bound to the XML root GetPropertyInfo and built on
 * GetPropertyInfoDataBase. It can be filled two ways: FromXml and FromRequestData deserialize the
 * whole payload, while the RequestData constructor reads just one attribute from the envelope's
 * first serialization element.
 */
using Dorsatix.Core.Common;
using System;
using System.Xml;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("GetPropertyInfo")]
    public class GetPropertyInfoRequestData : GetPropertyInfoDataBase
    {
        #region constructors -----------------------------------------

        public GetPropertyInfoRequestData()
        {
        }

        /// <summary>
        /// Only IDOName is set here; every other inherited member keeps the value the parameterless
        /// constructor gives it.
        /// </summary>
        public GetPropertyInfoRequestData(RequestData requestData) : this()
        {
            if (requestData.SerializationElements.Length > 0)
            {
                XmlElement element = requestData.SerializationElements[0];
                // An element with any other name is ignored, as is a missing Name attribute.
                if (element.Name == "GetPropertyInfo")
                {
                    XmlAttribute nameAttribute = element.Attributes["Name"];
                    if (nameAttribute != null)
                    {
                        IDOName = nameAttribute.Value;
                    }
                }
            }
        }

        #endregion

        #region methods ----------------------------------------------

        public static GetPropertyInfoRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml( typeof(GetPropertyInfoRequestData), xml ) as GetPropertyInfoRequestData;
        }

        public static GetPropertyInfoRequestData FromRequestData(RequestData requestData)
        {
            return GetPropertyInfoRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion
    }
}
