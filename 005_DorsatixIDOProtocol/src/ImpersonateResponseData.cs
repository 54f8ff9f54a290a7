using System.Text;
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains
    /// the result of an impersonation request.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("Impersonate")]
    public class ImpersonateResponseData : PayloadBase
    {
        /// <summary>
        /// Flag to let us know if the impersonation succeeded
        /// </summary>
        private OpenSessionResult openSessionResult = OpenSessionResult.UnknownFailure;

        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public ImpersonateResponseData()
        {
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a ImpersonateResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of ImpersonateResponseData</param>
        /// <returns>An instance of ImpersonateResponseData</returns>
        public static ImpersonateResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(ImpersonateResponseData), xml) as ImpersonateResponseData;
        }

        /// <summary>
        /// De-serialize the payload of a ResponseData object.
        /// </summary>
        /// <param name="responseData">A ResponseData object</param>
        /// <returns>An instance of ImpersonateResponseData from the payload of the given ResponseData object</returns>
        public static ImpersonateResponseData FromResponseData(ResponseData responseData)
        {
            // Unlike the session responses, this reads only the payload XML, whose root must be
            // Impersonate.
            return FromXml(responseData.GetPayloadXml());
        }

        #endregion

        #region Accessor methods
        /// <summary>
        /// Public and not ignored, so the enum member name is serialized. The default
        /// UnknownFailure is sent when nothing sets it.
        /// </summary>
        public OpenSessionResult ImpersonateResult
        {
            get
            {
                return this.openSessionResult;
            }
            set
            {
                this.openSessionResult = value;
            }
        }

        #endregion Accessor methods

    }
}
