using System;
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains the result
    /// of an UpdateCollection.  It also contains the key for an Insert.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRoot("UpdateCollection")]
    public class UpdateCollectionResponseData : UpdateCollectionDataBase
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public UpdateCollectionResponseData()
            : base()
        {
            // Marks this object as a response rather than a request for serialization purposes.
            this.SetSerializationRequestFlag(false);
        }

        /// <summary>
        /// Copy constructor - create an object whose properties are initialized from another object
        /// of the same class.
        /// </summary>
        /// <param name="initFrom">Object to initialize properties from</param>
        public UpdateCollectionResponseData(UpdateCollectionDataBase initFrom)
            : base()
		{
			this.InitFrom(initFrom);
		}

        /// <summary>
        /// Merge the contents of the given response data object into this response object by appending
        /// clones of its items.
        /// </summary>
        /// <param name="copyFromRequest"></param>
        public void Merge(UpdateCollectionResponseData copyFromRequest)
        {
            foreach (IDOUpdateItem copyItem in copyFromRequest.Items)
            {
                // Clones are added, so later changes to the source items do not reach this
                // response.
                this.Items.Add(copyItem.Clone());
            }
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a UpdateCollectionResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of UpdateCollectionResponseData</param>
        /// <returns>An instance of UpdateCollectionResponseData</returns>
        public static UpdateCollectionResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(UpdateCollectionResponseData), xml) as UpdateCollectionResponseData;
        }

        /// <summary>
        /// De-serialize the payload of a ResponseData object.
        /// </summary>
        /// <param name="responseData">A ResponseData object</param>
        /// <returns>An instance of UpdateCollectionResponseData from the payload of the given ResponseData object</returns>
        public static UpdateCollectionResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        #endregion
    }
}
