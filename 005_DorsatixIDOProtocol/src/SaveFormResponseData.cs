/*
 * Response payload for a form save: the form name, a success flag and an error message, read from
 * XML rooted at SaveForm.
 */
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("SaveForm")]
    [MGPreGenSerializerAttribute]
    public class SaveFormResponseData : PayloadBase
    {
        /// <summary>
        /// These fields have no initializers, so a new instance has Success false and null FormName
        /// and ErrorMessage until they are set or deserialized.
        /// </summary>
        private string formName;
        private bool success;
        private string errorMessage;

        public SaveFormResponseData()
        {
        }

        /// <summary>
        /// Declared static new, hiding any inherited static member with the same signature. It
        /// parses through XmlSerializableObject and, through as, returns null when the result is
        /// another type.
        /// </summary>
        public static new SaveFormResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveFormResponseData), xml) as SaveFormResponseData;
        }

        public static SaveFormResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        public string FormName
        {
            get
            {
                return formName;
            }
            set
            {
                this.formName = value;
            }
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
    }
}
