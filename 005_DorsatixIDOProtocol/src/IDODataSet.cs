using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using System.Threading;
using System.Dynamic;
using System.Reflection;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Holds loaded rows in memory with per-row state so that only inserted, changed or deleted rows
  /// go into an update request. Row positions shift when rows are removed, so rows are tracked by
  /// an internal ID that never changes.
  /// </summary>
  public class IDODataSet
  {
    /// <summary>Holds metadata about properties in the IDO</summary>
    GetPropertyInfoResponseData propertyInfo;
    /// <summary>Holds state of each item in the data set</summary>
    readonly RowStateList rowStateList = new RowStateList();
    /// <summary>Connection to IDO (if data set loaded from an IDO, not from a load response), may be null</summary>
    readonly IIDOCommands idoCommands;

    /// <summary>
    /// Starts empty rather than null so the IDOName setter's comparison and the property info
    /// lookup both work before any load.
    /// </summary>
    string idoName = String.Empty;

    public IDODataSet(IIDOCommands idoCommands)
    {
      // May be null; Load, SaveChanges without an ad-hoc connection, and property metadata lookups
      // then cannot run.
      this.idoCommands = idoCommands;
    }

    public IDODataSet() : this((IIDOCommands)null) {}

    public IDODataSet(IIDOCommands idoCommands, LoadCollectionResponseData loadResponse) : this(idoCommands)
    {
      Initialize(loadResponse);
    }
    
    public IDODataSet(LoadCollectionResponseData loadResponse) : this(null, loadResponse) {} 

    #region public  methods
    public void Initialize(LoadCollectionResponseData loadResponse)
    {
      // Replaces every row, so pending changes from an earlier load or AddNew are discarded.
      rowStateList.Clear();
      IDOName = loadResponse.IDOName;
      
      // Convert the items to IDOItemState items
      for (int i = 0; i < loadResponse.Items.Count; i++)
      {
        // Values come from the response by position: the i-th name in PropertyList pairs with the
        // i-th value of each item. Loaded rows are neither new nor modified.
        rowStateList.Add(new IDOItemState(loadResponse.Items[i], loadResponse.PropertyList));
      }
   }

    /// <summary>
    /// Load an IDO using the attached IDOCommands connection
    /// </summary>
    /// <param name="idoName">IDO name to load</param>
    /// <param name="propertyList">CSV list of property names to load</param>
    /// <param name="filter">Optional filtering expression</param>
    /// <param name="orderBy">Optional order by expression</param>
    /// <param name="recordCap">Optional max records to return (-1 = no max/all records)</param>
    /// <returns>returns the number of rows loaded</returns>
    public int Load(string idoName, string propertyList, string filter = null, string orderBy = null, int recordCap = -1)
    {
      // Checked before calling out so a data set built from a load response alone fails with a
      // clear exception.
      if (idoCommands == null) throw new NoIDOConnectionException();

      // Null filter and order-by become empty strings, so the connection always receives non-null
      // text.
      Initialize(idoCommands.LoadCollection(idoName, propertyList, filter??String.Empty, orderBy??String.Empty, recordCap));
      return Count;
    }

    /// <summary>
    /// Remove all rows from data set
    /// </summary>
    public void Clear()
    {
      rowStateList.Clear();
    }

    /// <summary>
    /// Create an update request for all "dirty" records using optimistic locking
    /// </summary>
    /// <returns>Data structure that can be submitted to an IDO</returns>
    public UpdateCollectionRequestData CreateUpdateRequest()
    {
      return CreateUpdateRequest(false);
    }

    /// <summary>
    /// Create an update request for all "dirty" records
    /// Not a normal way to use the IDODataSet class, but helps accomodate unusual cases occasionally
    /// seen from DAs using the API (e.g. Need to pass property values to update that aren't loaded, 
    /// or easier to update using primary keys versus using optimistic locking)
    /// </summary>
    /// <param name="updateByKeys">If true, don't use optimistic locking (use key properties to match IDO record)</param>
    /// <returns>Data structure that can be submitted to an IDO</returns>
    public UpdateCollectionRequestData CreateUpdateRequest(bool updateByKeys)
    {
      UpdateCollectionRequestData updateRequest = new UpdateCollectionRequestData();
      updateRequest.IDOName = IDOName;
      foreach (IDOItemState rowState in rowStateList)
      {
        // IsModified is also true for deleted rows that were loaded, so those are included. A row
        // that was added and then deleted is left out, because it never existed on the server.
        if (rowState.IsModified)
        {
          IDOUpdateItem idoUpdate = new IDOUpdateItem();
          // ItemNumber is the row's current position. RefreshFrom maps the response back by this
          // number, so rows must not be added or removed between building the request and applying
          // its response.
          idoUpdate.ItemNumber = rowStateList.IndexOf(rowState);

          // Specify the update action for the item
          if (rowState.IsNew)
          {
            idoUpdate.Action = UpdateAction.Insert;
          }
          else
          {
            // Without an ItemID, as with a row built by AddNew and never saved, optimistic locking
            // has nothing to compare, so the row is matched by key properties instead.
            if (String.IsNullOrEmpty(rowState.ItemID) || updateByKeys) 
            {
              idoUpdate.UseOptimisticLocking = false;
            }
            else 
            {
              idoUpdate.ItemID = rowState.ItemID;
            }

            if (rowState.IsDeleted) 
            {
              idoUpdate.Action = UpdateAction.Delete;
            }
            else
            {
              idoUpdate.Action = UpdateAction.Update;
            }
          }

          // Every referenced property is sent, including unmodified ones, along with its modified
          // flag, so key values loaded but not changed still reach the server.
          foreach (string propertyName in rowState.ReferencedProperties)
          {
            idoUpdate.Properties.Add(propertyName,rowState.GetPropertyValue(propertyName),rowState.IsPropertyModified(propertyName));
          }
          updateRequest.Items.Add(idoUpdate);
        }
      }
      return updateRequest;
    }

    /// <summary>Update record state (clear modified or deleted flags) according to the response submitted after updating an IDO</summary>
    /// <param name="updateResponse">Response from a call UpdateCollection method of IIDOCommands</param>
    public void RefreshFrom(UpdateCollectionResponseData updateResponse)
    {
      foreach (IDOUpdateItem updateItem in updateResponse.Items)
      {
        // Throws IndexOutOfRangeException if the response carries an item number outside the
        // current rows.
        IDOItemState rowState = GetItemState(updateItem.ItemNumber);
        rowState.RefreshFrom(updateItem);
      }
      // Deleted rows are removed only after every response item has been applied. Removing them
      // earlier would shift positions and make the remaining item numbers point at the wrong rows.
      RemoveDeletedItems();
    }
    #endregion

    #region private methods
    /// <summary>
    /// Deleted rows are collected first and removed afterwards, because a List cannot be changed
    /// while it is being enumerated.
    /// </summary>
    private void RemoveDeletedItems()
    {
      List<IDOItemState> deletedItems = new List<IDOItemState>();
      foreach (IDOItemState item in rowStateList)
      {
        if (item.IsDeleted) deletedItems.Add(item);
      }
      foreach (IDOItemState item in deletedItems)
      {
        rowStateList.Remove(item);
      }
    }
    #endregion

    #region public properties

    public string IDOName
    {
      get { return idoName; }
      set
      {
        if (value != idoName)
        {
          idoName = value;
          // Cached metadata belongs to the old IDO, so it is dropped and fetched again on next
          // use.
          propertyInfo = null;
        }
      }
    }

    /// <summary>
    /// The number of records in loaded in this data set
    /// </summary>
    public int Count
    {
      get { return rowStateList.Count; }
    }
    #endregion

    #region Data manipulation methods

    /// <summary>
    /// Add a new data record to the data set
    /// </summary>
    /// <returns>The index of the new row</returns>
    public int AddNew()
    {
      // A new row gets a process-wide unique ID and starts with no property values. Every property
      // then reads as null until it is set.
      var newItem = new IDOItemState(true);
      rowStateList.Add(newItem);
      return rowStateList.IndexOf(newItem);
    }

    /// <summary>
    /// Add a new row to the data set
    /// </summary>
    /// <returns>Dynamic object that represents the new data set row</returns>
    public dynamic AddNewRow()
    {
      int newItemIndex = AddNew();
      // The row object holds the stable ID, not the index, so it stays valid after earlier rows
      // are removed.
      return new IDODataSetRow(this, rowStateList[newItemIndex].ID);
    }

    /// <summary>
    /// Enumerates each row in the data set
    /// </summary>
    public IEnumerable<dynamic> Rows
    {
      get
      {
        // Use a separate fixed array to enumerate because this allows the user to
        // delete rows using the Rows enumerator.  Even empty rows (no modifications)
        // are supported because data is rows are accessed through the row state list
        // each time a row property is read...
        IDOItemState[] itemStates = rowStateList.ToArray();
        foreach (IDOItemState itemState in itemStates)
        {
          // Each row object looks up its index by ID on every access. A row removed later throws
          // when touched, instead of silently reading another row.
          yield return new IDODataSetRow(this, itemState.ID);
        }
      }
    }

    /// <summary>
    /// Mark the row as deleted so the IDODataset
    /// </summary>
    /// <param name="index"></param>
    public void MarkDeleted(int index)
    {
      // The row stays in the list and is dropped only after a successful save, in RefreshFrom.
      GetItemState(index).IsDeleted = true;
    }

    /// <summary>
    /// Truly remove the row from the data set
    /// </summary>
    /// <param name="index"></param>
    public void Remove(int index)
    {
      IDOItemState itemState = GetItemState(index);
      // Unlike MarkDeleted, nothing is sent to the server for this row. Later rows shift down one
      // index.
      rowStateList.Remove(itemState);
    }

    /// <summary>
    /// Determine if the row has been deleted
    /// </summary>
    /// <param name="index"></param>
    /// <returns></returns>
    public bool IsDeleted(int index)
    {
      return GetItemState(index).IsDeleted;
    }

    /// <summary>
    /// Determines if the given property is a part of this IDO
    /// </summary>
    /// <param name="property">The specified property of interest</param>
    /// <returns>true - it is a part of this IDO, false - it is not</returns>
    public bool ContainsProperty(int index, string property)
    {
      IDOItemState item = GetItemState(index);
      return item.ContainsProperty(property);
    }
    
    /// <summary>
    /// Determines if an IDO property is NULL
    /// </summary>
    /// <param name="index">the data row index</param>
    /// <param name="property">the specified property of interest</param>
    /// <returns>true - the property is null, false - the property has a value</returns>
    public bool IsNull(int index, string property)
    {
      return GetItemState(index).IsNull(property);
    }

    /// <summary>
    /// Gets a property of an IDO data row using runtime type to parse result
    /// </summary>
    /// <param name="index">the data row index</param>
    /// <param name="property">the specified property of interest</param>
    /// <param name="type">The runtime type of the property (usually the ClrType value from PropertyInfo)</param>
    /// <returns></returns>
    public object GetPropertyOfType(int index, string property, Type type)
    {
      IDOItemState item = GetItemState(index);
      string stringValue = item.GetPropertyValue(property);

      object propertyValue;
      // A value that fails to parse as the requested type comes back as IDONull.Value, not as an
      // exception.
      if (!TextUtil.ParseNormalizedString(stringValue,type, out propertyValue))
      {
        propertyValue = IDONull.Value;
      }

      return propertyValue;
    }

    public string GetProperty(int index, string property, string defaultIfNull = null)
    {
      IDOItemState item = GetItemState(index);
      string propertyValue = defaultIfNull;
      if (!item.IsNull(property))
      {
        propertyValue = item.GetPropertyValue(property);
      }
      return propertyValue;
    }

    public T GetProperty<T>(int index, string property) where T:struct
    {
      IDOItemState item = GetItemState(index);
      // No null check here. A null value goes straight to MGType.FromInternal; the overload taking
      // ifNullValue handles null explicitly.
      return MGType.FromInternal<T>(item.GetPropertyValue(property));
    }

    /// <summary>
    /// Simplify the task of getting a non-null value of an IDO property, 
    /// makes use of generic types and default logic for handling null values
    /// </summary>
    /// <typeparam name="T">The value type of the property</typeparam>
    /// <param name="index">Zero based data set row index</param>
    /// <param name="property">IDO Property name</param>    
    /// <param name="ifNullValue">The value to return if the property is null (this parameter is optional)</param>
    public T GetProperty<T>(int index, string property, T ifNullValue) where T:struct
    {
      IDOItemState item = GetItemState(index);
      T propertyValue;
      if (item.IsNull(property))
      {
        propertyValue = ifNullValue;
      }
      else
      {
        propertyValue = MGType.FromInternal<T>(item.GetPropertyValue(property));
      }
      return propertyValue;
    }

    public void SetProperty(int index, string property, object value)
    {
      IDOItemState item = GetItemState(index);
      // This overload always marks the property as modified, even if the value is unchanged.
      item.SetPropertyValue(property, MGType.ToInternal(value));
    }

    public void SetProperty(int index, string property, object value, bool modified)
    {
      IDOItemState item = GetItemState(index);
      item.SetPropertyValue(property, MGType.ToInternal(value), modified);
    }

    /// <summary>
    /// Commits changes to the IDO
    /// </summary>
    /// <param name="idoCmds">Optional ad-hoc connection to the IDO, 
    /// the IDODataSet may use its internal IDOCommands if none is provided here</param>
    public void SaveChanges(bool updateByKeys = false, IIDOCommands idoCmds = null)
    {
      // The passed connection takes precedence over the one given to the constructor. If both are
      // null, a NullReferenceException is thrown rather than NoIDOConnectionException.
      RefreshFrom((idoCmds??idoCommands).UpdateCollection(
        CreateUpdateRequest(updateByKeys)));
    }
    #endregion

    #region Internal methods

    /// <summary>
    /// Return meta data about an IDO property, 
    /// will fetch the meta data from the associated IDO on first call
    /// </summary>
    /// <param name="property">The property to get meta data about</param>
    /// <returns>Meta data about the property or NULL if the property does not exist</returns>
    public PropertyInfo GetPropertyInfo(string property)
    {
      // The first call makes a server round trip and the result is cached until IDOName changes.
      PropertyInfoCollection propertyInfos = GetIDOProperties();
      int propertyIndex = propertyInfos.IndexOf(property);
      // An unknown property name returns null rather than throwing, which lets the dynamic row
      // fall back to the base member lookup.
      if (propertyIndex < 0) return null;
      return propertyInfos[propertyIndex];
    }

    internal int RowIndexFromID(long id)
    {
      return rowStateList.IndexFromID(id);
    }

    internal PropertyInfoCollection GetIDOProperties()
    {
      if (propertyInfo == null)
      {
        if (idoCommands == null) throw new NoIDOConnectionException();
        propertyInfo = idoCommands.GetPropertyInfo(idoName);      
      }
      return propertyInfo.Properties;
    }
    #endregion

    IDOItemState GetItemState(int index)
    {
      // Rejects -1, which RowIndexFromID returns for missing rows, as well as any index past the
      // end.
      if (index < 0 || index > Count - 1) throw new IndexOutOfRangeException();
      return rowStateList[index];
    }

    /// <summary>
    /// Row values are kept as internal-format strings keyed by property name. A property that was
    /// never set reads as the IDONull string.
    /// </summary>
    class IDOItemState
    {     
      #region Nested classes    
      class PropertyState
      {
        /// <summary>
        /// This default is always overwritten by the constructor.
        /// </summary>
        public string Value = IDONull.Value.ToString();
        public bool Modified;

        public PropertyState(string value, bool modified)
        {
          Value = value;
          Modified = modified;
        }
      }
      #endregion

      bool deleted;
      bool isNew;

      readonly long id;
      static long nextId = 1;

      string itemID = string.Empty;
      
      Dictionary<string, PropertyState> propertyValues = new Dictionary<string, PropertyState>();

      public IDOItemState(bool isNew = true)
      {
        this.isNew = isNew;
        // Interlocked keeps IDs unique across threads. The first ID issued is 2, because the
        // counter starts at 1 and is incremented before use.
        this.id = Interlocked.Increment(ref nextId);
      }

      public IDOItemState(IDOItem idoItem, PropertyList propertyList) : this(false)
      {
        itemID = idoItem.ItemID;
        for (int i = 0; i<propertyList.Count; i++)
        {
          SetPropertyValue(propertyList[i], idoItem.PropertyValues[i].Value, false);
        }
      }

      public long ID { get { return id; } }

      public string ItemID { get { return itemID; } }

      public bool IsNew
      {
        get
        {
          // A deleted row is never reported as new, so CreateUpdateRequest never sends an insert
          // for a deleted row.
          return !IsDeleted && isNew;
        }
      }

      public bool IsModified
      {
        get
        {
          bool modified = false;
          // A deleted row counts as modified only if it came from the server. For a row added then
          // deleted, nothing is sent.
          if (IsDeleted) modified = !isNew;
          else modified = AnyModifiedPropertyValues;
          return modified;
        }
      }

      public bool IsDeleted 
      { 
        get{ return deleted;} 
        set{ deleted = value;}
      }

      public bool ToggleDeleted()
      {
        deleted = !deleted;
        return deleted;
      }

      public bool IsNull(string property)
      {
        return IDONull.IsNull(GetPropertyValue(property));
      }

      public string GetPropertyValue(string property)
      {
        string propertyValue = IDONull.Value.ToString();
        if (propertyValues.ContainsKey(property))
        {
          propertyValue = propertyValues[property].Value;
        }
        return propertyValue;
      }

      public void SetPropertyValue(string property, string internalValue)
      {
        SetPropertyValue(property, internalValue, true);
      }

      public void SetPropertyValue(string property, string internalValue, bool modified)
      {
        PropertyState propertyState;
        if (propertyValues.TryGetValue(property, out propertyState))
        {
          propertyState.Value = internalValue;
          propertyState.Modified = modified;
          return;
        }
        // The first write to a property adds it to ReferencedProperties, so it is included in
        // later update requests.
        propertyValues[property] = new PropertyState(internalValue, modified);
      }

      public bool IsPropertyModified(string property)
      {
        bool modified = false;
        if (propertyValues.ContainsKey(property))
        {
          modified = propertyValues[property].Modified;
        }
        return modified;
      }

      public IEnumerable<string> ReferencedProperties
      {
        get 
        {
          return propertyValues.Keys;
        }
      }

      public bool ContainsProperty(string property)
      {
        bool contains = false;
        foreach (string p in ReferencedProperties)
        {
          if (property == p)
          {
            contains = true; 
            break;
          }
        }
        return contains;
      }

      /// <summary>
      /// Use to update pending changes state of the object (e.g. call after updating the IDO)
      /// </summary>
      /// <param name="item">The specific item details used to refresh state, 
      /// typically from the response of an IDO update request</param>
      public void RefreshFrom(Dorsatix.IDO.Protocol.IDOUpdateItem item)
      {
        // update property values to original value and clear all "modified" flags
        itemID = item.ItemID;
        foreach (IDOUpdateProperty prop in item.Properties)
        {
          // Values are replaced with what the server returned, and every modified flag is cleared,
          // so a second save sends only later changes. Properties missing from the response keep
          // their old modified flags.
          SetPropertyValue(prop.Name, prop.Value, false);
        }
        // After a successful insert, the row is treated as existing, so the next save sends an
        // update instead of another insert.
        isNew = false;
      }

      bool AnyModifiedPropertyValues
      {
        get 
        { 
          bool modified = false;
          foreach (PropertyState propState in propertyValues.Values)
          {
            if (propState.Modified)
            {
              modified = true; break;
            }
          }
          return modified;
        }
      }
    }

    /// <summary>
    /// Class allows this:
    /// dynamic row = mydataset.Rows.First();
    /// lstBox.Items.Add(row.Name.ToString());
    /// </summary>
    class IDODataSetRow : DynamicObject
    {
      private readonly IDODataSet dataSet;
      private readonly long id;
      
      public IDODataSetRow(IDODataSet dataSet, long id)
      {
        this.dataSet = dataSet;
        this.id = id;
      }

      public override IEnumerable<string> GetDynamicMemberNames()
      {
        // Properties with a contains relationship are left out of the dynamic member list. Listing
        // the members needs a connection for metadata.
        return dataSet.GetIDOProperties().Where(propInfo => propInfo.IsContainsRelationship == false).Select(propInfo => propInfo.Name);
      }
      
      public override bool TryGetMember(GetMemberBinder binder, out object result)
      {
        bool returnValue = true;

        PropertyInfo info = dataSet.GetPropertyInfo(binder.Name);
        if (info != null)
        {
          int index = DataSetIndex;
          if (dataSet.IsNull(index, binder.Name))
          {
            // A null IDO value is returned as a CLR null instead of IDONull.
            result = null;
          }
          else
          {
            result = dataSet.GetPropertyOfType(index, binder.Name, dataSet.GetPropertyInfo(binder.Name).ClrType);
          }
        }
        else
        {
          returnValue = base.TryGetMember(binder, out result); // continue
        }
        return returnValue;
      }

      public override bool TrySetMember(SetMemberBinder binder, object value)
      {
        bool returnValue = true;
        PropertyInfo info = dataSet.GetPropertyInfo(binder.Name);
        if (info != null)
        {
          dataSet.SetProperty(DataSetIndex, info.Name, value);
        }
        else
        {
          returnValue = base.TrySetMember(binder, value); // continue
        }
        return returnValue;
      }
     

      public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
      {
        bool returnValue = true;
        // Only the method name is checked. Any arguments are ignored.
        if (binder.Name == "Delete")
        {
          result = null;
          Delete();
        }
        else
        {
          returnValue = base.TryInvokeMember(binder, args, out result); // continue
        }
        return returnValue;
      }

      public void Delete()
      {
        dataSet.MarkDeleted(DataSetIndex);
      }

      private int DataSetIndex
      {
        get
        {
          var index = dataSet.RowIndexFromID(id);
          if (index == -1) throw new MGException("Row is no longer in the IDODataSet");
          return index;
        }
      }
    }

    /// <summary>
    /// A List kept in step with an ID index. Rows must be added and removed through these hiding
    /// methods, because calls made through a List&lt;IDOItemState&gt; reference would bypass them
    /// and leave the index stale.
    /// </summary>
    class RowStateList : List<IDOItemState>  
    {
      internal RowStateList(){}

      readonly Dictionary<long, IDOItemState> itemStateById = new Dictionary<long, IDOItemState>();

      public new void Clear()
      {
        base.Clear();
        itemStateById.Clear();
      }

      public new void Add(IDOItemState item)
      {
        base.Add(item);
        itemStateById[item.ID] = item;
      }

      public new void AddRange(IEnumerable<IDOItemState> items)
      {
        foreach(var item in items) Add(item);
      }

      public new void Remove(IDOItemState item)
      {
        base.Remove(item);
        itemStateById.Remove(item.ID);
      }

      internal IDOItemState GetByID(long id)
      {
        IDOItemState item = null;
        if (!itemStateById.TryGetValue(id, out item))
        {
          item = null;
        }
        return item;
      }

      internal int IndexFromID(long id)
      {
        var item = GetByID(id);
        // IndexOf is a linear search, so each access to a dynamic row is O(n) in the row count.
        if (item != null) return IndexOf(item);
        return -1;
      }

    }
  }
}
