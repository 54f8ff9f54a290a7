using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
	/// OperationMessage.FromResponseData) and as its payload an instance of this class.
	/// </summary>
	[MGPreGenSerializerAttribute, XmlRootAttribute("ResponseData")]
	public class HeartbeatPulseResponseData : HeartbeatPulseDataBase
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public HeartbeatPulseResponseData()
            : base()
        {
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a HeartbeatPulseResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of HeartbeatPulseResponseData</param>
        /// <returns>An instance of HeartbeatPulseResponseData</returns>
		new public static HeartbeatPulseResponseData FromXml(string xml)
		{
            // The "as" cast yields null rather than throwing when the deserialized object is not a
            // HeartbeatPulseResponseData.
            return XmlSerializableObject.FromXml(typeof(HeartbeatPulseResponseData), xml) as HeartbeatPulseResponseData;
		}

		/// <summary>
		/// De-serialize the payload of a ResponseData object.
		/// </summary>
		/// <param name="responseData">A ResponseData object</param>
		/// <returns>An instance of HeartbeatPulseResponseData from the payload of the given ResponseData object</returns>
		public static HeartbeatPulseResponseData FromResponseData(ResponseData responseData)
		{
			// The payload's elements sit directly under ResponseData, the root name declared on this
			// class, so the full ToXml output of the response reads back as this type.
			return FromXml(responseData.ToXml());
		}

		#endregion
	}
}
