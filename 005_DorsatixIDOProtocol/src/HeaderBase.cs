using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Base class for request/response header objects.
	/// </summary>
	public class HeaderBase : Dorsatix.Core.Common.XmlSerializableObject, IRequestContext
	{
		private string initiatorType = string.Empty;
		private string initiatorName = string.Empty;
		private string sourceName = string.Empty;
		private string targetName = string.Empty;

		protected HeaderBase()
		{
		}


		/// <summary>
		/// Type of Initiator
		/// </summary>
		public string InitiatorType
		{
			get
			{
				string iType = initiatorType;
				// An empty or null stored value falls back to the payload context, so a header
				// built from a payload reports the payload's initiator until one is set here.
				if(String.IsNullOrEmpty(iType) && PayloadContext != null)
					iType = PayloadContext.InitiatorType;
				return iType;
			}
			set{ initiatorType = value; }
		}

		/// <summary>
		/// Name of Initiator
		/// </summary>
		public string InitiatorName
		{
			get
			{
				string iName = initiatorName;
				if(String.IsNullOrEmpty(iName) && PayloadContext != null)
					iName = PayloadContext.InitiatorName;
				return iName;
			}
			set{ initiatorName = value; }
		}

		/// <summary>
		/// Name of Source
		/// </summary>
		public string SourceName
		{
			get
			{
				string sName = sourceName;
				if (String.IsNullOrEmpty(sName) && PayloadContext != null)
					sName = PayloadContext.SourceName;
				return sName;
			}
			set { sourceName = value; }
		}

		/// <summary>
		/// Name of Target
		/// </summary>
		public string TargetName
		{
			get
			{
				string tName = targetName;
				if (String.IsNullOrEmpty(tName) && PayloadContext != null)
					tName = PayloadContext.TargetName;
				return tName;
			}
			set { targetName = value; }
		}

		public void SetContext(PayloadBase payload)
		{
			// Uses the payload only if it implements IRequestContext; otherwise the cast yields
			// null and nothing changes.
			SetContext(payload as IRequestContext);
		}

		/// <summary>
		/// Sets header context information from any source that implements IRequestContext.
		/// </summary>
		public void SetContext(IRequestContext context)
		{
			// Empty is ok, so don't overwrite with Empty.
			if(context != null)
			{
				// Only null is skipped, so an empty string from the context does overwrite a value
				// already set here.
				if(context.InitiatorName != null)
					this.InitiatorName  = context.InitiatorName;
				if(context.InitiatorType != null)
					this.InitiatorType  = context.InitiatorType;
				if(context.SourceName != null)
					this.SourceName = context.SourceName;
				if(context.TargetName != null)
					this.TargetName = context.TargetName;
			}
		}

		/// <summary>
		/// Internal helper to return a payload as IRequestContext instance.
		/// </summary>
		internal virtual IRequestContext PayloadContext
		{
			// Derived headers override this to expose their payload; the base has none, so the
			// getters return only their own fields.
			get { return null; }
		}
	}
}
