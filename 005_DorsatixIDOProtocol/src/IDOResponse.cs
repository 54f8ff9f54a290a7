/*
 * Carries the response header of an IDO call: a request type, a ResponseData holding the payload
 * as raw XML elements, and optional error text. A payload is attached either as an object, which
 * also copies its initiator, source and target context through SetContext, or as raw XML.
 * GetResponsePayload later hands the request type and the stored elements to PayloadFactory to
 * rebuild a typed payload. The RequestType enum is ignored by the serializer and travels as the
 * Type attribute through RequestTypeString.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Header for all IDO response messages.
	/// </summary>
	[MGPreGenSerializer, XmlRoot("ResponseHeader")]
	public class IDOResponse : HeaderBase
	{
		private RequestType requestType;
		private ResponseData responseData;
		private IDOResponseErrorInfo errorInfo;

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOResponse() : base()
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public IDOResponse(RequestType requestType) : this()
		{
			this.RequestType = requestType;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public IDOResponse(RequestType requestType, IRequestContext context) : this(requestType)
		{
			this.SetContext(context);
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public IDOResponse(RequestType requestType, PayloadBase payload) : this(requestType)
		{
			// The payload must not be null, because its serialization elements are read right
			// after its context is copied.
			this.SetResponsePayload(payload);
		}


		/// <summary>
		/// Data from response payload.
		/// </summary>
		public ResponseData ResponseData
		{
			get
			{
				// Created on first read, so the getter never returns null, even after null has
				// been assigned.
				if(responseData == null)
					responseData = new ResponseData();
				return responseData;
			}
			set
			{
				responseData = value;
			}
		}


		/// <summary>
		/// Return a strongly typed wrapper of the payload's serialization elements.
		/// </summary>
		public PayloadBase GetResponsePayload()
		{
			PayloadBase payload = null;

			try
			{
				payload = PayloadFactory.CreateResponsePayload(RequestType, ResponseData);
			}
			catch(Exception ex)
			{
				// When the factory fails, a non-empty ErrorInfo message is reported in place of
				// the factory's own exception text.
				if(ErrorInfo != null && !String.IsNullOrEmpty(ErrorInfo.Message))
					MGException.Throw(ErrorInfo.Message);
				else
					MGException.Throw(String.Format("Error in IDO response payload: {0}", MGException.ExtractMessages(ex)));
			}

			return payload;
		}


		public void SetResponsePayload(PayloadBase payload)
		{
			SetContext(payload);
			ResponseData.SerializationElements = payload.GetSerializationElements();
		}


		public void SetResponsePayload(string payloadXml)
		{
			XmlDocument doc = new XmlDocument();
			// With no resolver, external DTDs or entities named in the payload text are not
			// fetched.
			doc.XmlResolver = null;
			doc.LoadXml(payloadXml);
			if(doc.DocumentElement != null)
				ResponseData.SerializationElements = new XmlElement[] { doc.DocumentElement };
		}


		/// <summary>
		/// Request type.
		/// </summary>
		[XmlIgnore]
		public RequestType RequestType
		{
			get { return requestType; }
			set { requestType = value; }
		}


		[XmlAttribute("Type")]
		public string RequestTypeString
		{
			get { return this.RequestType.ToString(); }
			// Parsing ignores case, and a name that matches no RequestType member makes Enum.Parse
			// throw.
			set { this.RequestType = (RequestType)Enum.Parse(typeof(RequestType), value, true); }
		}


		/// <summary>
		/// Information for IDO operations where no responses are returned.
		/// </summary>
		[XmlElement("ErrorMessage")]
		public IDOResponseErrorInfo ErrorInfo
		{
			get { return errorInfo; }
			set { errorInfo = value; }
		}


		public static new IDOResponse FromXml(string xml)
		{
			return FromXml(typeof(IDOResponse), xml) as IDOResponse;
		}


		public static new IDOResponse FromFile(string path)
		{
			return FromFile(typeof(IDOResponse), path) as IDOResponse;
		}
	}
}
