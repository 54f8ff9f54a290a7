using System;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Error information for IDO operations where no responses are returned, and
	/// there is no alternate reporting via the Dorsatix notification mechanism.
	/// </summary>
	[XmlRoot("ErrorMessage"), MGPreGenSerializer]
	public class IDOResponseErrorInfo
	{
		private string errorMessage = string.Empty;
		private string errorItem = string.Empty;

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOResponseErrorInfo()
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOResponseErrorInfo(string errorMessage) : this()
		{
			this.errorMessage = errorMessage;
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOResponseErrorInfo(string errorMessage, string errorItem) : this(errorMessage)
		{
			this.errorItem = errorItem;
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public IDOResponseErrorInfo(System.Exception ex)
		{
			// Only the message text is kept; the error item stays empty and ex must not be null.
			errorMessage = ex.Message;
        }

		/// <summary>
		/// Message - the actual text of the error information.
		/// </summary>
		[XmlText]
		public string Message
		{
			get { return errorMessage; }
			set { errorMessage = value; }
		}


		/// <summary>
		/// Id identifying a data item causing the error.
		/// </summary>
		[XmlAttribute("ItemNo")]
		public string ErrorItem
		{
			get { return errorItem; }
			set { errorItem = value; }
		}
	}
}
