using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.  This is a response class that contains a lot
    /// of Session related information including: UserDesc, PrimaryGroupName, EditLevel, SuperUser, DaysUntilPasswordExpires.
    /// </summary>
    [MGPreGenSerializerAttribute, XmlRootAttribute("ResponseData")]
    public class OpenSessionResponseData : OpenServiceSessionResponseData
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public OpenSessionResponseData()
        {
        }

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a OpenSessionResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of OpenSessionResponseData</param>
        /// <returns>An instance of OpenSessionResponseData</returns>
		public new static OpenSessionResponseData FromXml(string xml)
		{
            return XmlSerializableObject.FromXml(typeof(OpenSessionResponseData), xml) as OpenSessionResponseData;
		}

		/// <summary>
		/// De-serialize the payload of a ResponseData object.
		/// </summary>
		/// <param name="responseData">A ResponseData object</param>
		/// <returns>An instance of OpenSessionResponseData from the payload of the given ResponseData object</returns>
		public static OpenSessionResponseData FromResponseData(ResponseData responseData)
		{
			return FromXml(responseData.ToXml());
		}

		#endregion

        #region Attributes
        /// <summary>
        /// Desription of primary group for this user that was set up in Security Manager
        /// </summary>
        private string primaryGroupName = string.Empty;

        /// <summary>
        /// Number of days until password expires.
        /// </summary>
        private int daysUntilPasswordExpires = 0;
        private int editLevel = 0;
        /// <summary>
        /// Flag to indicate a super user
        /// </summary>
        private bool superUser;

        /// <summary>
        /// A comma separated string of IDO methods that are meant to be
        /// called upon the first transaction after login.
        /// </summary>
        private string startupMethods = string.Empty;

        /// <summary>
        /// Returns true if OpenSession is configured for auditing.
        /// </summary>
        private Boolean auditingEnabled = false;

        /// <summary>
        /// Description of the user logging in
        /// </summary>
        private string userDesc = string.Empty;
        /// <summary>
        /// Array of strings that represents a user's list of sessions
        /// </summary>
        private string[] sessionLimitInfo = null;

        /// <summary>
        /// Parameterless Authentication opens session message
        /// </summary>
        private string tokenAuthenticationMsg = string.Empty;

        // Language Specific

        /// <summary>
        /// .net language name, used to create a culture object
        /// </summary>
        private string stringTableName = string.Empty;

        /// <summary>
        /// Subfolder name in Language Package to find language dependent files
        /// </summary>
        private string languageSubDir = string.Empty;

        /// <summary>
        /// Subfolder name under language subdir in Language Package to 
        /// find language dependent help files
        /// </summary>
        private string helpSubDir = string.Empty;

        /// <summary>
        /// Session language setting for messages
        /// </summary>
        private string messageLanguage = string.Empty;

        /// <summary>
        /// Four letter language Code
        /// </summary>
        private string languageCode = string.Empty;
        #endregion Attributes

		#region Accessor methods
        /// <summary>
        /// Desription of primary group for this user that was set up in Security Manager
        /// </summary>
        public string PrimaryGroupName
        {
            get
            {
                return this.primaryGroupName;
            }
            set
            {
                this.primaryGroupName = value;
            }
        }

        /// <summary>
        /// Number of days until password expires.
        /// </summary>
        public int DaysUntilPasswordExpires
        {
            get
            {
                return this.daysUntilPasswordExpires;
            }
            set
            {
                this.daysUntilPasswordExpires = value;
            }
        }

        /// <summary>
        /// (out) - User description.
        /// </summary>
        public string UserDesc
        {
            get
            {
                return this.userDesc;
            }
            set
            {
                this.userDesc = value;
            }
        }

        /// <summary>
        /// Authentication opens session message
        /// </summary>
        public string TokenAuthenticationMessage
        {
            get
            {
                return this.tokenAuthenticationMsg;
            }
            set
            {
                this.tokenAuthenticationMsg = value;
            }
        }

        /// <summary>
        /// (out) - The edit level for the role under which the user logged in. For
        /// applications that use group based security, this is the edit level for the user's primary group.
        /// </summary>
		public int EditLevel
		{
			get
			{
				return this.editLevel;
			}
			set
			{
				this.editLevel = value;
			}
        }

        /// <summary>
        /// True IFF the login attempt succeeded and the user is a super user
        /// </summary>
        [XmlIgnore]
        public bool SuperUser
        {
            // Ignored by the XmlSerializer. The flag travels as "1"/"0" through XmlSuperUserFlag.
            get
            {
                return this.superUser;
            }

            set
            {
                this.superUser = value;
            }
        }

        /// <summary>
        /// Used for XML serialization to pass the super user flag as "1" or "0" to the XmlSerializer.  Applications should use the SuperUser property to access the property.
        /// </summary>
        [XmlElement("SuperUser")]
        public string XmlSuperUserFlag
        {
            get
            {
                // Written as "1" or "0", not as the "true"/"false" form the XmlSerializer would
                // use for a bool.
                return this.superUser ? "1" : "0";
            }

            set
            {
                // Only the exact string "1" gives true. "true", "Y", null or any other text all
                // give false.
                this.superUser = value == "1";
            }
        }

        /// <summary>
        /// (out) -  list of IDO methods that are meant to be
        /// called upon the first transaction after login.
        /// </summary>
        public string StartupMethods
		{
			get
			{
                return this.startupMethods;
			}
			set
			{
                this.startupMethods = value;
			}
		}

        /// <summary> 
        /// Boolean indicating that Session logged on with Auditing.
        /// </summary>
        public Boolean AuditingEnabled
        {
            get
            {
                return this.auditingEnabled;
            }
            set
            {
                this.auditingEnabled = value;
            }
        }

        /// <summary>
        /// (out) - List of session information for audit session sent in OpenSession
        /// </summary>
        [XmlArray("SessionLimitInfo"), XmlArrayItem("Session")]
        public string[] SessionLimitInfo
        {
            // Null by default. A null array writes no SessionLimitInfo element, and each entry is
            // written as a Session element.
            get
            {
                return this.sessionLimitInfo;
            }
            set
            {
                this.sessionLimitInfo = value;
            }
        }
        #endregion Accessor methods
    }
}
