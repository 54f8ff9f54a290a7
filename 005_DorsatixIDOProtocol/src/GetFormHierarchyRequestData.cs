/*
 * Request payload with the same members as the hierarchy-details request (form name, load options,
 * scope) but bound to the XML root element GetFormHierarchy, so the two differ only in their root
 * name. FromRequestData extracts the envelope's payload XML and FromXml deserializes and casts it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [XmlRootAttribute("GetFormHierarchy")]
    [MGPreGenSerializer]
    public class GetFormHierarchyRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public GetFormHierarchyRequestData()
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

        public static GetFormHierarchyRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(GetFormHierarchyRequestData), xml) as GetFormHierarchyRequestData;
        }

        public static GetFormHierarchyRequestData FromRequestData(RequestData requestData)
        {
            return GetFormHierarchyRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        /// <summary>
        /// Starts at ScopeInfo.Default, which stays in place when the incoming XML carries no
        /// scope.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;
    }
}
