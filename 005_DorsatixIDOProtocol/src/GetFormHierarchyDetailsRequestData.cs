/*
 * Request payload naming a form, its load options and a scope, mapped to XML under the root
 * element GetFormHierarchyDetails. FromRequestData takes the payload XML out of a RequestData
 * envelope and passes it to FromXml, which deserializes it with XmlSerializableObject and casts
 * the result to this type.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [XmlRootAttribute("GetFormHierarchyDetails")]
    [MGPreGenSerializer]
    public class GetFormHierarchyDetailsRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public GetFormHierarchyDetailsRequestData()
        {
        }

        #endregion
        #region properties -------------------------------------------

        public String FormName
        {
            get;
            set;
        }

        public FormLoadOptions Options
        {
            get;
            set;
        }

        #endregion

        #region methods ----------------------------------------------

        public static GetFormHierarchyDetailsRequestData FromXml(String xml)
        {
            // The as cast gives null, not an exception, when the deserialized object is of another
            // type.
            return XmlSerializableObject.FromXml(typeof(GetFormHierarchyDetailsRequestData), xml) as GetFormHierarchyDetailsRequestData;
        }

        public static GetFormHierarchyDetailsRequestData FromRequestData(RequestData requestData)
        {
            return GetFormHierarchyDetailsRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        public ScopeInfo ScopeInfo = ScopeInfo.Default;
    }
}
