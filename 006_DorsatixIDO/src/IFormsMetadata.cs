/*
 * Declares a contract for loading and saving form definitions, form hierarchies, global objects,
 * explorer data and runtime form changes, each through a request object that yields a matching
 * response object, plus name lookups of strings and validators narrowed by scope, group and user.
 */
using Dorsatix.FormServer.Protocol;
using Dorsatix.WinStudio.Enums;
using Dorsatix.IDO.Protocol;
using System.Collections.Generic;

namespace Dorsatix.IDO
{
  public interface IFormsMetadata
  {
    LoadFormResponseData LoadForm(LoadFormRequestData requestData);
    /// <summary>
    /// Overload of LoadForm that takes the lookup values directly instead of a LoadFormRequestData.
    /// </summary>
    LoadFormResponseData LoadForm(string formName, ScopeTypes scopeType, string groupName, string userName, string stringTableName, FormLoadOptions options);
    GetFormHierarchyResponseData GetFormHierarchy(GetFormHierarchyRequestData requestData);
    GetFormHierarchyDetailsResponseData GetFormHierarchyDetails(GetFormHierarchyDetailsRequestData requestData);
    SaveFormResponseData SaveForm(SaveFormRequestData requestData);
    LoadGlobalObjectsResponseData LoadGlobalObjects(LoadGlobalObjectsRequestData requestData);
    SaveGlobalObjectsResponseData SaveGlobalObjects(SaveGlobalObjectsRequestData requestData);
    StringDef LoadString(string stringName, ScopeTypes scopeType, string groupName, string userName, string stringTableName);
    /// <summary>
    /// The list form takes several names under the same scope arguments and returns a list of
    /// definitions.
    /// </summary>
    List<StringDef> LoadStrings(List<string> stringNames, ScopeTypes scopeType, string groupName, string userName, string stringTableName);
    ValidatorDef LoadValidator(string validatorName, ScopeTypes scopeType, string groupName, string userName);
    List<ValidatorDef> LoadValidators(List<string> validatorNames, ScopeTypes scopeType, string groupName, string userName);
    LoadExplorerResponseData LoadExplorer(LoadExplorerRequestData requestData);
    SaveExplorerResponseData SaveExplorer(SaveExplorerRequestData requestData);
    SaveRuntimeFormChangeResponseData SaveRuntimeFormChanges(SaveRuntimeFormChangeRequestData requestData);
  }
}
