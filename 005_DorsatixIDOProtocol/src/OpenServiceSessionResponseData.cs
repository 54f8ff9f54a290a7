using System;
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains
    /// session related information including: LoginResult, ProductVersion, FormsVersion, LicenseInfo, RegionalSettings and ServerDate.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRootAttribute("ResponseData")]
    public class OpenServiceSessionResponseData : OpenSessionDataBase
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public OpenServiceSessionResponseData()
        {
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a OpenServiceSessionResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of OpenServiceSessionResponseData</param>
        /// <returns>An instance of OpenServiceSessionResponseData</returns>
		public new static OpenServiceSessionResponseData FromXml(string xml)
		{
            return XmlSerializableObject.FromXml(typeof(OpenServiceSessionResponseData), xml) as OpenServiceSessionResponseData;
		}

		/// <summary>
		/// De-serialize the payload of a ResponseData object.
		/// </summary>
		/// <param name="responseData">A ResponseData object</param>
		/// <returns>An instance of OpenServiceSessionResponseData from the payload of the given ResponseData object</returns>
		public static OpenServiceSessionResponseData FromResponseData(ResponseData responseData)
		{
			return FromXml(responseData.ToXml());
		}
		#endregion

		#region properties
        /// <summary>
        /// Sentinel meaning the client version is not enforced. It must differ from 0, which is a
        /// real setting.
        /// </summary>
        private const int CLIENT_RETRY_DEFAULT = -1;
        /// <summary>
        /// Flag determine if we should retry. The int values indicates the number of times we should retry
        /// </summary>
        private int deadlockRetry;
        /// <summary>
        /// License information for the opened session
        /// </summary>
        private LicenseInfo licenseInfo;
        /// <summary>
        /// Flag to let us know if session was opened successfully
        /// </summary>
        private OpenSessionResult openSessionResult = OpenSessionResult.UnknownFailure;

        /// <summary>
        /// IDO Version.
        /// </summary>
        private string productVersion = string.Empty;

        /// <summary>
        /// IDO Forms version.
        /// </summary>
        private string formsVersion = string.Empty;

        /// <summary>
        /// The current server date and time.
        /// </summary>
        private DateTime serverDate = DateTime.MinValue;

        /// <summary>
        /// For logons that failed due to client version out of date.
        /// -1 if setting not enforced
        /// 0 if setting exists and value is 0
        /// n if setting exists and value is not 0
        /// </summary>
        private int clientRetryMinutes = CLIENT_RETRY_DEFAULT;

        /// <summary>
        /// Regional settings from the DB
        /// </summary>
        private RegionalSettings regionalSettings = new RegionalSettings();

        /// <summary>
        /// Additional Failure Message
        /// </summary>
        private string additionalFailureInformation = string.Empty;

        private string lastChangeDateIDOMetadata = string.Empty;

        private string lastChangeDateFormsMetadata = string.Empty;
		#endregion properties

		#region Accessor methods
        /// <summary>
        /// True IFF the login attempt succeeded, false otherwise
        /// </summary>
		[XmlIgnore]
		public bool LogonSucceeded
		{
			get
			{
				// LogonSucceeded is derived from Result alone and is not serialized itself. Result
				// reaches the XML only through XmlResultString.
				return this.Result.Succeeded();
			}
		}

		/// <summary>
        /// (out) - OpenSessionResult enum that describes the outcome of the OpenSession
		/// </summary>
		[XmlIgnore]
		public OpenSessionResult Result
		{
			get
			{
				return this.openSessionResult;
			}
			set
			{
				this.openSessionResult = value;
			}
		}

		/// <summary>
		/// (out) - IDO application server version.
		/// </summary>
		public string ProductVersion
		{
			get
			{
				return this.productVersion;
			}
			set
			{
				this.productVersion = value;
			}
		}

		/// <summary>
        /// (out) - IDO Forms server version.
		/// </summary>
		public string FormsVersion
		{
			get
			{
				return this.formsVersion;
			}
			set
			{
				this.formsVersion = value;
			}
		}

		/// <summary>
        /// (out) - For logon attempts that failed due to the client software being out of date. -1 if
        /// the client versions are not enforced by the server. 0 if the object exists and the value is 
        /// 0 else nnn if the object exists and the value is nnn 
		/// </summary>
		[XmlIgnore]
		public int ClientRetryMinutes
		{
			get
			{
				return this.clientRetryMinutes;
			}
			set
			{
				this.clientRetryMinutes = value;
			}
        }

        /// <summary>
        /// (out) - Used to determine if we should retry (0 for no retries, n for n retries)
        /// </summary>
        public int DeadlockRetry
        {
            get
            {
                return this.deadlockRetry;
            }
            set
            {
                this.deadlockRetry = value;
            }
        }

        /// <summary>
        /// (out) - License information.
        /// </summary>
        public LicenseInfo License
        {
            get
            {
                return this.licenseInfo;
            }
            set
            {
                this.licenseInfo = value;
            }
        }

        /// <summary>
        /// (out) Regional settings.
        /// </summary>
        public RegionalSettings RegionalSettings
        {
            get
            {
                return this.regionalSettings;
            }
            set
            {
                this.regionalSettings = value;
            }
        }

		public string LastChangeDateIDOMetadata
		{
			get
			{
				return this.lastChangeDateIDOMetadata;
			}
			set
			{
				this.lastChangeDateIDOMetadata = value;
			}
		}

		public string LastChangeDateFormsMetadata
		{
			get
			{
				return this.lastChangeDateFormsMetadata;
			}
			set
			{
				this.lastChangeDateFormsMetadata = value;
			}
		}


        /// <summary>
        /// Additional information indicating why the login failed
        /// </summary>
        public string AdditionalFailureInformation
        {
            get
            {
                return this.additionalFailureInformation;
            }
            set
            {
                this.additionalFailureInformation = value;
            }
        }

        /// <summary>
        /// (out) - The current server date and time.
        /// </summary>
        [XmlIgnore]
        public DateTime ServerDate
        {
            get
            {
                return this.serverDate;
            }
            set
            {
                this.serverDate = value;
            }
        }
		#endregion Accessor methods

		#region XML conversion

        /// <summary>
        /// Used for XML serialization to pass the retry minutes, expressed as a string, to the
        /// XmlSerializer. Can also be used to set the retry minutes value from its XML string
        /// representation, but this isn't needed by the de-serialization logic. Applications should always
        /// use the retry minutes property, not this.
        /// </summary>
		[XmlElement("ClientRetryMinutes")]
		public string ClientRetryMinutesString
		{
			get
			{
                // The -1 default returns null, so the XmlSerializer leaves out the
                // ClientRetryMinutes element entirely.
                if (this.clientRetryMinutes != CLIENT_RETRY_DEFAULT)
				{
					return this.clientRetryMinutes.ToString();
				}
				else
				{
					return null;	// control will not be serialized
				}
			}

			set
			{
				if (string.IsNullOrEmpty(value))
				{
                    // A missing or empty element restores -1, so a value that was left out on
                    // write reads back as "not enforced".
                    this.clientRetryMinutes = CLIENT_RETRY_DEFAULT;	// use default when serialized string property is not specified
				}
				else
				{
					// Convert.ToInt32 throws FormatException for non-numeric text and
					// OverflowException for values outside the Int32 range.
					this.clientRetryMinutes = Convert.ToInt32(value);
				}
			}
		}

        /// <summary>
        /// Used for XML serialization to pass the server date, expressed as a string, to the
        /// XmlSerializer. Can also be used to set the server date value from its XML string
        /// representation. Applications should always use the server date property, not this.
        /// </summary>
		[XmlElement("ServerDate")]
		public string ServerDateString
		{
			get 
			{
				string XMLServerDate = string.Empty;
				// DateTime.MinValue marks an unset date and is written as an empty string rather
				// than a formatted date.
				if (this.serverDate != DateTime.MinValue)
				{
					XMLServerDate = TextUtil.FormatNormalizedDate(this.serverDate);
				}

				return XMLServerDate;
			}

			set 
			{
				// This mirrors the getter, so an empty or absent element reads back as
				// DateTime.MinValue.
				if(value == null || value == string.Empty)
				{
					this.serverDate = DateTime.MinValue;
				}
                else
                {
                    DateTime d = new DateTime();

                    // Text that is not a normalized date fails the whole deserialization instead
                    // of leaving a partial date.
                    if (TextUtil.ParseNormalizedDate(value, out d) == false)
                    {
                        throw new ArgumentException();
                    }

                    this.serverDate = d;
				}
			}
		}																			   

        /// <summary>
        /// Used for XML serialization to pass the login result, expressed as a string, to the
        /// XmlSerializer. Can also be used to set the login result value from its XML string
        /// representation, but this isn't needed by the de-serialization logic. Applications should always
        /// use the Result property, not this.
        /// </summary>
		[XmlElement("LoginResult")]
		public string XmlResultString
		{
			get
			{
				// The enum member name is written, and the setter below parses it back by name.
				return this.openSessionResult.ToString();
			}

			set
			{
				// The parse ignores case, so "success" and "Success" give the same member. An
				// unknown name throws ArgumentException, and null throws ArgumentNullException.
				this.openSessionResult = (OpenSessionResult) Enum.Parse(typeof(OpenSessionResult), value, true);
			}
		}
        #endregion XML conversion
    }
}
