/*
 * Reads and writes the XML payload that lists configurations, held as a ConfigurationInfoList of
 * ConfigurationInfo records that each serialize as a Config element. Incoming text is parsed
 * either by FromXml, which collects Config elements from the whole document, or by XmlSerializer
 * through the XmlAnyElement property, whose setter fills the list only while it is still empty. On
 * output, each record's own XML is parsed under a scratch root element and that root's child
 * elements are handed back to the serializer. ConfigurationInfo keeps its flags as bools but
 * writes them as "0"/"1" text. RegionalSettings is a plain holder whose element-mapped string
 * properties turn null into an empty string.
 */
using System;
using System.Xml;
using System.Text;
using System.Xml.Serialization;
using System.Collections.Generic;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	[MGPreGenSerializer, XmlRoot("ResponseData")]
	public class GetConfigurationsResponseData : PayloadBase
	{
		private ConfigurationInfoList mConfigurations = new ConfigurationInfoList();
		
		public GetConfigurationsResponseData(){}
		
		public static GetConfigurationsResponseData FromXml(string xml)
		{
			XmlDocument inDoc = new XmlDocument();
			inDoc.LoadXml(xml);

			GetConfigurationsResponseData data = new GetConfigurationsResponseData();
			// GetElementsByTagName searches every descendant of the root, not only direct
			// children, so nested Config elements also become entries. If there are none, the
			// result has an empty list.
			foreach(XmlElement elem in inDoc.DocumentElement.GetElementsByTagName("Config"))
			{
				data.Configurations.Add(ConfigurationInfo.FromXml(elem.OuterXml));
			}
			return data;
		}

		public static GetConfigurationsResponseData FromResponseData(ResponseData responseData)
		{
			// The response is rendered to XML text and parsed again, so only what
			// ResponseData.ToXml writes reaches the result.
			return GetConfigurationsResponseData.FromXml(responseData.ToXml());
		}
		
		/// <summary>
		/// Returns null rather than an empty array when there are no configurations. For example,
		/// two records give a two-element array holding their Config elements in list order.
		/// </summary>
		public override XmlElement[] GetSerializationElements()
		{
			XmlElement[] output = null;
			
			// Create the RequestData XML document and root element //
			
			XmlDocument xmlDoc = new XmlDocument();
			// The RequestData root only serves as a container; its name never reaches the output,
			// because only its children are returned.
			xmlDoc.LoadXml("<RequestData/>");

			foreach (ConfigurationInfo c in this.mConfigurations)
			{
				// A fragment parses the record's XML text into nodes owned by xmlDoc, which is
				// what lets them be appended to its root.
				XmlDocumentFragment frag = xmlDoc.CreateDocumentFragment();	
				frag.InnerXml = c.ToXml();
				xmlDoc.DocumentElement.AppendChild(frag);
			}

			// The "*" pattern selects element children only, so text or comment nodes under the
			// root are not returned.
			XmlNodeList paramElements = xmlDoc.DocumentElement.SelectNodes("*");
			if (paramElements.Count > 0)
			{
				int i = 0;
				output = new XmlElement[paramElements.Count];
				foreach (XmlElement elem in paramElements)
				{
					output[i++] = elem;
				}
			}

			return output;
		}

		/// <summary>
		/// XmlIgnore keeps the serializer off the list itself; the records travel through
		/// SerializationElements instead.
		/// </summary>
		[XmlIgnore]
		public ConfigurationInfoList Configurations
		{
			get
			{
				return mConfigurations;
			}
		}
		
		/// <summary>
		/// During deserialization XmlSerializer passes the child elements that match no other
		/// member to this setter. During serialization it emits whatever the getter returns.
		/// </summary>
		[XmlAnyElement]
		public XmlElement[] SerializationElements
		{
			get
			{
				return this.GetSerializationElements();
			}
			set
			{
				this.SetSerializationElements(value);
			}
		}

		/// <summary>
		/// A null array counts as zero elements. When the list already holds entries, nothing is
		/// added, so a second assignment cannot duplicate records.
		/// </summary>
		private void SetSerializationElements(XmlElement[] elements)
		{
			int i = 0;

			if (this.Configurations.Count == 0)
			{
				int count = (elements == null) ? 0 : elements.Length;
				while (i < count)
				{
					mConfigurations.Add(ConfigurationInfo.FromXml(elements[i].OuterXml));
					i++;
				}
			}
		}
	}

	/// <summary>
	/// Adds lookup by configuration name on top of List&lt;ConfigurationInfo&gt;, plus the same
	/// element round-trip helpers as the response class.
	/// </summary>
	[Serializable, MGPreGenSerializer]
	public class ConfigurationInfoList : List<ConfigurationInfo>
	{
		public ConfigurationInfoList()
		{
		}

		public ConfigurationInfo this [string configName]
		{
			get
			{
				// When no entry has the name, IndexOf yields -1 and the List indexer throws
				// ArgumentOutOfRangeException.
				return this[this.IndexOf(configName)];
			}
		}

		/// <summary>
		/// Linear scan using case-sensitive string equality. With duplicate names, the first match
		/// wins.
		/// </summary>
		public int IndexOf(string configName)
		{
			int result = -1;

			for (int i = 0; i < this.Count; i++)
			{
				if (this[i].Name == configName)
				{
					result = i;
					break;
				}
			}
			return result;
		}
		
		/// <summary>
		/// All records' XML is concatenated and parsed in a single InnerXml assignment under a
		/// Configs root. Only direct Config children are selected, so top-level elements with any
		/// other name are dropped. An empty list gives null.
		/// </summary>
		public XmlElement[] GetSerializationElements()
		{
			XmlElement[] output = null;

			if (this.Count > 0)
			{
				StringBuilder sb = new StringBuilder(4096);
				XmlDocument tmpDoc = new XmlDocument();

				tmpDoc.LoadXml("<Configs/>");
				int i;
				for (i=0;i<this.Count;i++)
				{
					sb.Append(this[i].ToXml());
				}
				tmpDoc.DocumentElement.InnerXml = sb.ToString();

				XmlNodeList nodes = tmpDoc.SelectNodes("/Configs/Config");
				output = new XmlElement[nodes.Count];
				i = 0;
				foreach (XmlElement elem in nodes)
				{
					output[i++] = elem;
				}
			}

			return output;
		}

		/// <summary>
		/// Loads only when the array is non-null and the list is empty, the same guard the response
		/// class uses.
		/// </summary>
		public void SetSerializationElements(XmlElement[] elements)
		{
			if (elements != null && this.Count == 0)
			{
				foreach (XmlElement elem in elements)
				{
					this.Add(ConfigurationInfo.FromXml(elem.OuterXml));
				}
			}
		}
	}

	/// <summary>
	/// Public fields serialize as child elements of Config, except Name, which becomes an
	/// attribute.
	/// </summary>
	[MGPreGenSerializer, XmlRoot("Config")]
	public class ConfigurationInfo : XmlSerializableObject
	{
		[XmlAttribute]
		public string Name;
		public string AppURL;
		public string FormsURL;
		public string AppName;
		public string AppID;
		public string Site;
		public string CompanyName;
		public string Copyright;
		public string Version;
		public string SplashFilename;
		public string IconFilename;
		public string VBAFilename;
		public string FormCLSID;
		public string FormFileExtension;
		public string LoginOverrideProgID;
		public string HelpBasePath;
		public string BaseHelpFile;
		public string WallpaperFilename;
		public string AboutMsg;
		public string WallpaperDisplayOption;
		public string VertComponentSpacing;
		public string HorzComponentSpacing;
		public string ObjectMenuName;
		public string HelpContentsIndexMenuText;
		public string DeleteExistingPrompt;
		public string DeleteNewPrompt;
		public string ProgIDRootAugment;
		public string ReportViewerExecutable;
		public string ReportViewerExecutablePath;
		public string DefFormBGColor;
		public string DefFormFGColor;
		public string DefNormalBGColor;
		public string DefNormalFGColor;
		public string DefReadOnlyBGColor;
		public string DefReadOnlyFGColor;
		public string DefRequiredBGColor;
		public string DefRequiredFGColor;
		public string DefTbdBGColor;
		public string DefTbdFGColor;
		public string DefTheme;
		public string DefFormFont;
		public string TokenAuthenticationFlag;		
		public string TokenAuthenticationServiceURL;
		/// <summary>
		/// Each bool flag below is hidden from the serializer and mirrored by a string property.
		/// The getter writes "1" for true and "0" for false. The setter treats only the exact text
		/// "1" as true, so "true", "Y" or an empty element all read as false.
		/// </summary>
		[XmlIgnore] public bool UseHtmlHelp;
		[XmlElement("UseHtmlHelp")]
		public string XmlHtlmFlag
		{
			get
			{
				return (UseHtmlHelp == false) ? "0" : "1";
			}
			set
			{
				UseHtmlHelp = (value == "1");
			}
		}
		[XmlIgnore] public bool ActiveScriptingOnly;
		[XmlElement("ActiveScriptingOnly")]
		public string XmlActiveScriptingFlag
		{
			get
			{
				return  (ActiveScriptingOnly == false) ? "0" : "1";
			}
			set
			{
				ActiveScriptingOnly = (value == "1");
			}
		}
		[XmlIgnore] public bool PrimaryCacheUsesFormCaption;
		[XmlElement("PrimaryCacheUsesFormCaption")]
		public string XmlCaptionFlag
		{
			get
			{
				return (PrimaryCacheUsesFormCaption == false) ? "0" : "1";
			}
			set
			{
				PrimaryCacheUsesFormCaption = (value == "1");
			}
		}
		[XmlIgnore] public bool ColSecurityPrimaryOnly;
		[XmlElement("ColSecurityPrimaryOnly")]
		public string XmlSecurityFlag
		{
			get
			{
				return (ColSecurityPrimaryOnly == false) ? "0" : "1";
			}
			set
			{
				ColSecurityPrimaryOnly = (value == "1");
			}
		}
		[XmlIgnore] public bool RightJustifyNewLabels;
		[XmlElement("RightJustifyNewLabels")]
		public string XmlJustifyFlag
		{
			get
			{
				return (RightJustifyNewLabels == false) ? "0" : "1";
			}
			set
			{
				RightJustifyNewLabels = (value == "1");
			}
		}
		/// <summary>
		/// This flag starts as true. If the element is absent from the XML, the setter is never
		/// called and the flag stays true, whereas any value other than "1" turns it off.
		/// </summary>
		[XmlIgnore] public bool ValidationErrorIndicators = true;
		[XmlElement("ValidationErrorIndicators")]
		public string XmlValidationErrorIndicators
		{
			get
			{
				return (ValidationErrorIndicators == false) ? "0" : "1";
			}
			set
			{
				ValidationErrorIndicators = (value == "1");
			}
		}

		[XmlIgnore] public bool DisableInvalidValuePrompt;
		[XmlElement("DisableInvalidValuePrompt")]
		public string XmlDisableInvalidValuePrompt
		{
			get
			{
				return (DisableInvalidValuePrompt == false) ? "0" : "1";
			}
			set
			{
				DisableInvalidValuePrompt = (value == "1");
			}
		}

		/// <summary>
		/// This flag also defaults to true, with the same missing-element behaviour as
		/// ValidationErrorIndicators.
		/// </summary>
		[XmlIgnore] public bool XPVisualStyle = true;
		[XmlElement("XPVisualStyle")]
		public string XmlXPVisualStyle
		{
			get
			{
				return (XPVisualStyle == false) ? "0" : "1";
			}
			set
			{
				XPVisualStyle = (value == "1");
			}
		}

        [XmlIgnore]
		public bool IsSmartClientScriptPartiallyTrusted;
        [XmlElement("IsSmartClientScriptPartiallyTrusted")]
		public string XmlIsSmartClientScriptPartiallyTrusted
		{
			get
			{
				return ( (IsSmartClientScriptPartiallyTrusted == false) ? "0" : "1" );
			}
			set
			{
				IsSmartClientScriptPartiallyTrusted = ( value == "1" );
			}
		}

        [XmlIgnore]
        public bool IsWebClientScriptPartiallyTrusted;
        [XmlElement("IsWebClientScriptPartiallyTrusted")]
        public string XmlIsWebClientScriptPartiallyTrusted
        {
            get
            {
                return ((IsWebClientScriptPartiallyTrusted == false) ? "0" : "1");
            }
            set
            {
                IsWebClientScriptPartiallyTrusted = (value == "1");
            }
        }
		
		public ConfigurationInfo () {}
		public static ConfigurationInfo FromXml(string xml)
		{
			// The "as" cast yields null instead of throwing if the base helper returns an object
			// of another type.
			return XmlSerializableObject.FromXml(typeof(ConfigurationInfo), xml) as ConfigurationInfo;
		}
	}

	/// <summary>
	/// The int and separator properties map to XML attributes, and the remaining four strings map
	/// to child elements. Only those four setters coerce null to empty, so their getters never
	/// return null.
	/// </summary>
	[MGPreGenSerializer]
	public class RegionalSettings
	{
		private int messageLanguageID = 0;
		private int localeID = 0;
		private string decimalSeparator = string.Empty;
		private string digitGroupingSeparator = string.Empty;
		private int digitsInGroup = 0;
		private string languageCode = string.Empty;
		private string helpSubDir = string.Empty;
		private string languageSubDir = string.Empty;
		private string stringTableName = string.Empty;
	
		public RegionalSettings(){}

		[XmlAttribute]
		public int MessageLanguageID
		{
			get { return messageLanguageID; }
			set { messageLanguageID = value; }
		}

		[XmlAttribute]
		public int LocaleID
		{
			get { return localeID; }
			set { localeID = value; }
		}

		[XmlAttribute]
		public string DecimalSeparator
		{
			get { return decimalSeparator; }
			set { decimalSeparator = value; }
		}

		[XmlAttribute]
		public string DigitGroupSeparator
		{
			get { return digitGroupingSeparator; }
			set { digitGroupingSeparator = value; }
		}

		[XmlAttribute]
		public int DigitsInGroup
		{
			get { return digitsInGroup; }
			set { digitsInGroup = value; }
		}

		public string StringTableName
		{
			get { return stringTableName; }
			set { stringTableName = (value == null) ? string.Empty : value; }
		}

		public string LanguageSubDir
		{
			get { return languageSubDir; }
			set { languageSubDir = (value == null) ? string.Empty : value; }
		}

		public string HelpSubDir
		{
			get { return helpSubDir; }
			set { helpSubDir = (value == null) ? string.Empty : value; }
		}

		public string LanguageCode
		{
			get { return languageCode; }
			set { languageCode = (value == null) ? string.Empty : value; }
		}
	}
}
