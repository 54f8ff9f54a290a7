/*
 * Contract for IDO data access: property metadata, collection loads, method invocation and the
 * list of registered IDO names. Because it extends IIDOUpdateCommands, implementers must also
 * provide the update and DataTable save operations.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using Dorsatix.Core.Common;
    using System.Security.Principal;
    
    
    public interface IIDOCommands : IIDOUpdateCommands
    {
        GetPropertyInfoResponseData GetPropertyInfo(String idoName);

        GetPropertyInfoResponseData GetPropertyInfo(String idoName, Boolean includeClassNotesFlag);

        LoadCollectionResponseData LoadCollection(LoadCollectionRequestData requestData);

        InvokeResponseData Invoke(InvokeRequestData requestData);

        String[] GetIDONames();

        /// <summary>
        /// Convenience overload that describes the load with separate name, property list, filter,
        /// order and record cap arguments instead of a LoadCollectionRequestData.
        /// </summary>
        LoadCollectionResponseData LoadCollection(String idoName,
                                                                String propertyList,
                                                                String filter,
                                                                String orderBy,
                                                                int recordCap);

        LoadCollectionResponseData LoadCollection(String idoName,
                                                                PropertyList propertyList,
                                                                String filter,
                                                                String orderBy,
                                                                int recordCap);

        /// <summary>
        /// Under C# params rules, passing a single object[] makes it the whole parameter array
        /// rather than one argument.
        /// </summary>
        InvokeResponseData Invoke(String idoName,
                                        String methodName,
                                        params object[] parameters);
    }
}
