/*
 * Maps the update-collection and invoke messages onto classes for XmlSerializer. Fields become
 * child elements named after the field unless marked as attributes or text. Each request class
 * inherits the ProtocolVersion and SessionID attributes from IDOEnvelope and is rooted at
 * IDORequest. Each response class has the same attributes and is rooted at IDOResponse. Both kinds
 * of response share the generic IDOResponseHeader, whose ErrorMessage text lands in
 * IDOErrorInfo.Message. The typed GetWebResponse overload in IDOClient serializes one of these
 * requests and reads back one of these responses. PropertyInfo and IDODataType carry property
 * metadata instead of wire content.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace InventoryImporter
{
    // The IDO request service's messages, as the importer sends and reads them: the same
    // envelope as the service's protocol (IDORequest/RequestHeader/RequestData and
    // IDOResponse/ResponseHeader/ResponseData, errors in ErrorMessage).

    public class IDOEnvelope
    {
        [XmlAttribute] public string ProtocolVersion;
        [XmlAttribute] public string SessionID;
    }

    /// <summary>
    /// XmlRoot makes the serializer write and expect an IDORequest element, not one named after the
    /// class.
    /// </summary>
    [XmlRoot("IDORequest")]
    public class UpdateCollectionRequest : IDOEnvelope
    {
        public UpdateCollectionRequestHeader RequestHeader;
    }

    public class UpdateCollectionRequestHeader
    {
        public string InitiatorType;
        public string InitiatorName;
        public string SourceName;
        public string TargetName;
        /// <summary>
        /// Type is the header's attribute, as in the envelope Request builds, while the initiator
        /// and source names go out as child elements.
        /// </summary>
        [XmlAttribute] public string Type;
        public UpdateCollectionRequestData RequestData;
    }

    public class UpdateCollectionRequestData
    {
        public UpdateCollectionRequestDataUpdateCollection UpdateCollection;
    }

    public class UpdateCollectionRequestDataUpdateCollection
    {
        [XmlAttribute] public string Name;
        public string LinkBy;
        public string CollectionID;
        [XmlAttribute] public string RefreshAfterUpdate;
        /// <summary>
        /// The Items element is read into ItemList; a null ItemList writes no Items element at all.
        /// </summary>
        [XmlElement("Items")] public UpdateCollectionRequestDataItems ItemList;
    }

    public class UpdateCollectionRequestDataItems
    {
        /// <summary>
        /// XmlElement on a list writes each entry as an Item element directly under Items, with no
        /// extra wrapper.
        /// </summary>
        [XmlElement("Item")] public List<UpdateCollectionRequestDataItem> Items;
    }

    public class UpdateCollectionRequestDataItem
    {
        [XmlAttribute] public string ItemNo;
        [XmlAttribute] public string UseKeys;
        [XmlAttribute] public string ID;
        [XmlAttribute] public string Action;
        /// <summary>
        /// XmlArray adds a Properties wrapper, and each entry inside it is a Property element.
        /// </summary>
        [XmlArray("Properties"), XmlArrayItem("Property")] public List<UpdateCollectionRequestDataItemProperty> Properties;
    }

    public class UpdateCollectionRequestDataItemProperty
    {
        [XmlAttribute] public string Name;
        [XmlAttribute] public string Modified;
        /// <summary>
        /// The value is the element's text, so a Property reads as an element with Name and
        /// Modified attributes and the value between its tags.
        /// </summary>
        [XmlText] public string Value;
    }

    public class IDOErrorInfo
    {
        [XmlText] public string Message;
    }

    public class IDOResponseHeader<TData>
    {
        [XmlElement("ErrorMessage")] public IDOErrorInfo ErrorInfo;
        public TData ResponseData;
    }

    [XmlRoot("IDOResponse")]
    public class UpdateCollectionResponse : IDOEnvelope
    {
        public IDOResponseHeader<UpdateCollectionResponseData> ResponseHeader;
    }

    public class UpdateCollectionResponseData
    {
        public UpdateCollectionResponseDataUpdateCollection UpdateCollection;
    }

    public class UpdateCollectionResponseDataUpdateCollection
    {
        [XmlAttribute] public string Name;
        public string CollectionID;
        [XmlElement("Items")] public UpdateCollectionResponseDataItems ItemList;
    }

    public class UpdateCollectionResponseDataItems
    {
        [XmlElement("Item")] public List<UpdateCollectionResponseDataItem> Items;
    }

    public class UpdateCollectionResponseDataItem
    {
        [XmlAttribute] public string ItemNo;
        [XmlAttribute] public string ID;
        /// <summary>
        /// Returned properties reuse the request's property class, so they have the same Name,
        /// Modified and text shape.
        /// </summary>
        [XmlArray("Properties"), XmlArrayItem("Property")] public List<UpdateCollectionRequestDataItemProperty> Properties;
        /// <summary>
        /// An item may carry its own UpdateCollection, read with the same class, so nested results
        /// can go any number of levels deep.
        /// </summary>
        [XmlElement("UpdateCollection")] public UpdateCollectionResponseDataUpdateCollection NestedUpdate;
    }

    [XmlRoot("IDORequest")]
    public class InvokeRequest : IDOEnvelope
    {
        public InvokeRequestHeader RequestHeader;
    }

    public class InvokeRequestHeader
    {
        [XmlAttribute] public string Type;
        public InvokeRequestData RequestData;
    }

    public class InvokeRequestData
    {
        public string Name;
        public string Method;
        [XmlElement("Parameters")] public InvokeRequestParameters ParameterList;
    }

    public class InvokeRequestParameters
    {
        [XmlElement("Parameter")] public List<InvokeRequestParameter> Parameters;
    }

    /// <summary>
    /// Parameters are positional: each has no name, only its text and a ByRef attribute.
    /// </summary>
    public class InvokeRequestParameter
    {
        [XmlAttribute] public string ByRef;
        [XmlText] public string Value;
    }

    [XmlRoot("IDOResponse")]
    public class InvokeResponse : IDOEnvelope
    {
        public IDOResponseHeader<InvokeResponseData> ResponseHeader;
    }

    public class InvokeResponseData
    {
        /// <summary>
        /// The reply's parameters use the request's classes, so they are read by position in the
        /// same order they were sent.
        /// </summary>
        public InvokeRequestParameters Parameters;
    }

    /// <summary>
    /// GetDorsatixDataTypeInternal in IDOClient returns these values from a property's data type
    /// name.
    /// </summary>
    public enum IDODataType
    {
        String,
        Date,
        Decimal,
        Integer,
        Guid,
        Object
    }

    /// <summary>
    /// A property of a collection, from the service's IdoProperties.
    /// </summary>
    public class PropertyInfo
    {
        /// <summary>
        /// GetPropertyList fills all three fields from the IdoProperties rows.
        /// </summary>
        public string Name;
        public string DataType;
        public bool IsKey;
    }
}
