using System;
using System.Data;
using System.Timers;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using Dorsatix.IDO;
using Dorsatix.IDO.Protocol;

namespace Integral.IDO
{
    public class Adapter
    {
        #region [ Public ]

        /// <summary>
        /// Values are bit flags compared with the PropertyType column of IdoProperties: 1, 2 and 4
        /// combine, so the default Derived | DerivedDomain | SubCollection is 7. BoundToColumn is
        /// 0, so HasFlag reports it as set in every combination.
        /// </summary>
        [Flags]
        public enum IDOPropertyType
        {
            BoundToColumn = 0,
            Derived = 1,
            DerivedDomain = 2,
            SubCollection = 4
        }

        /// <summary>
        /// Names of the configurations the config server lists for this host; an empty array when
        /// that call fails, with the error written to Log.
        /// </summary>
        public string[] AvailableConfigurations
        {
            get
            {
                return GetServiceConfigs();
            }
        }

        /// <summary>
        /// Loads the IDOCollections collection with six properties ordered by CollectionName; as
        /// with any Load, every value comes back in a string column.
        /// </summary>
        public DataTable AvailableIDOs
        {
            get
            {
                try
                {
                    return Load("IDOCollections", "CollectionName,CollectionDesc,RevisionNo,RevisionDate,DevelopmentFlag,RowPointer",
                                "", "CollectionName", 0);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// Formatted XML of the last request envelope sent by SendRequest; empty until the first
        /// request and overwritten by each later one. The session-opening envelope is not recorded
        /// here.
        /// </summary>
        public string RequestEnvelope
        {
            get
            {
                return _requestXML;
            }
        } 

        /// <summary>
        /// Formatted XML of the last response envelope received by SendRequest, overwritten on
        /// every request in the same way as RequestEnvelope.
        /// </summary>
        public string ResponseEnvelope
        {
            get
            {
                return _responseXML;

            }
        }

        public string Config
        {
            get
            {
                return _config;

            }
        }

        public string Username 
        {
            get
            {
                return _username; 
            }
        }

        /// <summary>
        /// Built from the current host settings on each read and lowercased, so it can differ in
        /// case from the URL the Client was created with.
        /// </summary>
        public string URL
        {
            get
            {
                return GetServiceURL().ToLowerInvariant();

            }
        }

        /// <summary>
        /// Error text from every failing call on this instance, most entries tagged with the method
        /// name and ended by CRLF; it only grows until ClearLog is called.
        /// </summary>
        public string Log
        {
            get
            {
                return _log; 
            }
        }

        #endregion

        #region [ Private/Internal ]

        /// <summary>
        /// Created once in the constructor and shared by every request; sessions on it are opened
        /// and closed per call by SendRequest and ValidateClient.
        /// </summary>
        private Client _client = null;
        private string _host = "localhost";
        /// <summary>
        /// Optional config group, trimmed and appended as a configgroup query value; the URL
        /// builders call Trim on it, so a null value makes them log and return an empty string.
        /// </summary>
        private string _hostConfig = ""; 
        private bool _isHTTPS = false;
        private string _requestXML = "";
        private string _responseXML = "";
        private string _username = "";
        private string _password = "";
        private string _config = "";
        private string _log = "";

        #endregion

        #region [ Constructor ]

        /// <summary>
        /// All settings are stored before the URL is built because GetServiceURL reads _host,
        /// _hostConfig and _isHTTPS. No session is opened here, so wrong credentials only show up
        /// on the first request or on ValidateClient.
        /// </summary>
        public Adapter(string idoServiceHost, string idoServiceHostConfig, bool isIdoServiceHostHTTPS, string idoUsername, string idoPassword, string idoConfig)
        {
            _host = idoServiceHost;
            _hostConfig = idoServiceHostConfig; 
            _isHTTPS = isIdoServiceHostHTTPS;
            _username = idoUsername;
            _password = idoPassword;
            _config = idoConfig; 
            var url = GetServiceURL();
            _client = new Client(url, IDOProtocol.Http, "IEDB");
        }

        #endregion

        #region [ Destructor ]
        /// <summary>
        /// Disposes the shared Client when the instance is finalized; any exception from Dispose is
        /// swallowed so nothing escapes the finalizer thread, where an unhandled exception ends the
        /// process.
        /// </summary>
        ~Adapter()
        {
            if (_client != null)
            {
                try
                {
                    _client.Dispose(); 
                }
                catch { } 
            }
        }
        #endregion

        #region [ Operations ]  

        #region [ PropertyInfo ]

        /// <summary>
        /// Returns the same eleven columns in both branches. A name containing '!' is treated as a
        /// table: the part after the first '!' selects rows from the Columns collection, each
        /// mapped to a bound, writable, not-required property. Any other name loads IdoProperties
        /// for that collection, filtered to the requested property types and ordered by
        /// PropertyName.
        /// </summary>
        public DataTable GetPropertyInfo(string idoName, Adapter.IDOPropertyType idoColumnTypes = (Adapter.IDOPropertyType.Derived | Adapter.IDOPropertyType.DerivedDomain | Adapter.IDOPropertyType.SubCollection))
        {
            try
            {
                DataTable dt = new DataTable();

                if (idoName.Contains("!"))
                {
                    // For "X!Orders" this gives "Orders"; with more than one '!', as in "A!B!C",
                    // only "B" is used.
                    var table = idoName.Split('!')[1];

                    dt.Columns.Add("PropertyName", typeof(string));
                    dt.Columns.Add("PropertyType", typeof(int));
                    dt.Columns.Add("ColumnName", typeof(string));
                    dt.Columns.Add("EffectiveDataType", typeof(string));
                    dt.Columns.Add("EffectiveDataLength", typeof(int));
                    dt.Columns.Add("EffectiveDataDecimalPos", typeof(int));
                    dt.Columns.Add("EffectiveIsReadOnly", typeof(bool));
                    dt.Columns.Add("EffectiveDefaultValue", typeof(string));
                    dt.Columns.Add("EffectiveIsRequired", typeof(bool));
                    dt.Columns.Add("DevelopmentFlag", typeof(bool));
                    dt.Columns.Add("RowPointer", typeof(Guid));

                    // Single quotes are doubled before the name goes into the filter literal, so a
                    // name like Cust'X becomes 'Cust''X'.
                    var dtc = Load("Columns", "TableName,ColumnName,BaseType,ColumnPrecision,ColumnScale", "TableName = '" + table.Replace("'", "''") + "'", "ColumnName", 0);
                    foreach (DataRow dr in dtc.Rows)
                    {
                        DataRow newdr = dt.NewRow();
                        newdr["PropertyName"] = dr["ColumnName"].ToString();
                        newdr["PropertyType"] = (int)IDOPropertyType.BoundToColumn;
                        newdr["ColumnName"] = dr["ColumnName"].ToString();
                        newdr["EffectiveDataType"] = dr["BaseType"].ToString();
                        // Precision and scale fall back to 0 whenever Tools.IsNumeric rejects
                        // their text.
                        newdr["EffectiveDataLength"] = (Tools.IsNumeric(dr["ColumnPrecision"].ToString()) ? Convert.ToInt32(dr["ColumnPrecision"]) : 0);
                        newdr["EffectiveDataDecimalPos"] = (Tools.IsNumeric(dr["ColumnScale"].ToString()) ? Convert.ToInt32(dr["ColumnScale"]) : 0);
                        newdr["EffectiveIsReadOnly"] = false;
                        newdr["EffectiveDefaultValue"] = "";
                        newdr["EffectiveIsRequired"] = false;
                        newdr["DevelopmentFlag"] = false;
                        // RowPointer is not loaded from Columns, so Guid.Empty fills the column to
                        // keep the shape of the IdoProperties result.
                        newdr["RowPointer"] = Guid.Empty;
                        dt.Rows.Add(newdr);
                    }
                }
                else
                {

                    // New filter method
                    List<string> filterList = new List<string>();
                    // Enum.GetValues yields 0, 1, 2, 4 in ascending order, so the clauses follow
                    // that order. Because BoundToColumn is 0, HasFlag is true for it with any
                    // argument, and its clause is always added.
                    foreach (IDOPropertyType type in Enum.GetValues(typeof(IDOPropertyType)))
                    {
                        if (idoColumnTypes.HasFlag(type))
                        {
                            if (type == IDOPropertyType.BoundToColumn)
                            {
                                // for some reason, bound columns have a null read-only flag, so we need to account for those as well
                                filterList.Add("(PropertyType = " + Convert.ToInt32(type) + " and (EffectiveIsReadOnly is null or EffectiveIsReadOnly = 0))");
                            }
                            else
                            {
                                filterList.Add("PropertyType = " + Convert.ToInt32(type));
                            }
                        }            
                    }
                    // With the default argument (7) this is the bound clause or PropertyType = 1
                    // or PropertyType = 2 or PropertyType = 4; the parentheses added below keep
                    // those or terms grouped under the CollectionName condition.
                    string innerFilter = String.Join(" or ", filterList.ToArray());

                    // Get the properties
                    string[] args = null;

                    // Calls LoadInternal with includePropertyInfo false and a null load method, so
                    // no custom load method is sent and args stays null.
                    dt = LoadInternal(false, "IdoProperties",
                                      "PropertyName,PropertyType,ColumnName,EffectiveDataType,EffectiveDataLength,EffectiveDataDecimalPos,EffectiveIsReadOnly,EffectiveDefaultValue,EffectiveIsRequired,DevelopmentFlag,RowPointer",
                                      idoFilter: "CollectionName = '" + idoName.Replace("'", "''") + "' and (" + innerFilter + ")",
                                      idoOrderBy: "PropertyName", idoLoadMethod: null, idoLoadArguments: ref args, idoRecordCap: 0);

                }

                return dt;
            }
            catch (Exception ex)
            {
                // A bare throw passes on the original exception with its stack after the message
                // is logged.
                _log += "[GetPropertyInfo] " + ex.Message + "\r\n";
                throw;
            }
        }

        /// <summary>
        /// Comma-joined PropertyName values in the order GetPropertyInfo returns them, such as
        /// "Item,Qty,Price"; empty when no property matches. The result has the shape Load expects
        /// for idoFields.
        /// </summary>
        public string GetPropertyList(string idoName, Adapter.IDOPropertyType idoColumnTypes = (Adapter.IDOPropertyType.Derived | Adapter.IDOPropertyType.DerivedDomain | Adapter.IDOPropertyType.SubCollection))
        {
            try
            {
                DataTable dt = GetPropertyInfo(idoName, idoColumnTypes);
                List<string> items = new List<string>();

                foreach (DataRow dr in dt.Rows)
                {
                    items.Add(dr["PropertyName"].ToString());
                }

                return string.Join(",", items.ToArray());
            }
            catch (Exception ex)
            {
                _log += "[GetPropertyList] " + ex.Message + "\r\n";
                throw;
            }
        }

        #endregion

        #region [ Load ]

        /// <summary>
        /// The shorter Load overloads fill the missing arguments with null; LoadInternal turns a
        /// null filter, order and method into empty strings and a null record cap into 0.
        /// </summary>
        public DataTable Load(string idoName, string idoFields)
        {
            string[] arr = null;
            return Load(idoName, idoFields, null, null, null, ref arr, null);
        }

        public DataTable Load(string idoName, string idoFields, string idoFilter)
        {
            string[] arr = null;
            return Load(idoName, idoFields, idoFilter, null, null, ref arr, null);
        }

        public DataTable Load(string idoName, string idoFields, string idoFilter, string idoOrderBy)
        {
            string[] arr = null;
            return Load(idoName, idoFields, idoFilter, idoOrderBy, null, ref arr, null);
        }

        public DataTable Load(string idoName, string idoFields, string idoFilter, string idoOrderBy, int idoRecordCap)
        {
            string[] arr = null;
            return Load(idoName, idoFields, idoFilter, idoOrderBy, null, ref arr, idoRecordCap);
        }

        /// <summary>
        /// idoLoadArguments are sent to the custom load method named by idoLoadMethod and
        /// overwritten by position with the values the response returns. Every public Load goes
        /// through here with includePropertyInfo true.
        /// </summary>
        public DataTable Load(string idoName, string idoFields, string idoFilter, string idoOrderBy, string idoLoadMethod, ref string[] idoLoadArguments, int? idoRecordCap)
        {
            return LoadInternal(true, idoName, idoFields, idoFilter, idoOrderBy, idoLoadMethod, ref idoLoadArguments, idoRecordCap); 
        }

        public string GetScalar(string idoName, string idoField, string idoFilter)
        {
            return GetScalar(idoName, idoField, idoFilter, "");
        }
         
        /// <summary>
        /// Returns the first column of the first row as text, or an empty string when there is no
        /// row, the value is null, or the load throws; errors are logged, not rethrown. A record
        /// cap of 1 is passed since only that first row is read, and idoField is trimmed first.
        /// </summary>
        public string GetScalar(string idoName, string idoField, string idoFilter, string idoOrderBy)
        {
            try
            {
                DataTable dt = Load(idoName, idoField.Trim(), idoFilter, idoOrderBy, 1);

                if (dt != null && dt.Rows.Count > 0 && dt.Columns.Count > 0 && dt.Rows[0].IsNull(0) == false)
                {
                    return dt.Rows[0][0].ToString();
                }

                return "";

            }
            catch (Exception ex)
            {
                _log += "[GetScalar] " + ex.Message + "\r\n"; 
                return "";
            }
        }

        #endregion

        #region [ Save ]

        /// <summary>
        /// Marks every row Added and every column modified, then sends the table; after a save with
        /// items the caller's variable points to a new table built from the response.
        /// </summary>
        public void Insert(ref DataTable ido)
        {
            MarkTableForInsertInternal(ref ido);
            SaveInternal(ref ido);
        }

        /// <summary>
        /// Marks every row Deleted and sends them; each item carries the deleted row's original
        /// non-null values.
        /// </summary>
        public void Delete(ref DataTable ido)
        {
            MarkTableForDeleteInternal(ref ido);
            SaveInternal(ref ido);
        }

        /// <summary>
        /// Sends every row as an update with all columns marked, so each non-null value goes out
        /// flagged as changed.
        /// </summary>
        public void Update(ref DataTable ido)
        {
            MarkTableForUpdateInternal(ref ido);
            SaveInternal(ref ido);
        }

        /// <summary>
        /// propertiesToUpdate is a comma list of column names; only those columns are flagged as
        /// changed, though every non-null column value still travels with each row.
        /// </summary>
        public void Update(ref DataTable ido, string propertiesToUpdate)
        {
            MarkTableForUpdateInternal(ref ido, propertiesToUpdate);
            SaveInternal(ref ido); 
        }


        /// <summary>
        /// Sends the table with the row states and column marks it already has, marking nothing
        /// first; only Added, Modified and Deleted rows with at least one non-null value become
        /// items.
        /// </summary>
        [Obsolete("Use Adapter.Insert(), Adapter.Update(), or Adapter.Delete() instead.")]
        public void Save(ref DataTable ido)
        {
            SaveInternal(ref ido);
        }


        /// <summary>
        /// Saves a parent table and, through its DataRelations, its child tables in one
        /// UpdateCollection request with nested updates. When anything is sent, the caller's
        /// variable is replaced by a new DataSet holding only the rows the response returns.
        /// </summary>
        public void Save(ref DataSet idoDS)
        {
            try
            {
                if (idoDS == null)
                {
                    throw new Exception("An IDO corresponding to the supplied data could not be found."); 
                }

                // The table whose name equals DataSetName is the parent, so the set must be named
                // after it; the name indexer gives null for a missing table, which the next check
                // turns into an error.
                DataTable parentTable = idoDS.Tables[idoDS.DataSetName];

                if (parentTable == null)
                {
                    throw new Exception("Parent IDO record not found in IDO DataSet."); 
                }

                UpdateCollectionRequestData request = new UpdateCollectionRequestData();
                request.IDOName = parentTable.TableName;
                request.RefreshAfterUpdate = true;

                for (int n = 0; n < parentTable.Rows.Count; n++)
                {
                    IDOUpdateItem item = new IDOUpdateItem();

                    switch (parentTable.Rows[n].RowState)
                    {
                        case DataRowState.Added:
                            item.Action = UpdateAction.Insert;
                            break;
                        case DataRowState.Deleted:
                            item.Action = UpdateAction.Delete;
                            break;
                        case DataRowState.Modified:
                            item.Action = UpdateAction.Update;
                            break;
                        default:
                            item.Action = UpdateAction.None;
                            break;
                    }

                    // n is the row's position in parentTable, handed to Tools.GetRecordId with the
                    // row.
                    item.ItemID = Tools.GetRecordId(parentTable.Rows[n], n);

                    if (item.Action == UpdateAction.Delete || item.Action == UpdateAction.Update)
                    {
                        if (string.IsNullOrEmpty(item.ItemID)) throw new Exception("IDOItem.ItemID field is required to make updates to existing data.");
                    }

                    // Unlike SaveInternal, Unchanged rows also reach the last branch and
                    // contribute their non-null values flagged false, so such a row is sent with
                    // action None whenever it has any non-null value.
                    foreach (DataColumn column in parentTable.Columns)
                    {
                        if (parentTable.Rows[n].RowState == DataRowState.Added)
                        {
                            if (parentTable.Rows[n].IsNull(column) == false)
                            {
                                item.Properties.Add(column.ColumnName, parentTable.Rows[n][column].ToString(), true);
                            }
                        }
                        else if (parentTable.Rows[n].RowState == DataRowState.Deleted)
                        {
                            // A deleted row's current values cannot be read, so its original
                            // version supplies them.
                            if (parentTable.Rows[n].IsNull(column, DataRowVersion.Original) == false)
                            {
                                item.Properties.Add(column.ColumnName, parentTable.Rows[n][column, DataRowVersion.Original].ToString(), true);
                            }
                        }
                        else
                        {

                            if (parentTable.Rows[n].IsNull(column) == false)
                            {
                                // A value is flagged as changed only for a Modified row whose
                                // column was marked through Tools.SetIsModified.
                                item.Properties.Add(column.ColumnName, parentTable.Rows[n][column].ToString(), parentTable.Rows[n].RowState == DataRowState.Modified && Tools.GetIsModified(column));
                            }
                        }
                    }

                    // Each relation with child rows adds one nested request; ChildRows also finds
                    // deleted children, so child deletions go out even when the parent row itself
                    // is unchanged.
                    foreach (DataRelation rel in parentTable.ChildRelations)
                    {
                        var rows = ChildRows(parentTable.Rows[n], rel);

                        if (rows != null && rows.Length > 0)
                        {
                            item.AddNestedUpdate(AddChildUpdateCollections(parentTable.Rows[n], rel));
                        }
                    }

                    // Only items with at least one property are added, so a row whose values are
                    // all null is dropped together with any nested updates built for it.
                    if (item.Properties.Count > 0)
                    {
                        request.Items.Add(item);
                    }
                }

                if (request.Items.Count > 0)
                {
                    // A single request carries the parent items with their nested child requests,
                    // and the reply is read as an UpdateCollection result.
                    var response = UpdateCollectionResponseData.FromResponseData(SendRequest(RequestType.UpdateCollection, request));

                    // Clone copies tables, columns and relations but no rows, so the response
                    // alone decides the rows of the returned set.
                    var newDS = idoDS.Clone(); 

                    // CONVERT THIS TO A DATASET
                    ConvertToDataSet(ref newDS, response);

                    // Copy the datasets back
                    idoDS = newDS.Copy();
                }
            }
            catch (Exception ex)
            {
                _log += "[Save] " + ex.Message + "\r\n"; 
                throw;
            }
        }  

        #endregion

        #region [ Exec ]

        public void Exec(string idoName, string idoMethodName)
        {
            string[] arr = null;
            Exec(idoName, idoMethodName, ref arr);
        }

        /// <summary>
        /// Arguments go out in order and, when args is not null, are overwritten by position with
        /// the returned parameter values. Returned values beyond args.Length are ignored: with two
        /// args and three returned values only the first two are written back.
        /// </summary>
        public void Exec(string idoName, string idoMethodName, ref string[] args)
        {
            try
            {
                InvokeRequestData request = new InvokeRequestData();
                request.IDOName = idoName; 
                request.MethodName = idoMethodName;
                request.Parameters = new InvokeParameterList();

                if (args != null)
                {
                    foreach (var arg in args)
                    {
                        request.Parameters.Add(arg, true);
                    }
                }

                // GET THE DATA
                var response = InvokeResponseData.FromResponseData(SendRequest(RequestType.Invoke, request));

                if (args != null)
                {
                    for (int n = 0; n < response.Parameters.Count; n++)
                    {
                        if (n < args.Length)
                        {
                            args[n] = response.Parameters[n].Value;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log += "[Exec] " + ex.Message + "\r\n";
                throw;
            }
        }

        #endregion

        #region [ MarkTableForEach ]

        /// <summary>
        /// Marks every column, commits pending changes so each row is Unchanged, then sets each row
        /// Added. AcceptChanges must come first because SetAdded throws on rows that are not
        /// Unchanged; it also drops rows already marked Deleted. Errors are logged and not
        /// rethrown, so Insert goes on to SaveInternal.
        /// </summary>
        protected void MarkTableForInsertInternal(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetAdded();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForInsert] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Same sequence as the insert marking but with SetModified, which also needs Unchanged
        /// rows; every column is marked, so SaveInternal flags each non-null value as changed.
        /// </summary>
        protected void MarkTableForUpdateInternal(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetModified();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForUpdate] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Only listed columns are marked, and names match exactly and case-sensitively, so "qty"
        /// does not mark a column named Qty. Columns not listed keep whatever mark they already
        /// had. Unlike the other marking methods this one rethrows after logging.
        /// </summary>
        protected void MarkTableForUpdateInternal(ref DataTable tbl, string propertiesToUpdate)
        {
            try
            {
                // Empty entries are dropped, so "A,,B," gives A and B. A null string throws here;
                // the error is logged and passed on, so no save follows.
                var propertyList = propertiesToUpdate.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);

                foreach (DataColumn column in tbl.Columns)
                {
                    // With "Qty,Price" only those two columns receive Tools.SetIsModified(column,
                    // true).
                    if (propertyList != null && propertyList.Length > 0 && Array.IndexOf(propertyList, column.ColumnName) > -1)
                    {
                        Tools.SetIsModified(column, true);
                    }
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetModified();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForUpdate] " + ex.Message + "\r\n";
                throw;
            }
        }

        /// <summary>
        /// After AcceptChanges every row is Unchanged, so Delete marks it Deleted and leaves it in
        /// Rows; that keeps the foreach over Rows valid and keeps the original values that
        /// SaveInternal reads.
        /// </summary>
        protected void MarkTableForDeleteInternal(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.Delete();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForDelete] " + ex.Message + "\r\n";
            }
        }

        #endregion

        #region [ SMALL PROTECTED METHODS ]

        /// <summary>
        /// Turns each row into one IDOUpdateItem by RowState: Added becomes Insert, Deleted becomes
        /// Delete, Modified becomes Update. Rows in any other state add no properties and are left
        /// out. After a request with items is sent, ConvertToDataTable replaces the caller's table
        /// with the records in the response.
        /// </summary>
        protected void SaveInternal(ref DataTable ido)
        {
            try
            {
                if (ido == null) throw new Exception("An IDO corresponding to the supplied data could not be found."); 

                UpdateCollectionRequestData request = new UpdateCollectionRequestData();
                request.IDOName = ido.TableName;
                request.RefreshAfterUpdate = true;

                for (int n = 0; n < ido.Rows.Count; n++)
                {
                    IDOUpdateItem item = new IDOUpdateItem();

                    switch (ido.Rows[n].RowState)
                    {
                        case DataRowState.Added:
                            item.Action = UpdateAction.Insert;
                            break;
                        case DataRowState.Deleted:
                            item.Action = UpdateAction.Delete;
                            break;
                        case DataRowState.Modified:
                            item.Action = UpdateAction.Update;
                            break;
                        default:
                            item.Action = UpdateAction.None;
                            break;
                    }

                    // Update and Delete need the record id a load or an earlier save stored on the
                    // row; an insert may go without one.
                    item.ItemID = Tools.GetRecordId(ido.Rows[n], n); 

                    if (item.Action == UpdateAction.Update || item.Action == UpdateAction.Delete)
                    {
                        if (string.IsNullOrEmpty(item.ItemID))
                        {
                            throw new Exception(@"IDOItem.ItemID field is required to make updates to existing data."); 
                        }
                    }

                    // Deleted rows only have an original version; every other state reads the
                    // current one.
                    DataRowVersion version = ido.Rows[n].RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current;
                    foreach (DataColumn column in ido.Columns)
                    {
                        if (ido.Rows[n].IsNull(column, version) == false)
                        {
                            if (ido.Rows[n].RowState == DataRowState.Added || ido.Rows[n].RowState == DataRowState.Deleted)
                            {
                                item.Properties.Add(column.ColumnName, ido.Rows[n][column, version].ToString(), true);
                            }
                            else if (ido.Rows[n].RowState == DataRowState.Modified)
                            {
                                // For Modified rows every non-null value is sent, and the mark
                                // from Tools.GetIsModified tells which ones changed.
                                item.Properties.Add(column.ColumnName, ido.Rows[n][column].ToString(), Tools.GetIsModified(column));
                            }
                        }
                    }

                    if (item.Properties.Count > 0)
                    {
                        request.Items.Add(item);
                    }
                }

                // When no row qualifies, no request is sent and the caller's table is left as it
                // was, row states included.
                if (request.Items.Count > 0)
                {
                    // MAKE UPDATE(S) TO RECORDS
                    var response = UpdateCollectionResponseData.FromResponseData(this.SendRequest(RequestType.UpdateCollection, request));

                    // CONVERT THIS TO A DATATABLE
                    ConvertToDataTable(ref ido, response);
                }
            }
            catch (Exception ex)
            {
                _log += "[Save] " + ex.Message + "\r\n"; 
                throw;
            }
        }

        /// <summary>
        /// Checks the name and property list, fills in the optional arguments, sends one
        /// LoadCollection request and builds a string-typed DataTable named after the collection.
        /// </summary>
        protected DataTable LoadInternal(bool includePropertyInfo, string idoName, string idoFields, string idoFilter, string idoOrderBy, string idoLoadMethod, ref string[] idoLoadArguments, int? idoRecordCap)
        {
            try
            {
                if (string.IsNullOrEmpty(idoName)) throw new Exception("IDO Collection Name (idoName) must be provided."); 
                if (string.IsNullOrEmpty(idoFields)) throw new Exception("IDO Property List (idoFields) must be provided."); 
                if (string.IsNullOrEmpty(idoFilter)) idoFilter = ""; 
                if (string.IsNullOrEmpty(idoOrderBy)) idoOrderBy = ""; 
                if (string.IsNullOrEmpty(idoLoadMethod)) idoLoadMethod = ""; 
                if (idoRecordCap == null) idoRecordCap = 0;

                // Strip out the extra spaces from the idoFields
                string[] arrFields = idoFields.Split(',');
                // Trims each entry, so " Item , Qty" becomes "Item,Qty"; empty entries are kept as
                // they are.
                for (int i = 0; i <= arrFields.GetUpperBound(0); i++)
                {
                    arrFields[i] = arrFields[i].Trim();
                }
                // propList serves both as the request's property list and as the column list for
                // ConvertToDataTable, which places returned values by position, so the two keep
                // the same order.
                string propList = string.Join(",", arrFields);

                LoadCollectionRequestData request = new LoadCollectionRequestData();
                request.IDOName = idoName;
                request.PropertyList = new PropertyList(propList);
                request.Filter = idoFilter;
                request.OrderBy = idoOrderBy;
                request.RecordCap = idoRecordCap.Value;

                // A custom load method is attached only when a name was given; arguments passed
                // without a method are not sent.
                if (!string.IsNullOrEmpty(idoLoadMethod))
                {
                    request.CustomLoadMethod = new CustomLoadMethod();
                    request.CustomLoadMethod.Name = idoLoadMethod;

                    if (idoLoadArguments != null)
                    {
                        foreach (var arg in idoLoadArguments)
                        {
                            request.CustomLoadMethod.Parameters.Add(arg, true); 
                        }
                    }
                }

                // GET THE DATA
                var response = LoadCollectionResponseData.FromResponseData(SendRequest(RequestType.LoadCollection, request));

                // PASS BACK OUT THE LOADARGUMENTS if needed. 
                if (!string.IsNullOrEmpty(idoLoadMethod) && idoLoadArguments != null)
                {
                    for (int n = 0; n < response.CustomLoadMethod.Parameters.Count; n++)
                    {
                        if (n < idoLoadArguments.Length)
                        {
                            idoLoadArguments[n] = response.CustomLoadMethod.Parameters[n].Value; 
                        }
                    }
                }

                // CONVERT THIS TO A DATATABLE
                return ConvertToDataTable(idoName, propList, response);
            }
            catch (Exception ex)
            {
                _log += "[Load] " + ex.Message + "\r\n";
                throw;
            }
        }

        /// <summary>
        /// Runs one request in its own session: logs on with the stored user, password and
        /// configuration, checks the first response for an error message and a successful logon,
        /// then sends the request under the Client's SessionID. The session is closed in finally
        /// whether or not the request succeeded, and a failed close is only logged.
        /// </summary>
        protected ResponseData SendRequest(RequestType action, PayloadBase request)
        {
            try
            {
                OpenSessionRequestData login = new OpenSessionRequestData();
                login.UserName = _username;
                login.Password.Value = _password;
                login.ConfigName = _config;
                login.AllowCloseExistingSessions = true;

                IDORequestEnvelope createSession = new IDORequestEnvelope();
                createSession.Requests.Add(RequestType.OpenSession, login);

                IDOResponseEnvelope sessionResponse = _client.GetResponse(createSession);

                if ((sessionResponse == null) || sessionResponse.Responses.Count == 0)
                    throw new Exception("Could not process request.");

                // An ErrorInfo with an empty message is not treated as a failure; only a non-empty
                // message throws.
                if ((sessionResponse.Responses[0].ErrorInfo != null))
                {
                    if (string.IsNullOrEmpty(sessionResponse.Responses[0].ErrorInfo.Message) == false)
                    {
                        throw new Exception(sessionResponse.Responses[0].ErrorInfo.Message);
                    }
                }


                OpenSessionResponseData openSessionResponse = OpenSessionResponseData.FromResponseData(sessionResponse.Responses[0].ResponseData);

                if (openSessionResponse.LogonSucceeded == false)
                {
                    throw new Exception("Unable to open session: " + openSessionResponse.Result.ToString());
                }


                // The envelope is built after logon because it takes the SessionID the Client
                // holds from the open-session call.
                IDORequestEnvelope idoRequest = new IDORequestEnvelope(_client.SessionID);
                idoRequest.Requests.Add(action, request);

                // Recorded before sending, so RequestEnvelope and the failure log show the request
                // even when GetResponse throws.
                _requestXML = idoRequest.ToFormattedXml();

                IDOResponseEnvelope response = _client.GetResponse(idoRequest);

                _responseXML = response.ToFormattedXml();

                //Check for valid response.
                if ((response == null) || response.Responses.Count == 0)
                    throw new Exception("Could not process request.");

                if ((response.Responses[0].ErrorInfo != null))
                {
                    if (string.IsNullOrEmpty(response.Responses[0].ErrorInfo.Message) == false)
                    {
                        throw new Exception(response.Responses[0].ErrorInfo.Message);
                    }
                }

                // Only the first response is read; the envelope holds a single request.
                return response.Responses[0].ResponseData;
            }
            catch (Exception ex)
            {
                // The failure log holds the message plus the last recorded request and response
                // XML, which belong to an earlier call if the failure came before this call set
                // them.
                _log += "***** [SendRequest] \r\n";
                _log += "\r\n"; 
                _log += ex.Message + "\r\n";
                _log += "\r\n";
                _log += _requestXML + "\r\n";
                _log += "\r\n";
                _log += _responseXML + "\r\n";
                _log += "\r\n";
                _log += "[SendRequest] *****\r\n"; 

                //Rethrow
                throw;
            }
            finally
            {
                try
                {
                    _client.CloseSession();
                }
                catch
                {
                    _log += "[SendRequest] Could not close session\r\n";
                }
            }
        }

        protected string GetServiceURL()
        {
            try
            {
                StringBuilder url = new StringBuilder();
                if (_isHTTPS)
                {
                    url.Append("https://");
                }
                else
                {
                    url.Append("http://");
                }
                url.Append(_host);
                url.Append(@"/idorequestservice/requestservice.aspx");

                if (!string.IsNullOrEmpty(_hostConfig.Trim()))
                {
                    url.Append(@"?configgroup=" + _hostConfig.Trim()); 
                }

                return url.ToString();
            }
            catch (Exception ex)
            {
                _log += "[GetServiceURL] " + ex.Message + "\r\n";
                return "";
            }
        }

        /// <summary>
        /// Same rules as GetServiceURL with the configserver.aspx path; GetServiceConfigs is its
        /// only caller.
        /// </summary>
        protected string GetConfigServiceURL()
        {
            try
            {
                StringBuilder url = new StringBuilder();
                if (_isHTTPS)
                {
                    url.Append("https://");
                }
                else
                {
                    url.Append("http://");
                }
                url.Append(_host);
                url.Append(@"/idorequestservice/configserver.aspx");

                if (!string.IsNullOrEmpty(_hostConfig.Trim()))
                {
                    url.Append(@"?configgroup=" + _hostConfig.Trim());
                }

                return url.ToString();
            }
            catch (Exception ex)
            {
                _log += "[GetConfigServiceURL] " + ex.Message + "\r\n";
                return "";
            }
        }

        /// <summary>
        /// Asks the config server through the static Client.GetConfigurations and keeps each Name;
        /// no session is opened for this call.
        /// </summary>
        protected string[] GetServiceConfigs()
        {
            try
            {
                List<string> configNames = new List<string>();

                string url = GetConfigServiceURL();

                // GET THE CONFIGS NOW
                var configs = Client.GetConfigurations(url);    

                foreach (var config in configs)
                {
                    configNames.Add(config.Name); 
                }

                return configNames.ToArray(); 
            }
            catch (Exception ex)
            {
                _log += "[GetServiceConfigs] " + ex.Message + "\r\n";
                return new string[] { };
            }
        }  

        #endregion

        #region [ TRANSFORM ]

        // LOAD
        protected DataTable ConvertToDataTable(string idoName, string idoFields, LoadCollectionResponseData response)
        {
            // Builds a table named after the collection with one string column per field, then one
            // row per returned item, storing its record id through Tools.SetRecordId and placing
            // values by position: the j-th value goes to the j-th field. AcceptChanges leaves each
            // loaded row Unchanged, so saving it again sends nothing until it is marked.
            try
            {
                // SPLIT THE FIELDS
                string[] arrFields = idoFields.Split(',');                

                DataTable dt = new DataTable(idoName);

                foreach (var strField in arrFields)
                {
                    dt.Columns.Add(strField, typeof(string));
                }

                if ((response.Items.Count > 0))
                {
                    for (int i = 0; i < response.Items.Count; i++)
                    {
                        var dr = dt.NewRow();

                        Tools.SetRecordId(dr, response.Items[i].ItemID, i); 

                        for (int j = 0; j < response.Items[i].PropertyValues.Count; j++)
                        {
                            dr[arrFields[j]] = response.Items[i].PropertyValues[j].Value;
                        }

                        dt.Rows.Add(dr);
                    }
                    dt.AcceptChanges();
                }

                return dt;
            }
            catch (Exception ex)
            {
                _log += "[ConvertToDataTable] " + ex.Message + "\r\n";
                throw;
            }
        }

        // SAVE
        protected void ConvertToDataTable(ref DataTable request, UpdateCollectionResponseData response)
        {
            // Rebuilds the caller's table from the save response: a schema-only clone gets its
            // column marks cleared, each returned item becomes a row with its record id, and only
            // properties whose names match a column are copied, the rest ignored. The caller's
            // variable then points to a copy of the clone, so the table passed in is replaced
            // rather than updated.
            try
            {
                DataTable tbl = request.Clone();

                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, false); 
                }

                if (response.Items.Count > 0)
                {
                    for (int i = 0; i < response.Items.Count; i++)
                    {
                        var dr = tbl.NewRow();

                        Tools.SetRecordId(dr, response.Items[i].ItemID, i); 

                        // TRANSFORM
                        for (int j = 0; j < response.Items[i].Properties.Count; j++)
                        {
                            if (tbl.Columns.Contains(response.Items[i].Properties[j].Name))
                            {
                                dr[response.Items[i].Properties[j].Name] = response.Items[i].Properties[j].Value;
                            }
                        }

                        tbl.Rows.Add(dr);
                    }
                    // AcceptChanges makes the rebuilt rows Unchanged, so the returned table saves
                    // nothing until it is marked again.
                    tbl.AcceptChanges();
                }

                // With no returned items this is an empty table with the original columns.
                request = tbl.Copy(); 
            }
            catch (Exception ex)
            {
                _log += "[ConvertToDataTable] " + ex.Message + "\r\n";
                throw;
            }
        }

        /// <summary>
        /// Fills the table named by response.IDOName in the cloned set; a name with no matching
        /// table adds nothing. Nested responses are converted by recursion right after their parent
        /// row is added, so each parent row is already in its table before its children arrive.
        /// </summary>
        protected void ConvertToDataSet(ref DataSet request, UpdateCollectionResponseData response)
        {
            try
            {
                DataTable tbl = request.Tables[response.IDOName];

                if (tbl != null)
                {
                    foreach (DataColumn column in tbl.Columns)
                    {
                        Tools.SetIsModified(column, false); 
                    }

                    // TRANSFORM
                    if (response.Items.Count > 0)
                    {
                        for (int i = 0; i < response.Items.Count; i++)
                        {
                            var dr = tbl.NewRow();

                            Tools.SetRecordId(dr, response.Items[i].ItemID, i);

                            for (int j = 0; j < response.Items[i].Properties.Count; j++)
                            {
                                if (tbl.Columns.Contains(response.Items[i].Properties[j].Name))
                                {
                                    dr[response.Items[i].Properties[j].Name] = response.Items[i].Properties[j].Value;
                                }
                            }

                            tbl.Rows.Add(dr);

                            if (response.Items[i].NestedUpdates != null)
                            {
                                foreach (UpdateCollectionResponseData nestedResponse in response.Items[i].NestedUpdates)
                                {
                                    ConvertToDataSet(ref request, nestedResponse); 
                                }
                            }

                        }

                        // RESET THE WAY THE DATATABLE KNOWS WHAT CHANGED
                        tbl.AcceptChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                _log += "[ConvertToDataSet] " + ex.Message + "\r\n";
                throw;
            }
        }

        #endregion

        #region [ NESTED UPDATE COLS ]

        /// <summary>
        /// The parent's child rows along the relation, deleted ones included: those are found
        /// through the original values, as are the children of a deleted parent.
        /// </summary>
        private static DataRow[] ChildRows(DataRow parent, DataRelation rel)
        {
            // A deleted parent contributes only children found through original values, since its
            // current version cannot be read. Union drops rows found through both versions;
            // DataRow compares by reference, so each row appears once.
            IEnumerable<DataRow> rows = parent.RowState == DataRowState.Deleted ? new DataRow[0] : parent.GetChildRows(rel);
            if (parent.HasVersion(DataRowVersion.Original))
                rows = rows.Union(parent.GetChildRows(rel, DataRowVersion.Original));
            return rows.ToArray();
        }

        /// <summary>
        /// Builds the nested request for one relation: the collection is the child table's name,
        /// and LinkBy pairs the relation's first parent column with its first child column. Each
        /// child row becomes an item by the same rules as SaveInternal, and its own child relations
        /// nest further by recursion. Returns null when the parent has no child rows.
        /// </summary>
        protected UpdateCollectionRequestData AddChildUpdateCollections(DataRow parentDR, DataRelation rel)
        {
            try
            {
                var rows = ChildRows(parentDR, rel);

                if (rows == null || rows.Length == 0)
                {
                    return null; 
                }
                
                UpdateCollectionRequestData childRequest = new UpdateCollectionRequestData();
                // Every row from ChildRows belongs to the relation's child table, so the first
                // row's table name stands for the whole request.
                childRequest.IDOName = rows[0].Table.TableName;
                childRequest.RefreshAfterUpdate = true;

                // Add the required LinkProp
                PropertyPair prop = new PropertyPair();
                // Only the first column pair of the relation is used for the link.
                prop.ParentProperty = rel.ParentColumns[0].ColumnName;
                prop.ChildProperty = rel.ChildColumns[0].ColumnName; 

                List<PropertyPair> linkBy = new List<PropertyPair>();
                linkBy.Add(prop); 

                childRequest.LinkBy = linkBy.ToArray(); 

                for (int n = 0; n < rows.Length; n++)
                {
                    IDOUpdateItem item = new IDOUpdateItem();

                    switch (rows[n].RowState)
                    {
                        case DataRowState.Added:
                            item.Action = UpdateAction.Insert;
                            break;
                        case DataRowState.Deleted:
                            item.Action = UpdateAction.Delete;
                            break;
                        case DataRowState.Modified:
                            item.Action = UpdateAction.Update;
                            break;
                        default:
                            item.Action = UpdateAction.None;
                            break;
                    }

                    // The record id lookup uses the row's index in its own table rather than its
                    // position in rows.
                    int rowIndex = rows[n].Table.Rows.IndexOf(rows[n]);
                    item.ItemID = Tools.GetRecordId(rows[n], rowIndex);

                    if (item.Action == UpdateAction.Delete || item.Action == UpdateAction.Update)
                    {
                        if (string.IsNullOrEmpty(item.ItemID)) throw new Exception("IDOItem.ItemID field is required to make updates to existing data.");
                    }

                    DataRowVersion version = rows[n].RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current;
                    foreach (DataColumn column in rows[n].Table.Columns)
                    {
                        if (rows[n].IsNull(column, version) == false)
                        {
                            if (rows[n].RowState == DataRowState.Added || rows[n].RowState == DataRowState.Deleted)
                            {
                                item.Properties.Add(column.ColumnName, rows[n][column, version].ToString(), true);
                            }
                            else if (rows[n].RowState == DataRowState.Modified)
                            {
                                item.Properties.Add(column.ColumnName, rows[n][column].ToString(), Tools.GetIsModified(column));
                            }
                        }
                    }

                    // Recursion follows each relation of the child table, so deeper tables end up
                    // as nested updates inside this item.
                    foreach (DataRelation relIn in rows[n].Table.ChildRelations)
                    {
                        if (ChildRows(rows[n], relIn) != null)
                        {
                            item.AddNestedUpdate(AddChildUpdateCollections(rows[n], relIn));
                        }
                    }

                    if (item.Properties.Count > 0)
                    {
                        childRequest.Items.Add(item);
                    }
                }

                return childRequest; 
            }
            catch (Exception ex)
            {
                _log += "[AddChildUpdateCollections] " + ex.Message + "\r\n";
                throw;
            }
        }

        #endregion

        #region [ OLD SCHOOL ]

        /// <summary>
        /// Checks that a session can be opened with the stored credentials and then closes it;
        /// throws after logging when the client is missing, the user or configuration is blank, or
        /// the logon fails.
        /// </summary>
        public void ValidateClient()
        {
            try
            {
                if (_client == null) throw new Exception("Cannot connect to IDO Service.");
                if (string.IsNullOrEmpty(_username)) throw new Exception("UserName is blank.");
                if (string.IsNullOrEmpty(_config)) throw new Exception("Config is blank.");

                OpenSessionRequestData login = new OpenSessionRequestData();
                login.UserName = _username;
                login.Password.Value = _password;
                login.ConfigName = _config;
                login.AllowCloseExistingSessions = true;

                IDORequestEnvelope createSession = new IDORequestEnvelope();
                createSession.Requests.Add(RequestType.OpenSession, login);

                IDOResponseEnvelope sessionResponse = _client.GetResponse(createSession);

                if ((sessionResponse == null) || sessionResponse.Responses.Count == 0)
                    throw new Exception("Could not process request.");

                if ((sessionResponse.Responses[0].ErrorInfo != null))
                {
                    if (string.IsNullOrEmpty(sessionResponse.Responses[0].ErrorInfo.Message) == false)
                    {
                        throw new Exception(sessionResponse.Responses[0].ErrorInfo.Message);
                    }
                }


                OpenSessionResponseData openSessionResponse = OpenSessionResponseData.FromResponseData(sessionResponse.Responses[0].ResponseData);

                if (openSessionResponse.LogonSucceeded == false)
                {
                    throw new Exception("Unable to open session: " + openSessionResponse.Result.ToString());
                }

                _client.CloseSession();
            }
            catch (Exception ex)
            {
                _log += "[ValidateClient] " + ex.Message + "\r\n"; 
                throw;
            }
        }

        /// <summary>
        /// Same marking as MarkTableForInsertInternal, public and without sending anything; nothing
        /// goes to the server until Save(ref DataTable) is called.
        /// </summary>
        [Obsolete("Use Adapter.Insert(), Adapter.Update(), or Adapter.Delete() instead.")]
        public void MarkTableForInsert(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetAdded();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForInsert] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Same as MarkTableForUpdateInternal: every column is marked and every row set Modified;
        /// errors are logged and not rethrown.
        /// </summary>
        [Obsolete("Use Adapter.Insert(), Adapter.Update(), or Adapter.Delete() instead.")]
        public void MarkTableForUpdate(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetModified();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForUpdate] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Same column selection as the protected overload, but any error, a null list included, is
        /// only logged.
        /// </summary>
        [Obsolete("Use Adapter.Insert(), Adapter.Update(), or Adapter.Delete() instead.")]
        public void MarkTableForUpdate(ref DataTable tbl, string propertiesToUpdate)
        {
            try
            {
                var propertyList = propertiesToUpdate.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);

                foreach (DataColumn column in tbl.Columns)
                {
                    if (propertyList != null && propertyList.Length > 0 && Array.IndexOf(propertyList, column.ColumnName) > -1)
                    {
                        Tools.SetIsModified(column, true);
                    }
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.SetModified();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForUpdate] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Same as MarkTableForDeleteInternal; the rows stay in the table, marked Deleted.
        /// </summary>
        [Obsolete("Use Adapter.Insert(), Adapter.Update(), or Adapter.Delete() instead.")]
        public void MarkTableForDelete(ref DataTable tbl)
        {
            try
            {
                foreach (DataColumn column in tbl.Columns)
                {
                    Tools.SetIsModified(column, true);
                }

                tbl.AcceptChanges();

                foreach (DataRow dr in tbl.Rows)
                {
                    dr.Delete();
                }
            }
            catch (Exception ex)
            {
                _log += "[MarkTableForDelete] " + ex.Message + "\r\n";
            }
        }

        /// <summary>
        /// Parses the exact pattern yyyyMMdd HH:mm:ss.fff with the invariant culture, so a value
        /// without the three millisecond digits fails. On failure the message is logged and the
        /// current local time is returned.
        /// </summary>
        [Obsolete("Use Tools.ToDate() instead.")]
        public DateTime ConvertFromIDODate(string value)
        {
            try
            {
                var provider = System.Globalization.CultureInfo.InvariantCulture;
                string format = "yyyyMMdd HH:mm:ss.fff";

                return DateTime.ParseExact(value, format, provider);
            }
            catch (Exception ex)
            {
                _log += "[ConvertFromIDODate] " + ex.Message + "\r\n";
                _log += "Could not convert value:'" + value + "' into a date. Returning: Date.Now";
                return DateTime.Now;
            }
        }

        /// <summary>
        /// Convert.ToDecimal reads the text with the current culture, so the decimal separator
        /// follows the thread's culture; a null value gives 0 without error, and unparsable text is
        /// logged and gives 0.
        /// </summary>
        [Obsolete("Use Tools.ToDecimal() instead.")]
        public decimal ConvertFromIDODecimal(string value)
        {
            try
            {
                return Convert.ToDecimal(value);
            }
            catch (Exception ex)
            {
                _log += "[ConvertFromIDODecimal] " + ex.Message + "\r\n";
                _log += "Could not convert value:'" + value + "' into a decimal. Returning: 0";
                return 0;
            }
        }

        /// <summary>
        /// Goes through decimal so text like "12.00" converts; Convert.ToInt32 then rounds half to
        /// even, so "2.5" gives 2 and "3.5" gives 4. Values outside the int range or unparsable
        /// text are logged and give 0.
        /// </summary>
        [Obsolete("Use Tools.ToInteger() instead.")]
        public int ConvertFromIDOInteger(string value)
        {
            try
            {
                return Convert.ToInt32(Convert.ToDecimal(value));
            }
            catch (Exception ex)
            {
                _log += "[ConvertFromIDOInteger] " + ex.Message + "\r\n";
                _log += "Could not convert value:'" + value + "' into an integer. Returning: 0";
                return 0;
            }
        }

        /// <summary>
        /// Accepts "True" or "False" in any case and treats null as false; other text such as "1"
        /// is logged and gives false.
        /// </summary>
        [Obsolete("Use Tools.ToBoolean() instead.")]
        public bool ConvertFromIDOBoolean(string value)
        {
            try
            {
                return Convert.ToBoolean(value);
            }
            catch (Exception ex)
            {
                _log += "[ConvertFromIDOBoolean] " + ex.Message + "\r\n";
                _log += "Could not convert value:'" + value + "' into an Boolean. Returning: False";
                return false;
            }
        }

        /// <summary>
        /// Empties Log only; RequestEnvelope and ResponseEnvelope keep their last values.
        /// </summary>
        public void ClearLog()
        {
            _log = ""; 
        } 

        #endregion 

        #endregion
    }
}
