using Dorsatix.Core.Common;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// Payload for method invocation. Unlike the other requests, its root element is "RequestData".
    /// </summary>
    [XmlRootAttribute("RequestData")]
    [MGPreGenSerializer]
    public class InvokeRequestData : InvokeDataBase, IRequestContext
    {
        #region Constructors -----------------------------------------

        public InvokeRequestData()
        {
        }

        #endregion

        #region Methods ----------------------------------------------

        public static InvokeRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(InvokeRequestData), xml) as InvokeRequestData;
        }

        /// <summary>
        /// Deserializes the whole RequestData XML rather than the payload XML, which matches the
        /// "RequestData" root element used by this type.
        /// </summary>
        public static InvokeRequestData FromRequestData(RequestData requestData)
        {
            return InvokeRequestData.FromXml(requestData.ToXml());
        }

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
            // Passing false sets it to an empty string and replaces any type set earlier.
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

        #region IRequestContext implementation -----------------------

        /// <summary>
        /// These members are implemented explicitly and return null until SetContext is called.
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
