/*
 * Holds the settings of a LoadCollection operation: IDO name, property list, filter, ordering,
 * cursor bookmark, load type, read mode, caps, distinct flag, link pairs and an optional custom
 * load method. Several typed values have string twins used only for XML, where load type is
 * written upper case and read mode and distinct are omitted at their defaults.
 * HandleBinarySerialization writes its fields after the base class data and reads them back in the
 * same order. GetEffectiveOrderBy falls back to an ORDER BY clause taken from the filter.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	public abstract class LoadCollectionDataBase : PayloadBase
	{
		private string idoName = string.Empty;
		private PropertyList propertyList = new PropertyList();
		private string filter = string.Empty;
		private string orderBy = string.Empty;
		private string postQueryCommand = string.Empty;
		private string bookmark;
		private LoadCollectionType loadType = LoadCollectionType.First;
		private ReadMode readMode = ReadMode.Default;
		private int recordCap = 200;
		private int loadCap = 0;
		private bool distinct = false;

		/// <remarks>
		/// <para>
		/// The <c>LinkBy</c> property defines parent-child properties that provide a link
		/// for retrieving data in a nested relationship.
		/// </para>
		/// </remarks>
		[XmlArray("LinkBy")]
		[XmlArrayItem("PropertyPair", typeof(PropertyPair))]
		public PropertyPair[] LinkBy;

		/// <summary>
		/// This is the initializer that controls customization of the LoadCollection
		/// operation.
		/// </summary>
		private CustomLoadMethod customLoadMethod = null;

		protected LoadCollectionDataBase()
		{
		}

		/// <summary>
		/// Copies most settings and puts the property list into a new PropertyList, while read
		/// mode, load cap, LinkBy and the custom load method keep this instance's values.
		/// </summary>
		public void InitFrom( LoadCollectionDataBase fromData )
		{
			idoName = fromData.IDOName;
			propertyList = new PropertyList(fromData.PropertyList);
			bookmark = fromData.Bookmark;
			filter = fromData.Filter;
			orderBy = fromData.OrderBy;
			postQueryCommand = fromData.PostQueryCommand;
			loadType = fromData.LoadType;
			recordCap = fromData.RecordCap;
			distinct = fromData.Distinct;
		}

		[XmlAttribute("Name" )]
		public string IDOName
		{
			get {return idoName;}
			set {idoName = value;}
		}

		public PropertyList PropertyList
		{
			get {return propertyList;}
			set {propertyList = value;}
		}

		[XmlIgnore]
		public LoadCollectionType LoadType
		{
			get {return loadType;}
			set {loadType = value;}
		}

		[XmlIgnore]
		public ReadMode ReadMode 
		{
			get {return readMode;}
			set {readMode = value;}
		}

		/// <summary>
		/// Bookmarking counts as on whenever a bookmark string exists. Turning it on when none
		/// exists seeds "&lt;B/&gt;", an existing bookmark is kept, and turning it off discards it.
		/// </summary>
		[XmlIgnore]
		public bool EnableBookmark
		{
			get {return (bookmark != null);}
			set
			{
				if ( value == false )
					bookmark = null;
				else if ( bookmark == null )
					bookmark = "<B/>";
			}
		}

		[XmlElement("Cursor")]
		public string Bookmark
		{
			get {return bookmark;}
			set {bookmark = value;}
		}

		#region XML Serialization only methods / properties

		[XmlElement("LoadType" )]
		public string XmlLoadTypeString
		{
			get
			{
				// Names are written upper case, and reading parses without regard to case, so
				// either form round-trips. An unknown name makes Enum.Parse throw.
				return LoadType.ToString().ToUpperInvariant();
			}
			
			set
			{
				LoadType = (LoadCollectionType)Enum.Parse( typeof(LoadCollectionType), value, true );
			}
		}

		[XmlElement("ReadMode")]
		public string XmlReadModeString 
		{
			get	
			{
				// Null leaves the element out when the mode is Default; the setter maps null or
				// empty text back to Default.
				return ((readMode == ReadMode.Default) ? null : this.ReadMode.ToString());
			}
			set 
			{
				if (string.IsNullOrEmpty(value))
					readMode = ReadMode.Default;
				else
					readMode = (ReadMode)Enum.Parse(typeof(ReadMode), value, true);
			}
		}

		#endregion XML Serialization only methods / properties

		public int RecordCap
		{
			get {return recordCap;}
			set {recordCap = value;}
		}

		[XmlAttribute]
		public int LoadCap
		{
			get {return loadCap;}
			set {loadCap = value;}
		}

		// Select statement filter
		public string Filter
		{
			get {return filter;}
			set {filter = value;}
		}

		public string OrderBy
		{
			get 
			{
				return orderBy;
			}

			set
			{
				orderBy = value;
			}
		}

		[XmlIgnore]
		public bool Distinct 
		{
			get { return distinct; }
			set { distinct = value; }
		}

		/// <summary>
		/// The element's presence carries the flag: true writes an empty Distinct element, false
		/// returns null so the element is omitted, and any element read back, even an empty one,
		/// sets distinct.
		/// </summary>
		[XmlElement("Distinct")]
		public string XmlDistinctFlag
		{
			get
			{
				return (distinct ? string.Empty : null);
			}
			set
			{
				distinct = (value != null);
			}
		}

		[XmlElement("PostQueryCmd")]
		public string PostQueryCommand
		{
			get {return postQueryCommand;}
			set {postQueryCommand = value;}
		}

		/// <summary>
		/// Returns true if this query has a custom load method defined.
		/// </summary>
		[XmlIgnore]
		public bool HasCustomLoadMethod
		{
			get {return (customLoadMethod != null);}
		}

		/// <summary>
		/// Gets or sets the custom load method that is invoked to retrieve data that this
		/// IDO doesn't typically handle.
		/// </summary>
		public CustomLoadMethod CustomLoadMethod
		{
			get {return customLoadMethod;}
			set {customLoadMethod = value;}
		}

		public void SetLinkBy( string parentProperty, string childProperty, params string [] additionalPairs )
		{
			LinkBy = PropertyPair.CreateArray( parentProperty, childProperty, additionalPairs );
		}

		/// <summary>
		/// Get ths effective order by clause. If an order by clause is specified,
		/// it will be returned. If no order by clause is specified, but one is appended to the
		/// filter as a SQL statement, it will be returned from the SQL statement filter.
		/// </summary>
		public string GetEffectiveOrderBy()
		{
			string retResult = OrderBy;
			if ( string.IsNullOrEmpty( retResult ) )
			{
				// Searches the upper-cased filter for the last ORDER BY and returns the trimmed
				// text after it, cut from the original filter. Example: "x = 1 order by Name DESC"
				// gives "Name DESC". With no match the result stays the empty or null OrderBy.
				int orderIndex = Filter.ToUpperInvariant().LastIndexOf( ORDER_BY );
				if (orderIndex >= 0)
				{
					retResult = Filter.Substring(orderIndex + ORDER_BY.Length).Trim();
				}
			}

			return retResult;
		}

		protected override void HandleBinarySerialization( BinarySerializer serializer )
		{
			base.HandleBinarySerialization (serializer);

			if( serializer.Serializing )
			{
				serializer.Write( idoName );
				serializer.WriteObject( propertyList );
				serializer.Write( bookmark );
				serializer.Write( filter );
				serializer.Write( orderBy );
				serializer.Write( postQueryCommand );
				// Load type goes out as a 16-bit value and read mode as a 32-bit value; the reader
				// must use the same widths in the same order.
				serializer.Write( (ushort)loadType );
				serializer.Write( (int)readMode );
				serializer.Write( recordCap );
				serializer.Write( loadCap );
				serializer.Write (distinct);
				serializer.WriteObject( customLoadMethod );
			}
			else
			{
				idoName = serializer.ReadString();
				propertyList = serializer.Deserialize<PropertyList>();
				bookmark = serializer.ReadString();
				filter = serializer.ReadString();
				orderBy = serializer.ReadString();
				postQueryCommand = serializer.ReadString();
				loadType = (LoadCollectionType) serializer.ReadUInt16();
				readMode = (ReadMode) serializer.ReadInt32();
				recordCap = serializer.ReadInt32();
				loadCap = serializer.ReadInt32();
				distinct = serializer.ReadBoolean();
				customLoadMethod = serializer.Deserialize<CustomLoadMethod>();
			}
		}

		#region Methods and Data supporting preprocessing of serialized data

		/// <summary>
		/// Kept upper case because GetEffectiveOrderBy searches an upper-cased copy of the filter.
		/// </summary>
		const string ORDER_BY = "ORDER BY";

		#endregion
	}

}
