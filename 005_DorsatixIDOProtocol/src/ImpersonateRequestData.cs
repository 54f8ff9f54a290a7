/*
 * Request payload for impersonation, bound to the XML root Impersonate, carrying a user name, a
 * LogonPassword and an attach-session identifier. FromRequestData pulls the payload XML from the
 * envelope and FromXml deserializes it into this type.
 */
using Dorsatix.Core.Common;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("Impersonate")]
    public class ImpersonateRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public ImpersonateRequestData()
        {
        }

        #endregion

        #region properties -------------------------------------------

        /// <summary>
        /// The XML element is named UserID, so the property name UserName never appears on the
        /// wire.
        /// </summary>
        [XmlElementAttribute("UserID")]
        public String UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public LogonPassword Password
        {
            get { return password; }
            set { password = value; }
        }

        #endregion

        #region methods ----------------------------------------------

        public static ImpersonateRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(ImpersonateRequestData), xml) as ImpersonateRequestData;
        }

        public static ImpersonateRequestData FromRequestData(RequestData requestData)
        {
            return ImpersonateRequestData.FromXml(requestData.GetPayloadXml());
        }

        public string AttachSessionID
        {
            get { return attachSessionID; }
            set { attachSessionID = value; }
        }

        #endregion

        #region fields -----------------------------------------------

        /// <summary>
        /// All three fields start non-null, so a new instance has an empty password object and
        /// empty strings rather than nulls.
        /// </summary>
        LogonPassword password = new LogonPassword();
        String userName = String.Empty;
        String attachSessionID = String.Empty;

        #endregion
    }
}
