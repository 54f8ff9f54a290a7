/*
 * Response payload for saving global objects: a success flag, an error message and a string table
 * name, read from XML rooted at SaveGlobalObjects.
 */
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("SaveGlobalObjects")]
    [MGPreGenSerializerAttribute]
    public class SaveGlobalObjectsResponseData : PayloadBase
    {
        /// <summary>
        /// None of the fields is initialized, so Success starts false and both strings start null.
        /// </summary>
        string stringTableName;
        private bool success;
        private string errorMessage;

        public SaveGlobalObjectsResponseData()
        {
            
        }
            
        /// <summary>
        /// Declared static new, like the form save response. It parses via
        /// XmlSerializableObject.FromXml and returns null through as on a type mismatch.
        /// </summary>
        public static new SaveGlobalObjectsResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveGlobalObjectsResponseData), xml) as SaveGlobalObjectsResponseData;
        }

        /// <summary>
        /// Hands the output of GetPayloadXml to FromXml.
        /// </summary>
        public static SaveGlobalObjectsResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        public bool Success
        {
            get
            {
                return this.success;
            }
            set
            {
                this.success = value;
            }
        }
        public string ErrorMessage
        {
            get
            {
                return this.errorMessage;
            }
            set
            {
                this.errorMessage = value;
            }
        }

        public string StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }
    }
}
