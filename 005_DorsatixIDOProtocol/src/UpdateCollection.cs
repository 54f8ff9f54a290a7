using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Save request for one collection. It holds the items to insert, update or delete, optional
	/// custom save sequences, the transaction scope, and the LinkBy pairs used to copy parent
	/// values into nested child items.
	/// </summary>
	public class UpdateCollectionDataBase : PayloadBase
	{ 
		private string idoName = string.Empty;
		private string collectionID = string.Empty;
		private bool refreshAfterUpdate = false;

		// For update operations, specifies the transactional scope of the operation.
		// TxnScope.Collection operations occur in one database transaction;
		// TxnScope.Item specifies the Item/Row level, which each insert, update and delete operation
		// being a separate database transaction.
		private TxnScope txnScope = TxnScope.Collection;

		private string customInsert = string.Empty;
		private string customUpdate = string.Empty;
		private string customDelete = string.Empty;

		// Saved custom insert/update/delete sequences
		private SaveOperationSequence deleteSequence = null;
		private SaveOperationSequence updateSequence = null;
		/// <summary>
		/// Parsed sequences are cached lazily. Null means the next read rebuilds the sequence from
		/// the matching custom spec, or uses the default.
		/// </summary>
		private SaveOperationSequence insertSequence = null;

		/// <remarks>
		/// <para>
		/// The <c>LinkBy</c> property defines parent-child properties that provide a link
		/// for retrieving data in a nested relationship.
		/// </para>
		/// </remarks>
		[XmlArray("LinkBy")]
		[XmlArrayItem("PropertyPair", typeof(PropertyPair))]
		public PropertyPair[] LinkBy;

		#region Implementation of Items property

		[XmlArrayItem("Item", typeof(IDOUpdateItem))]
		[XmlArray("Items")]
		public IDOUpdateItems Items
		{
			get
			{
				return updateItems;
			}

			set
			{
				updateItems = value;
			}
		}

		/// <summary>
		/// A private member variable of type <c>UpdateItems</c> that defines the IDO data
		/// items to be updated for this update transaction.
		/// </summary>
		private IDOUpdateItems updateItems = new IDOUpdateItems();

		#endregion

		public const string REFRESHONLY  = "RefreshOnly";

		protected UpdateCollectionDataBase() {	}

		/// <summary>
		/// Copies settings but not Items. The custom specs go through their property setters so the
		/// cached sequences are reset. Additional attributes are copied by name, overwriting any of
		/// the same name here.
		/// </summary>
		public void InitFrom( UpdateCollectionDataBase fromData )
		{
			idoName = fromData.IDOName;
			refreshAfterUpdate = fromData.RefreshAfterUpdate;
			txnScope = fromData.txnScope;
			CustomDelete = fromData.customDelete;
			CustomInsert = fromData.customInsert;
			CustomUpdate = fromData.customUpdate;
			collectionID = fromData.CollectionID;
			LinkBy = PropertyPair.CopyArray( fromData.LinkBy );

			foreach (string name in fromData.AdditionalAttributeNames)
			{
				SetAdditionalAttribute( name, fromData.GetAdditionalAttribute( name ) );
			}
		}

		[XmlAttribute( "Name" )]
		public string IDOName
		{
			get {return idoName;}
			set {idoName = value;}
		}

		public string CollectionID 
		{
			get { return collectionID; }
			set { collectionID = value; }
		}

		/// <summary>
		/// Retrieves the CollectionID. If a CollectionID was not explicitly provided, the
		/// IDOName will be returned with its IDO prefix trimmed.
		/// </summary>
		public string EffectiveCollectionID
		{
			get
			{
				// Use the CollectionID if it was specified. Use the IDOName if a CollectionID
				// wasn't explicitly set.
				string retResult = ( ! string.IsNullOrEmpty( CollectionID ) ? CollectionID : TextUtil.TrimIDOPrefix( IDOName ) );

				return retResult;
			}
		}

		[XmlIgnore]
		public bool RefreshAfterUpdate 
		{ 
			get { return refreshAfterUpdate; }
			set { refreshAfterUpdate = value; }
		}

		[XmlAttribute( "RefreshAfterUpdate" )]
		public string XmlRefreshAfterUpdateFlag
		{
			// Always written as "Y" or "N". Only an exact "Y" turns refresh on.
			get { return ( refreshAfterUpdate ? "Y" : "N" ); }
			set { refreshAfterUpdate = ( value == "Y" ); }
		}

		[XmlIgnore]
		public string CustomInsert 
		{
			get { return customInsert; }
			// Assigning a spec clears its cached sequence, so the next read of InsertSequence
			// parses the new text. The same rule holds for update and delete.
			set { customInsert = value; insertSequence = null; }
		}
		[XmlIgnore]
		public string CustomUpdate 
		{ 
			get { return customUpdate; }
			set { customUpdate = value; updateSequence = null; }
		}
		[XmlIgnore]
		public string CustomDelete
		{
			get { return customDelete; }
			set { customDelete = value; deleteSequence = null; }
		}

		/// <summary>
		/// Gets a collection of SaveOperationStep's that describe the action that is used to
		/// save rows during a Delete operation.
		/// </summary>
		[XmlIgnore]
		public SaveOperationSequence DeleteSequence
		{
			get 
			{
				// Parsed once and cached until CustomDelete changes. An empty spec uses
				// DefaultDelete.
				if ( deleteSequence == null )
				{
					if ( ! string.IsNullOrEmpty( CustomDelete) )
					{
						deleteSequence = SaveOperationSequence.Parse( CustomDelete );
					}
					else
					{
						deleteSequence = SaveOperationSequence.DefaultDelete;
					}
				}

				return deleteSequence;
			} 
		}

		/// <summary>
		/// Gets a collection of SaveOperationStep's that describe the action that is used to
		/// save rows during an Update operation.
		/// </summary>
		[XmlIgnore]
		public SaveOperationSequence UpdateSequence
		{
			get 
			{
				if ( updateSequence == null )
				{
					if ( ! string.IsNullOrEmpty( CustomUpdate) )
					{
						updateSequence = SaveOperationSequence.Parse( CustomUpdate );
					}
					else
					{
						// Insert and update share DefaultInsertUpdate when no custom spec is
						// given.
						updateSequence = SaveOperationSequence.DefaultInsertUpdate;
					}
				}

				return updateSequence;
			} 
		}
		[XmlIgnore]
		public SaveOperationSequence InsertSequence
		{
			get 
			{
				if ( insertSequence == null )
				{
					if ( ! string.IsNullOrEmpty( CustomInsert ) )
					{
						insertSequence = SaveOperationSequence.Parse( CustomInsert );
					}
					else
					{
						insertSequence = SaveOperationSequence.DefaultInsertUpdate;
					}
				}

				return insertSequence;
			} 
		}

		public bool ContainsStandardSave( UpdateAction action )
		{
			// Any action other than Delete, Update or Insert returns false. Reading a sequence
			// here may trigger its first parse.
			bool retResult = false;

			if ( action == UpdateAction.Delete )
			{
				retResult = DeleteSequence.ContainsStandardSave;
			}
			else if ( action == UpdateAction.Update )
			{
				retResult = UpdateSequence.ContainsStandardSave;
			}
			else if ( action == UpdateAction.Insert )
			{
				retResult = InsertSequence.ContainsStandardSave;
			}

			return retResult;
		}


		[XmlIgnore]
		public TxnScope TxnScope 
		{ 
			get { return txnScope; }
			set { txnScope = value; }
		}

		#region Serialization of custom update spec
		[XmlElement( "CustomInsert" )]
		public string XmlCustomInsertSpec
		{
			get 
			{
				// An empty spec writes null so the element is omitted. A missing element reads
				// back as an empty spec through the property setter, which also resets the cached
				// sequence. The same applies to update and delete.
				return ( TextUtil.IsEmpty( customInsert ) ? null : customInsert  );
			}

			set
			{
				CustomInsert = ( value == null ? string.Empty : value );
			}
		}

		[XmlElement( "CustomUpdate" )]
		public string XmlCustomUpdateSpec
		{
			get 
			{
				return ( TextUtil.IsEmpty( customUpdate ) ? null : customUpdate  );
			}

			set
			{
				CustomUpdate = ( value == null ? string.Empty : value );
			}
		}

		[XmlElement( "CustomDelete" )]
		public string XmlCustomDeleteSpec
		{
			get 
			{
				return ( TextUtil.IsEmpty( customDelete ) ? null : customDelete  );
			}

			set
			{
				CustomDelete = ( value == null ? string.Empty : value );
			}
		}

		#endregion Serialization of custom update spec

		public void SetLinkBy( string parentProperty, string childProperty, params string [] additionalPairs )
		{
			LinkBy = PropertyPair.CreateArray( parentProperty, childProperty, additionalPairs );
		}

		#region Serialization of TxnScope property

		[XmlAttribute("TxnScope")]
		public string XmlTxnScopeFlag 
		{
			get
			{
				// Only Item scope is written; Collection leaves the attribute out. On read, "item"
				// in any case selects Item, and anything else, including an absent attribute,
				// selects Collection.
				return ( txnScope == TxnScope.Item ? "Item" : null );
			}

			set
			{
				if ( ! string.IsNullOrEmpty( value ) && TextUtil.CompareNoCaseInv( value, "item" ) == 0 )
				{
					txnScope = TxnScope.Item;
				}
				else
				{
					txnScope = TxnScope.Collection;
				}
			}
		}

		#endregion

		public bool ContainsNestedUpdateRequests()
		{
			// Stops at the first item with nested updates. An empty Items list gives false.
			bool retResult = false;

			foreach ( IDOUpdateItem item in Items )
			{
				if ( item.NestedUpdates.Count > 0 )
				{
					retResult = true;
					break;
				}
			}

			return retResult;
		}

		public void UpdateLinkByPropertiesFromParent( IIDOItemPropertyAccessor parentPropertyAccessor )
		{
			// A null LinkBy leaves every item untouched. Otherwise each item gets each pair's
			// parent value copied into its child property, and a changed property is marked
			// Modified so it is saved.
			if ( LinkBy != null )
			{
				foreach ( IDOUpdateItem item in Items )
				{
					foreach( PropertyPair pair in LinkBy )
					{
						string parentValue = parentPropertyAccessor.GetPropertyValue( pair.ParentProperty );
						IDOUpdateProperty childProperty = item.Properties[ pair.ChildProperty ];

						if ( childProperty == null )
						{
							MGException.Throw( "Save error: child collection {0} does not contian LinkBy property {1}", new object[] { IDOName, pair.ChildProperty } );
						}

						// Values compare as text first. Two different strings that parse as the
						// same date are treated as equal.
						if ( childProperty.Value != parentValue )
						{
							// Before updating the link property, check if the child date
							// and the parent date are the same via comparison of the Date objects.
							// There should be one childProperty and one parentProperty

							// Check that both are parsable as valid dates, then compare Dates.
							DateTime parentDate = DateTime.MinValue;
							DateTime childDate = DateTime.MinValue;
							if (TextUtil.ParseNormalizedDate(childProperty.Value, out childDate)
								&& TextUtil.ParseNormalizedDate(parentValue, out parentDate)
								&& childDate == parentDate)
							{
								// Do nothing, child and parent dates are the same. Don't copy
								// as the value will not pass validation
							}
							else
							{
								// Either parsing failed or the dates didn't match. Set the
								// property and mark it so
								childProperty.Value = parentValue;
								childProperty.Modified = true;
							}
						}
					}
				}
			}
		}

		public void SetRefreshOnly()
		{
			// Marks the request with the "RefreshOnly" additional attribute set to "Y".
			SetAdditionalAttribute( REFRESHONLY, "Y" );
		}

		protected void SetSerializationRequestFlag( bool isRequest )
		{
			// Goes through the explicit interface because SetRequestFlag is not public on
			// IDOUpdateItems. It affects only items added afterwards, since Add stamps each item
			// when it is inserted.
			IUpdateItemSerialzationNotify notify = updateItems;
			notify.SetRequestFlag( isRequest );
		}
	}

	[MGPreGenSerializer]
	public class IDOUpdateItems : List<IDOUpdateItem>, IUpdateItemSerialzationNotify
	{
		/// <summary>
		/// Controls whether these IDOUpdateItems have a request flag. Items in a request
		/// will have the additional ItemNumber serialization and the superfluous
		/// DataItemNumber attribute removed. These update items are not modifiable after
		/// serialization is completed, so this flag it is important to get this flag correct.
		/// </summary>
		bool requestFlag = true;

		public IDOUpdateItems() : base() { }

		/// <summary>
		/// This hides List.Add rather than overriding it. A call made through a
		/// List&lt;IDOUpdateItem&gt; reference skips the null check and the request-flag stamping.
		/// </summary>
		public void Add( IDOUpdateItem idoItem )
		{
			if ( idoItem == null )
			{
				throw new ArgumentNullException( "idoItem", "Attempt to add a null IDOUpdateItem to an IDOUpdateItems collection." );
			}

			( idoItem as IUpdateItemSerialzationNotify ).SetRequestFlag( requestFlag );
			base.Add( idoItem );
		}

		public IDOUpdateItem FindByItemNumber( int itemNumber )
		{
			// Linear search that returns the first match, or null when no item has that number.
			IDOUpdateItem retResult = null;

			foreach( IDOUpdateItem updateItem in this )
			{
				if ( updateItem.ItemNumber == itemNumber )
				{
					retResult = updateItem;
					break;
				}
			}

			return retResult;
		}

		/// <summary>
		/// Generate an item number for any IDOUpdateItem that does not have one, and give it
		/// the next unique item number. This is hard if not impossible to call on the client,
		/// because items have no inherent numbers and may be new and unsaved at the time it is
		/// called. This method should really be called on the server side.
		/// </summary>
		public void GenerateMissingItemNumbers()
		{
			// Loop through the list, saving the highest used number.
			int newItemNumber = int.MinValue;

			foreach( IDOUpdateItem item in this )
			{
				if (item.HasItemNumber)
					newItemNumber = Math.Max( item.ItemNumber, newItemNumber );
			}

			// If nobody had a number, start at 0; otherwise start after the highest number
			newItemNumber = ( newItemNumber == int.MinValue ? 0 : Math.Max( 0, newItemNumber + 1 ) );

			foreach( IDOUpdateItem item in this )
			{
				if (!item.HasItemNumber)
					item.ItemNumber = newItemNumber++;
			}
		}

		#region IUpdateItemSerialzationNotify Members

		void IUpdateItemSerialzationNotify.SetRequestFlag( bool isRequest )
		{
			requestFlag = isRequest;
		}

		#endregion
	}
	#region Internal data classes

	public class IDOMethodParameter
	{
		/// <summary>
		/// Pass the parameter in byRef mode (default is byVal)
		/// Optional (default = false)
		/// </summary>
		public bool ByRef = false;

		/// <summary>
		/// Parameter is a literal value, and should not be parsed, otherwise, it is
		/// considered a property name. If the parameter value is 'NULL', this attribute is
		/// automatically set to true.
		/// </summary>
		public bool IsLiteral = false;

		// Set when the parameter value is "NULL" or "MESSAGE".
		private bool isNull = false;

		// Set when the parameter value is "MESSAGE". Such parameters are passed ByRef.
		private bool isMessage = false;

		/// <summary>
		/// The parameter value. This should be the complete text of the parameter, and should
		/// not be surrounded by double quotes. If the parameter value is 'NULL', the stored
		/// value is cleared.
		/// </summary>
		public string Value = string.Empty;
	
		public IDOMethodParameter( string paramValue, bool byRef, bool isLiteral)
		{
			Value = paramValue;
			ByRef = byRef;
			IsLiteral = isLiteral;
		
			// The comparisons are case-sensitive. "MESSAGE" keeps its text but forces ByRef.
			// "NULL" overrides the passed flags to literal and by-value and clears Value.
			if ( Value == "MESSAGE" )
			{
				ByRef = true;
				isMessage = true;
				isNull = true;
			}
			else if ( Value == "NULL" )
			{
				isNull = true;
				IsLiteral = true;
				ByRef = false;
				Value = string.Empty;
			}
		}

		public bool IsNull 
		{
			get { return isNull; }
		}
		public bool IsMessage
		{
			get { return isMessage; }
		}  

	}
	public class IDOMethod
	{
		/// <summary>
		/// Created on first access through Parameters, which therefore never returns null.
		/// </summary>
		List<IDOMethodParameter> parameters = null;
		public string Name = string.Empty;
		
		public IDOMethod()
		{	}

		/// <summary>
		/// Gets a collection of call parameters to pass to the method
		/// </summary>
		public List<IDOMethodParameter> Parameters 
		{
			get
			{
				if ( parameters == null )
				{
					parameters = new List<IDOMethodParameter>();
				}

				return parameters;
			}
		}

		public int MessageParameterIndex
		{
			get
			{
				// Index of the first "MESSAGE" parameter, or -1 when there is none.
				int retResult = -1;

				for ( int index = 0; index < Parameters.Count && retResult == -1; index ++ )
				{
					if ( Parameters[index].IsMessage )
					{
						retResult = index;
					}
				}

				return retResult;
			}
		}
	}

	public class SaveOperationStep
	{
		/// <summary>
		/// These shared instances are returned to every caller. Each holds its own mutable
		/// IDOMethod, so changing Method on one of them changes it everywhere.
		/// </summary>
		static readonly SaveOperationStep standardSave = new SaveOperationStep( SaveOperation.Standard );
		static readonly SaveOperationStep refresh = new SaveOperationStep( SaveOperation.Refresh );
		static readonly SaveOperationStep nullAction = new SaveOperationStep( SaveOperation.NullAction );

		SaveOperation saveOperation;

		IDOMethod method = new IDOMethod();

		public SaveOperationStep( SaveOperation operation )
		{
			saveOperation = operation;
		}

		public static SaveOperationStep StandardSave
		{
			get {return standardSave;}
		}

		public static SaveOperationStep Refresh
		{
			get {return refresh;}
		}

		public static SaveOperationStep NullAction
		{
			get {return nullAction;}
		}

		public SaveOperation Operation
		{
			get { return saveOperation; }
		}

		public IDOMethod Method
		{
			get {return method;}
		}
	}

	#endregion
}
