using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
    /// A ResponseData object is really a StringBuilder wrapped object that contains a Server response message (see
    /// OperationMessage.FromResponseData) and as its payload an instance of this class.
	/// </summary>
	[MGPreGenSerializerAttribute, XmlRootAttribute("GetPropertyInfo")]
	public class GetPropertyInfoResponseData : GetPropertyInfoDataBase
	{
        /// <summary>
        /// Construct an empty object.  Used by the de-serializer.
        /// </summary>
        public GetPropertyInfoResponseData()
            : base()
		{
		}

        #region Serialization methods

        /// <summary>
        /// De-serialize and return a GetPropertyInfoResponseData object from the given XML string.
        /// </summary>
        /// <param name="xml">XML representation of GetPropertyInfoResponseData</param>
        /// <returns>An instance of GetPropertyInfoResponseData</returns>
		new public static GetPropertyInfoResponseData FromXml(string xml)
		{
            return XmlSerializableObject.FromXml(typeof(GetPropertyInfoResponseData), xml) as GetPropertyInfoResponseData;
		}

		/// <summary>
		/// De-serialize the payload of a ResponseData object.
		/// </summary>
		/// <param name="responseData">A ResponseData object</param>
		/// <returns>An instance of GetPropertyInfoResponseData from the payload of the given ResponseData object</returns>
		public static GetPropertyInfoResponseData FromResponseData(ResponseData responseData)
		{
			// Reads the payload XML, whose root must be GetPropertyInfo.
			return FromXml(responseData.GetPayloadXml());
		}

		#endregion

        #region properties
		/// <summary>
		/// Indicates whether inserts are posted to workflow
		/// </summary>
		private bool insertPostedToWorkflow = false;

        /// <summary>
        /// This is a public field, so it is serialized directly as SuspendingInitiators with one
        /// Name child per entry. When it is null the element is left out.
        /// </summary>
        [XmlArray("SuspendingInitiators")]
        [XmlArrayItem("Name")]
        public string[] SuspendingInsertInitiatorNames;

		/// <summary>
		/// PropertyInfo collection
		/// </summary>
		private PropertyInfoCollection propertyInfoCollection = new PropertyInfoCollection();

		/// <summary>
        /// Indicates if class level notes exist
		/// </summary>
		private bool classNotesExist = false;

		/// <summary>
        /// Primary base table
		/// </summary>
		private string primaryBaseTable = string.Empty;

		/// <summary>
		/// Primary base table Alias
		/// </summary>
		private string primaryBaseTableAlias = string.Empty;
		#endregion

		#region Accessor methods
		/// <summary>
		/// Indicates whether inserts are posted to workflow
		/// </summary>
		[XmlIgnore]
		public bool InsertPostedToWorkflow
		{
			get
			{
				return this.insertPostedToWorkflow;
			}

			set
			{
				this.insertPostedToWorkflow = value;
			}
		}

		/// <summary>
		/// Used for XML serialization to communicate the insert posted to workflow flag as "Y" or "N".  Applications should
		/// use the InsertPostedToWorkflow property to access it.
		/// </summary>
		[XmlAttribute("InsertPostedToWorkflow")]
		public string XmlInsertPostedToWorkflowFlag
		{
			get
			{
				// The bool is carried as a "Y"/"N" attribute, and the plain property is
				// XmlIgnore'd.
				return this.insertPostedToWorkflow ? "Y" : "N";
			}

			set
			{
				// Only exactly "Y" counts as true. Lowercase "y" or a missing attribute gives
				// false.
				this.insertPostedToWorkflow = value == "Y";
			}
		}

		/// <summary>
		/// (out) - Flag to indicate if class level notes exist
		/// </summary>
		[XmlIgnore]
		public bool ClassNotesExist
		{
			get
			{
				return this.classNotesExist;
			}

			set
			{
				this.classNotesExist = value;
			}
		}

		/// <summary>
		/// Used for XML serialization to communicate the class notes exist flag as "Y" or "N".  Applications should
		/// use the ClassNotesExist property to access it.
		/// </summary>
		[XmlAttribute("ClassNotesExist")]
		public string XmlClassNotesExistFlag
		{
			get
			{
				// Written the same way as InsertPostedToWorkflow, as "Y"/"N".
				return this.classNotesExist ? "Y" : "N";
			}

			set
			{
				// Only exactly "Y" gives true.
				this.classNotesExist = value == "Y";
			}
		}

		/// <summary>
		/// (out) - The PropertyInfoCollection containing PropertyInfo objects for each property
		/// </summary>
		[XmlElement("IDOProperties")]
		public PropertyInfoCollection Properties
		{
			get
			{
				return this.propertyInfoCollection;
			}

			// The setter replaces the whole collection. Callers holding the old instance keep
			// seeing the old contents.
			set
			{
				this.propertyInfoCollection = value;
			}
		}

		/// <summary>
		/// Table IDO Acts upon
		/// </summary>
		[XmlAttribute("Table")]
		public string PrimaryBaseTable
		{
			get
			{
				return this.primaryBaseTable;
			}

			set
			{
				this.primaryBaseTable = value;
			}
		}

		/// <summary>
		/// Primary base table Alias
		/// </summary>
		[XmlAttribute("Alias")]
		public string PrimaryBaseTableAlias
		{
			get
			{
				return this.primaryBaseTableAlias;
			}

			set
			{
				this.primaryBaseTableAlias = value;
			}
		}

        #endregion
	}
}
