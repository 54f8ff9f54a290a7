using Dorsatix.Core.Common;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// Payload for UpdateCollection, which also carries the request context defined by
    /// IRequestContext.
    /// </summary>
    [XmlRootAttribute("UpdateCollection")]
    [MGPreGenSerializer]
    public class UpdateCollectionRequestData : UpdateCollectionDataBase, IRequestContext
    {
        #region constructors -----------------------------------------

        /// <summary>
        /// Every instance, including one created by the XML serializer, marks the base class for
        /// request-side serialization.
        /// </summary>
        public UpdateCollectionRequestData()
        {
            base.SetSerializationRequestFlag(true);
        }

        /// <summary>
        /// Chains to the default constructor so that the request flag is always set.
        /// </summary>
        public UpdateCollectionRequestData(String idoName) : this()
        {
            this.IDOName = idoName;
        }

        #endregion

        #region IRequestContext implementation -----------------------

        /// <summary>
        /// Sets the request context.
        /// </summary>
        /// <param name="initiatorName">The name of the object which initiated the request</param>
        public void SetContext(String initiatorName)
        {
            // Sets only the initiator name. The initiator type, source and target keep whatever
            // values they already had.
            this.initiatorName = initiatorName;
        }

        /// <summary>
        /// Sets the request context.
        /// </summary>
        /// <param name="initiatorName">The name of the object which initiated the request</param>
        /// <param name="initiatorType">The type of object which initiated the request</param>
        public void SetContext(String initiatorName, String initiatorType)
        {
            SetContext(initiatorName);
            this.initiatorType = initiatorType;
        }

        /// <summary>
        /// Sets the request context.
        /// </summary>
        /// <param name="initiatorName">The name of the object which initiated the request</param>
        /// <param name="initiatorType">The type of object which initiated the request</param>
        /// <param name="sourceName">The name of the object which is the source of data for this request</param>
        /// <param name="targetName">The name of the object which will receive the result of the request</param>
        public void SetContext(String initiatorName, String initiatorType, String sourceName, String targetName)
        {
            SetContext(initiatorName, initiatorType);
            this.sourceName = sourceName;
            this.targetName = targetName;
        }

        /// <summary>
        /// Sets the request context to indicate the request will not raise framework event notifications.
        /// </summary>
        public void SuppressFrameworkEvents()
        {
            this.SuppressFrameworkEvents(true);
        }

        /// <summary>
        /// Sets the request context to indicate the request will or will not raise framework event notifications.
        /// </summary>
        /// <param name="suppress">Indicates whether framework events should be suppressed.</param>
        public void SuppressFrameworkEvents(Boolean suppress)
        {
            // Suppression is recorded only by setting the initiator type to "FrameworkEvent".
            // Passing false sets it to an empty string, which overwrites any type set through
            // SetContext.
            if (suppress)
            {
                this.initiatorType = "FrameworkEvent";
            }
            else
            {
                this.initiatorType = String.Empty;
            }
        }

        #endregion

        #region Methods ----------------------------------------------

        public static UpdateCollectionRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(UpdateCollectionRequestData), xml) as UpdateCollectionRequestData;
        }

        public static UpdateCollectionRequestData FromRequestData(RequestData requestData)
        {
            return UpdateCollectionRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        
        #region IRequestContextImplementation ------------------------

        /// <summary>
        /// These members are implemented explicitly, so they are visible only through
        /// IRequestContext. They return null until the context is set.
        /// </summary>
        string IRequestContext.InitiatorType
        {
            get { return initiatorType; }
        }

        string IRequestContext.InitiatorName
        {
            get { return initiatorName; }
        }

        string IRequestContext.SourceName
        {
            get { return sourceName; }
        }

        string IRequestContext.TargetName
        {
            get { return targetName; }
        }

        #endregion

        #region fields -----------------------------------------------

        String initiatorType;
        String initiatorName;
        String sourceName;
        String targetName;

        #endregion
    }
}
