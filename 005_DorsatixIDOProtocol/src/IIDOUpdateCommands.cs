/*
 * Update operations: a request-based UpdateCollection and a DataTable save whose options default
 * to optimistic locking on and refresh off.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using Dorsatix.Core.Common;
    using System.Security.Principal;
    using System.Data;
    
    
    public interface IIDOUpdateCommands
    {
        UpdateCollectionResponseData UpdateCollection(UpdateCollectionRequestData requestData);

        /// <summary>
        /// Optional parameter defaults are compiled into each caller, so callers must be rebuilt if
        /// the defaults change.
        /// </summary>
        void SaveDataTable(DataTable dataTable,
                            Boolean refreshAfterSave = false,
                            Boolean useOptimisticLocking = true,
                            String customInsertSpec = null,
                            String customUpdateSpec = null,
                            String customDeleteSpec = null);
    }
}
