/*
 * Turns pending DataTable row changes into update-collection requests for a remote IDO service,
 * sends them over the client's session, and writes the values the server returns back into the
 * same rows. Each changed row becomes one request item whose ItemNo is the row's index in its
 * table, and that index is how response items find their row again. Outgoing values are formatted
 * by the property's IDO data type, and incoming values are parsed back to the column's .NET type
 * or kept as text. Save and Exec need the _url and _sessionID fields set beforehand, and Exec
 * copies returned parameter values back into the caller's array.
 */
using System.Data;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml.Linq;
using System.IO;
using System.Linq;
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace InventoryImporter
{
    /// <summary>
    /// Industrial Data Object (IDO) client that communicates with Infor Dorsatix over HTTP.
    /// </summary>
    public partial class IDOClient : System.IDisposable
    {
        /// <summary>
        /// Create update request item for cross-version compatibility.
        /// </summary>
        /// <param name="templates">Cached property templates.</param>
        /// <param name="collection">IDO/IDF collection name.</param>
        /// <param name="dr">Row being updated.</param>
        UpdateCollectionRequestDataItem CreateUpdateRequestItem(Dictionary<string, List<PropertyInfo>> templates, // Collection to property templates.
                                                                string collection, // Name of IDO/IDF.
                                                                ref DataRow dr) // Row being updated.
        {
            // Builds one request item from a single row, like the per-row loop in Save. It differs
            // in three ways: data types come from the cached templates, key columns are found
            // through the column's IsKey extended property rather than a fresh property list, and
            // an added row keeps whatever _ItemId it has as its ID.
            try
            {
                // The row's index becomes the item number, and the response echoes it so
                // RetrieveUpdateResponseItem can find this row again; IndexOf gives -1 for a row
                // that isn't in its table.
                var rownumber = dr.Table.Rows.IndexOf(dr);
                var itemdata = new UpdateCollectionRequestDataItem()
                {
                    ItemNo = rownumber.ToString(),
                    UseKeys = "N",
                    ID = ""
                };
                // _ItemId holds the server-side identifier written back by
                // RetrieveUpdateResponseItem or by Save; without that column ID stays empty and
                // the item always falls back to key lookup.
                if (dr.Table.Columns.Contains("_ItemId"))
                {
                    switch (dr.RowState)
                    {
                        case DataRowState.Added:
                        case DataRowState.Modified:
                            {
                                itemdata.ID = dr["_ItemId"].ToString();
                                break;
                            }

                        case DataRowState.Deleted:
                            {
                                // A deleted row has no current version and reading it would throw,
                                // so the identifier is read from the Original version.
                                itemdata.ID = dr["_ItemId", DataRowVersion.Original].ToString();
                                break;
                            }
                    }
                }
                // A null or empty ID both ask the server to locate the row by its key properties.
                if (string.IsNullOrEmpty(itemdata.ID))
                    itemdata.UseKeys = "Y";
                // Only Added, Modified and Deleted map to real actions; Unchanged and Detached
                // rows get "None".
                switch (dr.RowState)
                {
                    case DataRowState.Added:
                        {
                            itemdata.Action = "Insert";
                            break;
                        }

                    case DataRowState.Modified:
                        {
                            itemdata.Action = "Update";
                            break;
                        }

                    case DataRowState.Deleted:
                        {
                            itemdata.Action = "Delete";
                            break;
                        }

                    default:
                        {
                            itemdata.Action = "None";
                            break;
                        }
                }
                itemdata.Properties = new List<UpdateCollectionRequestDataItemProperty>();
                // Every column except _ItemId becomes a property, so the item carries the whole
                // row and the Modified flag tells which values count as changed.
                foreach (DataColumn c in dr.Table.Columns)
                {
                    if (c.ColumnName != "_ItemId")
                    {
                        var prop = new UpdateCollectionRequestDataItemProperty()
                        {
                            Name = c.ColumnName,
                            Modified = "N"
                        };
                        // Inserts and deletes flag every property as modified. For updates,
                        // columns whose IsKey or ReadOnly extended property converts to true are
                        // flagged "N", but their values are still sent. A column without these
                        // extended properties stays "Y".
                        switch (dr.RowState)
                        {
                            case DataRowState.Added:
                            case DataRowState.Deleted:
                                {
                                    prop.Modified = "Y";
                                    break;
                                }

                            case DataRowState.Modified:
                                {
                                    prop.Modified = "Y";
                                    if (c.ExtendedProperties.ContainsKey("IsKey") && Conversions.ToBoolean(c.ExtendedProperties["IsKey"]))
                                        prop.Modified = "N";
                                    if (c.ExtendedProperties.ContainsKey("ReadOnly") && Conversions.ToBoolean(c.ExtendedProperties["ReadOnly"]))
                                        prop.Modified = "N";
                                    break;
                                }
                        }
                        // The type defaults to String when there is no template list for the
                        // collection or no template whose name matches the column name ignoring
                        // case; with several matches the first one wins.
                        var type = IDODataType.String;
                        if (templates.ContainsKey(collection) && templates[collection].Any(x => x.Name.ToLower().Equals(c.ColumnName.ToLower())))
                            type = GetDorsatixDataTypeInternal(templates[collection].Where(x => x.Name.ToLower().Equals(c.ColumnName.ToLower())).FirstOrDefault().DataType);
                        string s = null;
                        // Deleted rows read the Original version and any other state reads the
                        // current value; a DBNull leaves s null, which goes out as a null Value.
                        switch (dr.RowState)
                        {
                            case DataRowState.Deleted:
                                {
                                    if (dr.HasVersion(DataRowVersion.Original) && !dr.IsNull(c, DataRowVersion.Original))
                                        s = dr[c, DataRowVersion.Original].ToString();
                                    break;
                                }

                            default:
                                {
                                    if (!dr.IsNull(c))
                                        s = dr[c].ToString();
                                    break;
                                }
                        }
                        // Null and empty values skip formatting, and a value that fails IsDate or
                        // IsNumeric is sent as it is. Example: a Decimal "12.5" becomes "12.50000"
                        // and an Integer "7.6" is rounded by Conversions.ToInteger to "8". Dates
                        // go out as yyyyMMdd HH:mm:ss.fff text.
                        if (!string.IsNullOrEmpty(s))
                        {
                            switch (type)
                            {
                                case IDODataType.Date:
                                    {
                                        if (Information.IsDate(s))
                                            s = Conversions.ToDate(s).ToString("yyyyMMdd HH:mm:ss.fff");
                                        break;
                                    }

                                case IDODataType.Decimal:
                                    {
                                        if (Versioned.IsNumeric(s))
                                            s = Conversions.ToDecimal(s).ToString("0.00000");
                                        break;
                                    }

                                case IDODataType.Integer:
                                    {
                                        if (Versioned.IsNumeric(s))
                                            s = Conversions.ToInteger(s).ToString();
                                        break;
                                    }

                                case IDODataType.String:
                                    {
                                        if (c.ExtendedProperties.ContainsKey("MaxLength") && Conversions.ToInteger(c.ExtendedProperties["MaxLength"]) > 0)
                                        {
                                            int l = s.Length;
                                            int m = Conversions.ToInteger(c.ExtendedProperties["MaxLength"]);
                                        }

                                        break;
                                    }
                            }
                        }

                        // Single quotes are doubled after formatting, for every type, so "a'b" is
                        // sent as "a''b"; a null value stays null.
                        if (s is not null && s.Contains("'"))
                        {
                            s = s.Replace("'", "''");
                        }
                        prop.Value = s;
                        itemdata.Properties.Add(prop);
                    }
                }
                return itemdata;
            }
            catch (System.Exception ex)
            {
                // Passes the same exception object on to the caller.
                throw ex;
            }
        }

        /// <summary>
        /// Retrieve update response values.
        /// </summary>
        /// <param name="ds">Dataset to update.</param>
        /// <param name="collection">Name of IDO/IDF collection.</param>
        /// <param name="templates">Property templates.</param>
        /// <param name="item">Update response item.</param>
        void RetrieveUpdateResponseItem(ref DataSet ds, // Dataset to update.
                                        string collection, // Name of IDO/IDF collection.
                                        Dictionary<string, List<PropertyInfo>> templates, // Property templates.
                                        UpdateCollectionResponseDataItem item) // Update response item.
        {
            // Writes one response item into the row of the table named after the collection whose
            // index equals ItemNo, and then repeats this for each nested item.
            try
            {
                // DataSet.Tables returns null when no table has this name, and the next use of
                // table then throws; that exception is rethrown to the caller.
                var table = ds.Tables[collection];
                // ItemNo is the row index sent in the request; a non-numeric ItemNo makes
                // Conversions.ToInteger throw.
                int rownumber = Conversions.ToInteger(item.ItemNo);
                if (table.Rows.Count >= rownumber)
                {
                    // The column is added the first time it is needed, so that later update items
                    // built from this table can carry the server's ID and use UseKeys "N".
                    if (!table.Columns.Contains("_ItemId"))
                    {
                        table.Columns.Add("_ItemId", typeof(string));
                    }
                    table.Rows[rownumber]["_ItemId"] = item.ID;
                    // A property with a null value, or with no column of the same name, is skipped
                    // and the row keeps its current value there.
                    for (int i = 0; i < item.Properties.Count; i++)
                    {
                        string name = item.Properties[i].Name;
                        object value = item.Properties[i].Value;
                        if (value is not null)
                        {
                            if (table.Columns.Contains(name))
                            {
                                var type = IDODataType.String;
                                if (templates.ContainsKey(collection) && templates[collection].Any(x => x.Name.ToLower().Equals(name.ToLower())))
                                {
                                    type = GetDorsatixDataTypeInternal(templates[collection].Where(x => x.Name.ToLower().Equals(name.ToLower())).FirstOrDefault().DataType);
                                }
                                // DataType.Name is the short .NET type name, such as "DateTime",
                                // "Decimal", "Int32" or "String". It decides whether the parsed
                                // value itself or its text is stored.
                                var columnType = table.Columns[name].DataType.Name;
                                switch (type)
                                {
                                    case IDODataType.Date:
                                        {
                                            try
                                            {
                                                // Incoming dates must match yyyyMMdd HH:mm:ss.fff
                                                // exactly. Any other form throws here, and the catch
                                                // leaves the cell unchanged. Non-date columns
                                                // receive yyyy-MM-dd HH:mm:ss.fff text instead.
                                                var date = DateTime.ParseExact(value.ToString(), "yyyyMMdd HH:mm:ss.fff", System.Globalization.CultureInfo.CurrentCulture);
                                                if (columnType == "Date" || columnType == "DateTime")
                                                {
                                                    table.Rows[rownumber][name] = date;
                                                }
                                                else
                                                {
                                                    table.Rows[rownumber][name] = date.ToString("yyyy-MM-dd HH:mm:ss.fff");
                                                }
                                            }
                                            catch (System.Exception)
                                            {
                                                // do nothing
                                            }

                                            break;
                                        }

                                    case IDODataType.Decimal:
                                        {
                                            // continue moves to the next property of the for loop,
                                            // so a non-numeric value leaves the cell untouched.
                                            // Non-Decimal columns get five fixed decimals: 3 is
                                            // stored as "3.00000".
                                            if (!Versioned.IsNumeric(value))
                                                continue;
                                            decimal number = Conversions.ToDecimal(value);
                                            if (columnType == "Decimal")
                                            {
                                                table.Rows[rownumber][name] = number;
                                            }
                                            else
                                            {
                                                table.Rows[rownumber][name] = number.ToString("0.00000");
                                            }

                                            break;
                                        }

                                    case IDODataType.Integer:
                                        {
                                            // A numeric but fractional value is rounded by
                                            // Conversions.ToInteger, so "4.6" is stored as 5, or
                                            // as "5" in a column that isn't Int32.
                                            if (!Versioned.IsNumeric(value))
                                                continue;
                                            int number = Conversions.ToInteger(value);
                                            if (columnType == "Int32")
                                            {
                                                table.Rows[rownumber][name] = number;
                                            }
                                            else
                                            {
                                                table.Rows[rownumber][name] = number.ToString();
                                            }

                                            break;
                                        }

                                    // Guid, Object and String values are all stored in their
                                    // ToString form, whatever the column's type.
                                    case IDODataType.Guid:
                                        {
                                            table.Rows[rownumber][name] = value.ToString();
                                            break;
                                        }

                                    case IDODataType.Object:
                                        {
                                            table.Rows[rownumber][name] = value.ToString();
                                            break;
                                        }

                                    case IDODataType.String:
                                        {
                                            table.Rows[rownumber][name] = value.ToString();
                                            break;
                                        }
                                }
                            }
                        }
                    }

                    // Nested items are written to the table named by the nested update's Name in
                    // the same DataSet, and each nested ItemNo indexes that table's rows. The step
                    // runs only when CollectionID is non-empty.
                    if (item.NestedUpdate is not null && !string.IsNullOrEmpty(item.NestedUpdate.CollectionID))
                    {
                        foreach (var x in item.NestedUpdate.ItemList.Items)
                        {
                            RetrieveUpdateResponseItem(ref ds, item.NestedUpdate.Name, templates, x);
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Saves a IDO DataTable. The IDO DataTable table name must be set to the IDO Collection name.
        /// </summary>
        /// <param name="ido">IDO DataTable to save.</param>
        public void Save(ref DataTable ido) // IDO DataTable to save.
        {
            // Sends every pending insert, update and delete of the table in a single request. It
            // then writes the returned values back into the rows and commits the changes locally.
            try
            {
                // Both connection fields are checked before anything is built, so a missing URL or
                // session fails without any request being sent.
                if (string.IsNullOrEmpty(_url))
                {
                    throw new System.Exception("Invalid runtime URL.");
                }
                if (string.IsNullOrEmpty(_sessionID))
                {
                    throw new System.Exception("You must login first.");
                }
                if (ido is null)
                {
                    throw new System.Exception("IDO DataTable missing or no data supplied.");
                }
                // TableName is sent as the collection name and used to fetch the property list. A
                // name made only of whitespace is rejected.
                if (string.IsNullOrEmpty(ido.TableName.Trim()))
                {
                    throw new System.Exception("IDO DataTable not named.");
                }
                // No columns, no rows, or no pending changes (GetChanges returns null when nothing
                // changed) ends the call without contacting the server and leaves row states as
                // they were.
                if (ido.Columns.Count == 0 || ido.Rows.Count == 0 || ido.GetChanges() is null || ido.GetChanges().Rows.Count == 0)
                {
                    return;
                }
                // Every changed row is added to this single UpdateCollection item list, whose Name
                // is the table name.
                var updateRequest = new UpdateCollectionRequest()
                {
                    ProtocolVersion = _protocolVersion,
                    SessionID = _sessionID,
                    RequestHeader = new UpdateCollectionRequestHeader()
                    {
                        InitiatorType = "",
                        InitiatorName = "",
                        SourceName = "",
                        TargetName = "",
                        Type = "UpdateCollection",
                        RequestData = new UpdateCollectionRequestData()
                        {
                            UpdateCollection = new UpdateCollectionRequestDataUpdateCollection()
                            {
                                Name = ido.TableName,
                                LinkBy = null,
                                CollectionID = "",
                                RefreshAfterUpdate = "Y",
                                ItemList = new UpdateCollectionRequestDataItems()
                                {
                                    Items = new List<UpdateCollectionRequestDataItem>()
                                }
                            }
                        }
                    }
                };

                // Get names of all columns in request.
                var names = new List<string>();
                foreach (DataColumn c in ido.Columns)
                    names.Add(c.ColumnName);

                // Get names of properties marked as keys.
                var keys = new List<string>();
                // The property list is fetched once per save. It supplies both the key names and
                // each column's data type, for building the request and for reading the response.
                var props = GetPropertyList(ido.TableName);
                foreach (var pp in props)
                {
                    // Key properties are the ones a Modified row never flags as modified, whatever
                    // the column's own extended properties say.
                    if (pp.IsKey)
                        keys.Add(pp.Name);
                }
                foreach (DataRow dr in ido.Rows)
                {
                    // Skipped rows add no item, but the indices of the others still count every
                    // row in the table.
                    if (dr.RowState == DataRowState.Detached || dr.RowState == DataRowState.Unchanged)
                        continue; // skip unchanged or invalid rows.
                    // For example, if only rows 0 and 3 changed, the request holds items "0" and
                    // "3", and the response writes back to rows 0 and 3.
                    int rownumber = ido.Rows.IndexOf(dr);
                    var itemdata = new UpdateCollectionRequestDataItem()
                    {
                        ItemNo = rownumber.ToString(),
                        UseKeys = "N",
                        ID = ""
                    };
                    if (dr.Table.Columns.Contains("_ItemId"))
                    {
                        switch (dr.RowState)
                        {
                            case DataRowState.Added:
                            case DataRowState.Modified:
                                {
                                    itemdata.ID = dr["_ItemId"].ToString();
                                    break;
                                }

                            case DataRowState.Deleted:
                                {
                                    // A deleted row's current values can't be read, so its ID
                                    // comes from the Original version.
                                    itemdata.ID = dr["_ItemId", DataRowVersion.Original].ToString();
                                    break;
                                }
                        }
                    }
                    // UseKeys is decided here from the _ItemId value, before an insert's ID is
                    // cleared below. An added row with a filled _ItemId therefore goes out with
                    // UseKeys "N" and an empty ID.
                    if (string.IsNullOrEmpty(itemdata.ID))
                        itemdata.UseKeys = "Y";
                    switch (dr.RowState)
                    {
                        case DataRowState.Added:
                            {
                                itemdata.Action = "Insert";
                                itemdata.ID = "";
                                break;
                            }

                        case DataRowState.Modified:
                            {
                                itemdata.Action = "Update";
                                break;
                            }

                        case DataRowState.Deleted:
                            {
                                itemdata.Action = "Delete";
                                break;
                            }

                        default:
                            {
                                itemdata.Action = "None";
                                break;
                            }
                    }
                    itemdata.Properties = new List<UpdateCollectionRequestDataItemProperty>();
                    // Each column except _ItemId becomes one property. The order of properties in
                    // the item follows the column order.
                    foreach (DataColumn c in ido.Columns)
                    {
                        if (c.ColumnName != "_ItemId")
                        {
                            var prop = new UpdateCollectionRequestDataItemProperty()
                            {
                                Name = c.ColumnName,
                                Modified = "N"
                            };
                            // Inserts and deletes flag every property as modified. For updates,
                            // columns named in the key list or marked ReadOnly are flagged "N",
                            // but their values are still sent.
                            switch (dr.RowState)
                            {
                                case DataRowState.Added:
                                case DataRowState.Deleted:
                                    {
                                        prop.Modified = "Y";
                                        break;
                                    }

                                case DataRowState.Modified:
                                    {
                                        prop.Modified = "Y";
                                        if (keys is not null && keys.Contains(c.ColumnName))
                                            prop.Modified = "N";
                                        if (c.ExtendedProperties.ContainsKey("ReadOnly") && Conversions.ToBoolean(c.ExtendedProperties["ReadOnly"]))
                                            prop.Modified = "N";
                                        break;
                                    }
                            }
                            // Type lookup matches the property name to the column name ignoring
                            // case. Without a match the value is treated as a String and gets no
                            // numeric or date formatting.
                            var type = IDODataType.String;
                            if (props.Any(x => x.Name.ToLower().Equals(c.ColumnName.ToLower())))
                            {
                                type = GetDorsatixDataTypeInternal(props.Where(x => x.Name.ToLower().Equals(c.ColumnName.ToLower())).FirstOrDefault().DataType);
                            }
                            string s = null;
                            // Rows reaching this point are Added, Modified or Deleted, so one of
                            // these cases always sets s unless the value is DBNull.
                            switch (dr.RowState)
                            {
                                case DataRowState.Deleted:
                                    {
                                        if (dr.HasVersion(DataRowVersion.Original) && !dr.IsNull(c, DataRowVersion.Original))
                                            s = dr[c, DataRowVersion.Original].ToString();
                                        break;
                                    }

                                case DataRowState.Added or DataRowState.Modified:
                                    {
                                        if (dr.IsNull(c)) break;
                                        s = dr[c].ToString();
                                        break;
                                    }
                            }
                            // Formatting matches CreateUpdateRequestItem. Numbers and dates that
                            // don't parse are sent unchanged, and Integer values are rounded, so
                            // "2.5" becomes "2" under Conversions.ToInteger's rounding to even.
                            if (!string.IsNullOrEmpty(s))
                            {
                                switch (type)
                                {
                                    case IDODataType.Date:
                                        {
                                            if (Information.IsDate(s))
                                                s = Conversions.ToDate(s).ToString("yyyyMMdd HH:mm:ss.fff");
                                            break;
                                        }
                                    case IDODataType.Decimal:
                                        {
                                            if (Versioned.IsNumeric(s))
                                                s = Conversions.ToDecimal(s).ToString("0.00000");
                                            break;
                                        }
                                    case IDODataType.Integer:
                                        {
                                            if (Versioned.IsNumeric(s))
                                                s = Conversions.ToInteger(s).ToString();
                                            break;
                                        }
                                    case IDODataType.String:
                                        {
                                            if (c.ExtendedProperties.ContainsKey("MaxLength") && Conversions.ToInteger(c.ExtendedProperties["MaxLength"]) > 0)
                                            {
                                                int l = s.Length;
                                                int m = Conversions.ToInteger(c.ExtendedProperties["MaxLength"]);
                                            }

                                            break;
                                        }
                                }
                            }

                            // Quotes are doubled after type formatting, so the doubled form is
                            // what the server receives.
                            if (s is not null && s.Contains("'"))
                            {
                                s = s.Replace("'", "''");
                            }
                            prop.Value = s;
                            itemdata.Properties.Add(prop);
                        }
                    }
                    updateRequest.RequestHeader.RequestData.UpdateCollection.ItemList.Items.Add(itemdata);
                }

                // The request object is serialized into memory. The stream is rewound to the start
                // before XDocument.Load, which reads from the current position and would find
                // nothing at the end.
                var serializer = new XmlSerializer(typeof(UpdateCollectionRequest));
                XDocument request = null;
                using (var stream = new MemoryStream())
                {
                    serializer.Serialize(stream, updateRequest);
                    stream.Flush();
                    stream.Seek(0L, System.IO.SeekOrigin.Begin);
                    request = XDocument.Load(stream);
                }

                // Send update request.
                var result = GetWebResponse<UpdateCollectionResponse>(_url, request);
                // A null result means no usable response came back, and the table's changes stay
                // pending.
                if (result is null)
                {
                    throw new System.Exception("Could not process request.");
                }
                // Only an ErrorInfo with a non-empty Message aborts the save. An ErrorInfo with an
                // empty message is ignored and the response items are still applied.
                if (result.ResponseHeader.ErrorInfo is not null)
                {
                    if (!string.IsNullOrEmpty(result.ResponseHeader.ErrorInfo.Message))
                    {
                        throw new System.Exception(result.ResponseHeader.ErrorInfo.Message);
                    }
                }

                // Process items.
                foreach (var item in result.ResponseHeader.ResponseData.UpdateCollection.ItemList.Items)
                {
                    // ItemNo carries back the row index that was sent in the request.
                    int rownumber = Conversions.ToInteger(item.ItemNo);
                    // A deleted row can't take values; AcceptChanges below removes it.
                    if (ido.Rows.Count >= rownumber && ido.Rows[rownumber].RowState != DataRowState.Deleted)
                    {
                        // The column is added on first need. The server's ID is stored in it so
                        // that later saves of these rows can send that ID instead of relying on
                        // key lookup.
                        if (!ido.Columns.Contains("_ItemId"))
                        {
                            ido.Columns.Add("_ItemId", typeof(string));
                        }
                        ido.Rows[rownumber]["_ItemId"] = item.ID;
                        // A null value, or a property without a matching column, leaves the cell
                        // as it was.
                        for (int i = 0; i < item.Properties.Count; i++)
                        {
                            string name = item.Properties[i].Name;
                            object value = item.Properties[i].Value;
                            if (value is not null)
                            {
                                if (ido.Columns.Contains(name))
                                {
                                    var type = IDODataType.String;
                                    if (props.Any(x => x.Name.ToLower().Equals(name.ToLower())))
                                    {
                                        type = GetDorsatixDataTypeInternal(props.Where(x => x.Name.ToLower().Equals(name.ToLower())).FirstOrDefault().DataType);
                                    }
                                    // The column's .NET type name decides whether the typed value
                                    // or its text form is stored.
                                    var columnType = ido.Columns[name].DataType.Name;
                                    switch (type)
                                    {
                                        case IDODataType.Date:
                                            {
                                                try
                                                {
                                                    // The date must match yyyyMMdd HH:mm:ss.fff exactly.
                                                    // A mismatch throws, and the catch leaves the cell
                                                    // unchanged.
                                                    var date = DateTime.ParseExact(value.ToString(), "yyyyMMdd HH:mm:ss.fff", System.Globalization.CultureInfo.CurrentCulture);
                                                    if (columnType == "Date" || columnType == "DateTime")
                                                    {
                                                        ido.Rows[rownumber][name] = date;
                                                    }
                                                    else
                                                    {
                                                        ido.Rows[rownumber][name] = date.ToString("yyyy-MM-dd HH:mm:ss.fff");
                                                    }
                                                }
                                                catch (System.Exception)
                                                {
                                                    // do nothing
                                                }

                                                break;
                                            }

                                        case IDODataType.Decimal:
                                            {
                                                // continue skips to the next property, so a
                                                // non-numeric value is never written.
                                                if (!Versioned.IsNumeric(value))
                                                    continue;
                                                decimal number = Conversions.ToDecimal(value);
                                                if (columnType == "Decimal")
                                                {
                                                    ido.Rows[rownumber][name] = number;
                                                }
                                                else
                                                {
                                                    ido.Rows[rownumber][name] = number.ToString("0.00000");
                                                }

                                                break;
                                            }

                                        case IDODataType.Integer:
                                            {
                                                if (!Versioned.IsNumeric(value))
                                                    continue;
                                                // Conversions.ToInteger rounds fractional text, and
                                                // a value outside the Int32 range throws, which
                                                // aborts the whole save before AcceptChanges.
                                                int number = Conversions.ToInteger(value);
                                                if (columnType == "Int32")
                                                {
                                                    ido.Rows[rownumber][name] = number;
                                                }
                                                else
                                                {
                                                    ido.Rows[rownumber][name] = number.ToString();
                                                }

                                                break;
                                            }

                                        // Guid, Object and String values are stored in their
                                        // ToString form.
                                        case IDODataType.Guid:
                                            {
                                                ido.Rows[rownumber][name] = value.ToString();
                                                break;
                                            }

                                        case IDODataType.Object:
                                            {
                                                ido.Rows[rownumber][name] = value.ToString();
                                                break;
                                            }

                                        case IDODataType.String:
                                            {
                                                ido.Rows[rownumber][name] = value.ToString();
                                                break;
                                            }
                                    }
                                }
                            }
                        }
                    }
                }
                // AcceptChanges removes deleted rows and marks added and modified rows Unchanged,
                // so an immediate second Save returns early. It runs only after the whole response
                // has been applied; any exception before this point leaves the changes pending.
                ido.AcceptChanges();
            }
            catch (System.Exception ex)
            {
                // The same exception object is passed on.
                throw ex;
            }
        }

        /// <summary>
        /// Invokes an IDO method call.
        /// </summary>
        /// <param name="collection">IDO collection name.</param>
        /// <param name="method">IDO method name.</param>
        /// <param name="args">Method parameters.</param>
        public void Exec(string collection, // IDO collection name.
                         string method, // IDO method name.
                         ref string[] args) // Method parameters.
        {
            // Calls a named method on a collection, passing args by position. The server's
            // returned values then overwrite the elements of the same array.
            try
            {
                if (string.IsNullOrEmpty(_url))
                {
                    throw new System.Exception("Invalid runtime URL.");
                }
                if (string.IsNullOrEmpty(_sessionID))
                {
                    throw new System.Exception("You must login first.");
                }
                var invokerequest = new InvokeRequest()
                {
                    ProtocolVersion = _protocolVersion,
                    SessionID = _sessionID,
                    RequestHeader = new InvokeRequestHeader()
                    {
                        Type = "Invoke",
                        RequestData = new InvokeRequestData()
                        {
                            Name = collection,
                            Method = method,
                            ParameterList = new InvokeRequestParameters()
                            {
                                Parameters = new List<InvokeRequestParameter>()
                            }
                        }
                    }
                };
                // Each argument is sent with ByRef "Y", and an empty string is sent as a null
                // value. A null or empty args array sends no parameters.
                if (args is not null && args.Length > 0)
                {
                    foreach (string s in args)
                    {
                        invokerequest.RequestHeader.RequestData.ParameterList.Parameters.Add(new InvokeRequestParameter()
                        {
                            ByRef = "Y",
                            Value = !string.IsNullOrEmpty(s) ? s : null
                        });
                    }
                }

                // Send Call Business Object request.
                InvokeResponse result = GetWebResponse<InvokeRequest, InvokeResponse>(_url, invokerequest);
                if (result is null)
                {
                    throw new System.Exception("Could not process request.");
                }
                // The call fails only when ErrorInfo has a non-empty Message; otherwise the
                // returned parameters are copied back.
                if (result.ResponseHeader.ErrorInfo is not null)
                {
                    if (!string.IsNullOrEmpty(result.ResponseHeader.ErrorInfo.Message))
                    {
                        throw new System.Exception(result.ResponseHeader.ErrorInfo.Message);
                    }
                }

                // Process items.
                if (args is not null)
                {
                    // Values are copied back by position. Returned values beyond args.Length are
                    // dropped, and if fewer come back the remaining elements keep their input
                    // values. For example, with three args and two returned values only args[0]
                    // and args[1] change.
                    for (int i = 0; i < result.ResponseHeader.ResponseData.Parameters.Parameters.Count; i++)
                    {
                        if (i < args.Length)
                        {
                            args[i] = result.ResponseHeader.ResponseData.Parameters.Parameters[i].Value;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Determines if a IDO/IDF collection can be used.
        /// </summary>
        /// <param name="collection">Name of IDO/IDF collection.</param>
        bool CanUseCollectionInternal(string collection) // Name of IDO/IDF collection.
        {
            // Loads the CollectionName column of IDOCollections and checks whether the given name
            // appears among those values.
            try
            {
                // The exception thrown for an empty name is caught below, so the method returns
                // false instead of throwing.
                if (string.IsNullOrEmpty(collection))
                {
                    throw new System.Exception("IDO Collection Name (idoName) must be provided.");
                }
                var dt = Load("IDOCollections", "CollectionName", "", "CollectionName");
                if (dt.Rows.Count > 0)
                {
                    var cols = new List<string>();
                    foreach (DataRow dr in dt.Rows)
                    {
                        // Only the first column is read, and names are lower-cased so the match
                        // ignores case. The input name is also trimmed, but the loaded names are
                        // not.
                        cols.Add(dr[0].ToString().ToLower());
                    }
                    return cols.Contains(collection.Trim().ToLower());
                }
            }
            catch (System.Exception)
            {
                // Any failure, including an empty name or an exception from Load, gives false.
                return false;
            }

            // An empty list also gives false.
            return false;
        }
    }

}
