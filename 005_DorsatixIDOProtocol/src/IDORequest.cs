using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// The envelope contains a collection of requests to execute an IDO operation
  /// </summary>
  [XmlRoot(ElementName="IDORequest", Namespace=null)]
  [MGPreGenSerializerAttribute]
  public class IDORequestEnvelope : EnvelopeBase
  {
    IDORequestCollection idoRequests = new IDORequestCollection();

   #region Constructor...
   public IDORequestEnvelope()
    { 
    }

    public IDORequestEnvelope(string sessionID) : this()
    {
      SessionID = sessionID;
    }
    /// <summary>
    /// The Guid is written with the normalized string format so it matches session IDs issued as
    /// text.
    /// </summary>
    public IDORequestEnvelope(Guid sessionID) : this(TextUtil.FormatNormalizedString(sessionID))
    { 
    }
    #endregion
   
    /// <summary>
    /// Collection of request objects 
    /// </summary>
    [XmlIgnore]
    public IDORequestCollection Requests { get { return idoRequests; } }

    /// <summary>
    /// Used to produce a custom result in the serialized XML for the Requests collection so the output is similar to
    /// A series of IDORequest nodes as children of the IDORequest node, not wrapped inside an <Items> node
    /// </summary>
    [XmlAnyElement]
    public XmlElement[] SerializationElements
    {
      get
      {
        return this.idoRequests.GetSerializationElements();
      }
      set
      {
        this.idoRequests.SetSerializationElements(value);
      }
    }

    /// <summary>
    /// Return class instance hydrating an XML representation of an IDORequest instance
    /// </summary>
    public static IDORequestEnvelope FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(IDORequestEnvelope), xml) as IDORequestEnvelope;
    }

    /// <summary>
    /// Return class instance hydrating an XML representation of an IDORequest instance read from a stream
    /// </summary>
    public static IDORequestEnvelope FromXml(Stream xmlStream)
    {
      return XmlSerializableObject.GetClassSerializer(typeof(IDORequestEnvelope)).Deserialize(xmlStream) as IDORequestEnvelope;
    }

    /// <summary>
    /// Return class instance hydrating an XML representation of an IDORequest instance stored in a file
    /// </summary>
    public static IDORequestEnvelope FromFile(string path)
    {
      return XmlSerializableObject.FromFile(typeof(IDORequestEnvelope), path) as IDORequestEnvelope;
    }
  }

  /// <summary>
  /// A collection of IDO requests that execute in the order they are provided
  /// </summary>
  [MGPreGenSerializerAttribute]
  public class IDORequestCollection : List<IDORequest>
  { 
    /// <summary>
    /// Adds a new IDO request to the collection
    /// </summary>
    /// <param name="requestType">The request type</param>
    /// <returns>Returns newly created IDO request</returns>
    public IDORequest Add(RequestType requestType)
    {
      IDORequest newRequest = new IDORequest(requestType);
      base.Add(newRequest);
      return newRequest;
    }

    public IDORequest Add(RequestType requestType, PayloadBase requestPayload)
    { 
      IDORequest newRequest = Add(requestType);
      newRequest.SetRequestPayload(requestPayload);
      return newRequest;
    }

    /// <summary>
    /// Return a collection of serialized XML nodes that get included in the ResutData element of serialized data
    /// </summary>
    /// <returns>array of xml elements</returns>
    public XmlElement[] GetSerializationElements()
    {
      XmlElement[] ret = null;

      if (this.Count > 0)
      {
        XmlDocument xmlDoc = new XmlDocument();
        int element = 0;
        // A temporary root is needed because fragments can only be parsed into elements within a
        // document. The returned elements stay attached to this root.
        xmlDoc.LoadXml("<IDORequest/>");
        XmlDocumentFragment xmlDocFrag;
        ret = new XmlElement[this.Count];

        foreach(IDORequest request in this)
        {
          xmlDocFrag = xmlDoc.CreateDocumentFragment();
          // Each request is serialized separately and parsed back as an element, so the envelope
          // holds its requests as direct children without a wrapping element.
          xmlDocFrag.InnerXml = request.ToXml();
          ret[element++] = xmlDoc.DocumentElement.AppendChild(xmlDocFrag) as XmlElement;
        }
      }
      return ret;
    }
  
    /// <summary>
    /// Clears the current list and stores the request list specified.
    /// </summary>
    /// <param name="requestHeaders">request list to set</param>
    public void SetSerializationElements(XmlElement[] requestHeaders)
    {
      // Deserialization replaces the current requests; it does not append to them.
      this.Clear();
      if (requestHeaders != null)
      {
        for (int i = 0; i < requestHeaders.Length; i++)
        {
          base.Add(IDORequest.FromXml(requestHeaders[i].OuterXml));
        }
      }
    }
  }

  /// <summary>
  /// Requests to perform IDO operations are serialized as IDORequest instances and sent sequentially to the IDO server
  /// </summary>
  [MGPreGenSerializerAttribute]
  [XmlRoot("RequestHeader")]
  public class IDORequest : HeaderBase
  {
    RequestType requestType;
    RequestData requestData;
  
    public IDORequest()
    {
    }

    public IDORequest(RequestType requestType) : this()
    {
      this.RequestType = requestType;
    }

    public IDORequest(RequestType requestType, PayloadBase requestPayload) : this(requestType)
    {
      this.SetRequestPayload(requestPayload);
    }

    /// <summary>
    /// Request parameter values are stored in this structure
    /// </summary>
    public RequestData RequestData 
    { 
      get 
      {
        if (requestData == null)
        {
          requestData = new RequestData(); 
        }
        return requestData;
      }
      set
      {
        this.requestData = value;
      }
    }

    /// <summary>
    /// Return an instance of the Request payload based on the types and raw data previously received or provided for this IDORequest
    /// </summary>
    /// <returns>An object that is an instance of the payload type specified in the RequestType property and populated with values provided in this instance</returns>
    public PayloadBase GetRequestPayload()
    {
      return PayloadFactory.CreateRequestPayload(this.RequestType, this.RequestData);
    }

    /// <summary>
    /// Set the payload for this IDORequest to send.
    /// 
    /// Check to ensure the request type has been set as needed BEFORE calling this method
    /// 
    /// Any old request data payload values are replaced and the old RequestID is updated to the 
    /// ID value assigned in the payload.
    /// </summary>
    /// <param name="payload">the payload object instance to store</param>
    public void SetRequestPayload(PayloadBase payload)
    {
      // The context must be set before the payload is serialized, so that RequestType is already
      // in place, as the summary above requires.
      this.SetContext(payload);
      this.RequestData.SerializationElements = payload.GetSerializationElements();      
    }

    /// <summary>
    /// The type of operation to perform on an IDO server
    /// </summary>
    [XmlIgnore]
    public RequestType RequestType
    {
      get { return this.requestType; }
      set { this.requestType = value; }
    }

    /// <summary>
    /// The "XmlIgnore" property is used as an internal enum, the "XmlAttribute" property is used to serialize the value
    /// as a string that represents the request type.  
    /// 
    /// Other Dorsatix framework components don't use enumerated serialization values
    /// for XmlAttribute tags but this is handled differently for historical reasons (or a lack
    /// of consistency depending on how you see it.)
    /// </summary>
    [XmlAttribute("Type")]
    public string RequestTypeString
    {
      get
      {
        return this.requestType.ToString();
      }
      set
      {
        // Parsing ignores case. An unknown name throws ArgumentException during deserialization.
        this.requestType = (RequestType)Enum.Parse(typeof(RequestType), value, true);
      }
    }

    /// <summary>
    /// Return a class instance hydrating its contents from an XML string that represents a IDORequest
    /// </summary>
    /// <param name="xml">serialized IDORequest XML</param>
    public static IDORequest FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(IDORequest), xml) as IDORequest;
    }

    /// <summary>
    /// Return a class instance hydrating its contents from a file that holds a serialized IDORequest
    /// </summary>
    /// <param name="path">path of the file holding serialized IDORequest XML</param>
    public static IDORequest FromFile(string path)
    {
      return XmlSerializableObject.FromFile(typeof(IDORequest), path) as IDORequest;
    }
    
  }
}
