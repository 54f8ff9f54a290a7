/*
 * Response payload for saving a runtime form change, with a success flag and an error message. Its
 * XML root is SaveRuntimeFormChanges, which is plural, unlike the class name.
 */
using System;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("SaveRuntimeFormChanges")]
    [MGPreGenSerializerAttribute]
    public class SaveRuntimeFormChangeResponseData : PayloadBase
    {

        public SaveRuntimeFormChangeResponseData()
            : base()
        {
        }

        public static SaveRuntimeFormChangeResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveRuntimeFormChangeResponseData), xml) as SaveRuntimeFormChangeResponseData;
        }

        public static SaveRuntimeFormChangeResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        /// <summary>
        /// Auto-properties with no initializers, so Success is false and ErrorMessage is null until
        /// set or read from XML.
        /// </summary>
        public bool Success { get; set; }
        public String ErrorMessage { get; set; }
    }
}
