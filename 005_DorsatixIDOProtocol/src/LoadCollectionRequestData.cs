using Dorsatix.Core.Common;
using System;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// Payload for LoadCollection. It can carry nested LoadCollection requests, which are written
    /// as extra child elements, and it also carries the request context defined by IRequestContext.
    /// </summary>
    [XmlRootAttribute("LoadCollection")]
    [MGPreGenSerializer]
    public class LoadCollectionRequestData : LoadCollectionDataBase, IRequestContext
    {
        #region constructors -----------------------------------------

        public LoadCollectionRequestData()
        {
        }

        /// <summary>
        /// Takes the property list as a string and passes it to SetProperties on the existing
        /// PropertyList. The overload below takes a PropertyList and replaces the object instead.
        /// </summary>
        public LoadCollectionRequestData(String idoName, String propertyList, String filter, String orderBy, Int32 recordCap) : this()
        {
            this.IDOName = idoName;
            this.PropertyList.SetProperties(propertyList);
            this.Filter = filter;
            this.OrderBy = orderBy;
            this.RecordCap = recordCap;
        }

        public LoadCollectionRequestData(String idoName, PropertyList propertyList, String filter, String orderBy, Int32 recordCap) : this()
        {
            this.IDOName = idoName;
            this.PropertyList = propertyList;
            this.Filter = filter;
            this.OrderBy = orderBy;
            this.RecordCap = recordCap;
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
            // Passing false clears the initiator type to an empty string, which also discards any
            // type set earlier through SetContext.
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

        #region methods ----------------------------------------------

        public static LoadCollectionRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadCollectionRequestData), xml) as LoadCollectionRequestData;
        }

        public static LoadCollectionRequestData FromRequestData(RequestData requestData)
        {
            return LoadCollectionRequestData.FromXml(requestData.GetPayloadXml());
        }

        /// <summary>
        /// Nested requests are added without any check for null or duplicates.
        /// </summary>
        public void AddNestedRequest(LoadCollectionRequestData requestData)
        {
            nestedItems.Add(requestData);
        }

        /// <summary>
        /// Excluded from XML serialization because nested requests travel through
        /// SerializationElements instead.
        /// </summary>
        [XmlIgnore]
        public ICollection NestedRequests
        {
            get { return nestedItems; }
        }

        #endregion

        #region nesting ----------------------------------------------

        /// <summary>
        /// Catches any unknown child elements, which means every element not mapped to a member is
        /// read back as a nested request.
        /// </summary>
        [XmlAnyElement]
        public XmlElement[] SerializationElements
        {
            get
            {
                return this.GetNestedSerializationElements();
            }
            set
            {
                this.SetNestedSerializationElements(value);
            }
        }

        /// <summary>
        /// Returns null, not an empty array, when there are no nested requests, so no extra
        /// elements are written. Only the first element of each nested request's own serialization
        /// elements is used.
        /// </summary>
        XmlElement[] GetNestedSerializationElements()
        {
            XmlElement[] array = null;
            if (nestedItems != null && nestedItems.Count > 0)
            {
                Int32 index = 0;
                array = new XmlElement[nestedItems.Count];

                foreach (LoadCollectionDataBase requestData in nestedItems)
                {
                    array[index++] = requestData.GetSerializationElements()[0];
                }
            }
            return array;
        }

        /// <summary>
        /// Elements are read in only while the nested list is empty. A second assignment is
        /// therefore ignored, so repeated setter calls during deserialization cannot add duplicate
        /// entries.
        /// </summary>
        void SetNestedSerializationElements(XmlElement[] elements)
        {
            if (elements != null && nestedItems.Count == 0)
            {
                foreach (XmlElement element in elements)
                {
                    nestedItems.Add(this.FromElement(element));
                }
            }
        }

        /// <summary>
        /// Parses each element's outer XML as a complete LoadCollection request. The result is null
        /// if an element does not deserialize to that type.
        /// </summary>
        LoadCollectionDataBase FromElement(XmlElement element)
        {
            return LoadCollectionRequestData.FromXml(element.OuterXml);
        }

        #endregion
        
        #region IRequestContext implementation -----------------------

        /// <summary>
        /// These members are implemented explicitly, so they can be read only through an
        /// IRequestContext reference.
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
        ArrayList nestedItems = new ArrayList();

        #endregion
    }
}
