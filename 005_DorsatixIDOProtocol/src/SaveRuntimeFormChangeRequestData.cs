/*
 * Request payload that saves or deletes one RuntimeFormChange, bound to the XML root
 * SaveRuntimeFormChange; FromRequestData extracts the payload XML and FromXml deserializes it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [XmlRootAttribute("SaveRuntimeFormChange")]
    [MGPreGenSerializer]
    public class SaveRuntimeFormChangeRequestData : PayloadBase
    {
        public SaveRuntimeFormChangeRequestData()
        {
        }

        public Boolean DeleteChange
        {
            get;
            set;
        }

        public RuntimeFormChange RuntimeChange
        {
            get;
            set;
        }

        public static SaveRuntimeFormChangeRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveRuntimeFormChangeRequestData), xml) as SaveRuntimeFormChangeRequestData;
        }

        public static SaveRuntimeFormChangeRequestData FromRequestData(RequestData requestData)
        {
            return SaveRuntimeFormChangeRequestData.FromXml(requestData.GetPayloadXml());
        }

        /// <summary>
        /// Follows XmlSerializer's ShouldSerialize naming pattern: DeleteChange is written only
        /// when true, and a payload without it reads back as false.
        /// </summary>
        public bool ShouldSerializeDeleteChange()
        {
            return this.DeleteChange;
        }

    }
}
