using System;
using System.Data;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Helper methods commonly used when updating IDs
  /// </summary>
  public abstract class IDOUpdateCommands : IIDOUpdateCommands
  {
    /// <summary>
    /// All IDO commands must implement this method
    /// </summary>
    /// <param name="requestData">the request data</param>
    /// <returns>the response data</returns>
    public abstract UpdateCollectionResponseData UpdateCollection(UpdateCollectionRequestData requestData);

    /// <summary>
    /// Helper method that handles creating and executing and update IDO request based 
    /// on the changes in a DataTable, and by specifying the optional parameters, get the
    /// results returned from the IDO in the response and apply those changes back to the DataTable
    /// (e.g. fix concurrency, synchronize server final values, etc.)
    /// </summary>
    /// <param name="dataTable">The DataTable represents an IDO collection and we are sending changes on its rows</param>
    /// <param name="refreshAfterSave">If set to true, the WS updated the rows and returned the response with the property values of the updated row (in case the IDO performed status changes or other data integrity management), which are applied back to the DataTable along with the untouched properties</param>
    /// <param name="useOptimisticLocking">true if the WS should use optimistic locking
    /// data to identify the IDO target row (property values must not be null for this to work)</param>
    /// <param name="customInsertSpec">A filter string such as "VALUE=123" that should be used to identify EXISTING database record and pass values to the IDO custom data access filter, the third filter parameter value is the Insert row</param>
    /// <param name="customUpdateSpec">A filter string such as "VALUE=123" that should be used to identify EXISTING database record and pass values to the IDO custom data access filter, the third filter parameter value is the Update row</param>
    /// <param name="customDeleteSpec">A filter string such as "VALUE=123" that should be used to identify EXISTING database record and pass values to the IDO custom data access filter, the third filter parameter value is the Delete row</param>
    public void SaveDataTable(
      DataTable dataTable,
      bool refreshAfterSave = false,
      bool useOptimisticLocking = true,
      string customInsertSpec = null,
      string customUpdateSpec = null,
      string customDeleteSpec = null)
    {      
      UpdateCollectionRequestData request = new UpdateCollectionRequestData();
      // The table name is used as the IDO name, so it must match the IDO exactly.
      request.IDOName = dataTable.TableName;
      request.RefreshAfterUpdate = refreshAfterSave;
      request.CustomInsert = customInsertSpec;
      request.CustomUpdate = customUpdateSpec;
      request.CustomDelete = customDeleteSpec;

      for (int i = 0; i < dataTable.Rows.Count; i++)
      {
        DataRow row = dataTable.Rows[i];
        if (row.RowState != DataRowState.Unchanged)
        {
          IDOUpdateItem item = new IDOUpdateItem(row);
          // ItemNumber is the row's position in the table, including unchanged rows, so the
          // response can be mapped straight back through dataTable.Rows.
          item.ItemNumber = i;
          item.UseOptimisticLocking = useOptimisticLocking;
          request.Items.Add(item);
        }
      }

      // When there are no changes, no request is sent and AcceptChanges is not called.
      if (request.Items.Count > 0)
      {
        UpdateCollectionResponseData response = this.UpdateCollection(request);
        if (refreshAfterSave)
        {
          // to synchronize errors etc
          foreach (IDOUpdateItem item in response.Items)
          {
            DataRow row = dataTable.Rows[item.ItemNumber];
            // Deleted and detached rows cannot take values, so only inserted and updated rows
            // receive the server's results.
            if (row.RowState != DataRowState.Deleted && row.RowState != DataRowState.Detached)
              item.CopyTo(row);
          }
        }
        // Called only after UpdateCollection returns. If the call throws, the rows keep their
        // pending state and can be resubmitted.
        dataTable.AcceptChanges();
      }
    }
  }
}
