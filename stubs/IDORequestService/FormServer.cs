// The IDO request service stand-in's form requests (see RequestService.cs): the form server
// behind them is not rebuilt. What the saves send is kept in memory while it runs: forms, strings
// (under their string table) and validators per scope, explorer nodes per user and runtime
// changes per form; the loads answer from it.
using System;
using System.Collections.Generic;
using System.Linq;
using Dorsatix.FormServer.Protocol;
using Dorsatix.IDO.Protocol;

namespace IDORequestService
{
	public partial class RequestService
	{
		/// <summary>
		/// One form, string or validator saved at a scope.
		/// </summary>
		private class Held
		{
			public ScopeInfo Scope;
			public string Table;
			public string Name;
			public object Item;
		}

		private readonly List<Held> held = new List<Held>();
		private readonly Dictionary<string, List<ExplorerNodeDef>> explorers = new Dictionary<string, List<ExplorerNodeDef>>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, RuntimeFormChange> runtimeChanges = new Dictionary<string, RuntimeFormChange>(StringComparer.OrdinalIgnoreCase);

		private static bool Same(string a, string b)
		{
			return string.Equals(a ?? string.Empty, b ?? string.Empty, StringComparison.OrdinalIgnoreCase);
		}

		private static bool SameScope(ScopeInfo a, ScopeInfo b)
		{
			return a.ScopeType == b.ScopeType && Same(a.GroupName, b.GroupName) && Same(a.UserName, b.UserName);
		}

		/// <summary>
		/// Whether h is of that kind (and string table) at the scope, or at any scope when scope is null.
		/// </summary>
		private static bool IsAt<T>(Held h, ScopeInfo scope, string table)
		{
			return h.Item is T && (scope == null || SameScope(h.Scope, scope)) && Same(h.Table, table);
		}

		private IEnumerable<Held> HeldAt<T>(ScopeInfo scope, string table = null)
		{
			return held.Where(h => IsAt<T>(h, scope, table));
		}

		private T Find<T>(ScopeInfo scope, string name, string table = null) where T : class
		{
			return HeldAt<T>(scope, table).Where(h => Same(h.Name, name)).Select(h => (T)h.Item).FirstOrDefault();
		}

		private void Hold<T>(ScopeInfo scope, string name, T item, string table = null)
		{
			held.RemoveAll(h => IsAt<T>(h, scope, table) && Same(h.Name, name));
			if (item != null)
				held.Add(new Held { Scope = scope, Table = table, Name = name, Item = item });
		}

		private SaveFormResponseData SaveForm(SaveFormRequestData request)
		{
			Hold(request.ScopeInfo, request.TheForm.Name, request.Delete ? null : request.TheForm);
			return new SaveFormResponseData { FormName = request.TheForm.Name, Success = true };
		}

		/// <summary>
		/// The form held at the requested scope, else (unless ExactScopeMatch) at the default scope.
		/// </summary>
		private LoadFormResponseData LoadForm(LoadFormRequestData request)
		{
			FormDef form = Find<FormDef>(request.ScopeInfo, request.FormName);
			if (form == null && (request.Options & FormLoadOptions.ExactScopeMatch) == 0)
				form = Find<FormDef>(ScopeInfo.Default, request.FormName);
			if (form == null)
				throw new Exception(string.Format("Form {0} is not held.", request.FormName));
			return new LoadFormResponseData { Form = form, StringTableName = request.StringTableName };
		}

		private GetFormHierarchyResponseData GetFormHierarchy(GetFormHierarchyRequestData request)
		{
			FormHierarchyMap map = new FormHierarchyMap();
			map.Scopes.AddRange(HeldAt<FormDef>(null).Where(h => Same(h.Name, request.FormName)).Select(h => h.Scope));
			return new GetFormHierarchyResponseData { HierarchyMap = map };
		}

		private GetFormHierarchyDetailsResponseData GetFormHierarchyDetails(GetFormHierarchyDetailsRequestData request)
		{
			FormHierarchyDetails details = new FormHierarchyDetails();
			details.Forms.AddRange(HeldAt<FormDef>(request.ScopeInfo).Select(h => (FormDef)h.Item));
			return new GetFormHierarchyDetailsResponseData { HierarchyDetails = details };
		}

		private SaveGlobalObjectsResponseData SaveGlobalObjects(SaveGlobalObjectsRequestData request)
		{
			foreach (StringDef text in request.Strings)
				Hold(request.ScopeInfo, text.Name, text, request.StringTableName);
			foreach (ValidatorDef validator in request.Validators)
				Hold(request.ScopeInfo, validator.Name, validator);
			return new SaveGlobalObjectsResponseData { Success = true, StringTableName = request.StringTableName };
		}

		/// <summary>
		/// The strings and validators asked for by name; the names of strings not held are listed.
		/// </summary>
		private LoadGlobalObjectsResponseData LoadGlobalObjects(LoadGlobalObjectsRequestData request)
		{
			LoadGlobalObjectsResponseData response = new LoadGlobalObjectsResponseData { ScopeInfo = request.ScopeInfo, StringTableName = request.StringTableName };
			foreach (string name in request.Strings)
			{
				StringDef text = Find<StringDef>(request.ScopeInfo, name, request.StringTableName);
				if (text == null)
					response.NoExistStringNames.Add(name);
				else
					response.Strings.Add(text);
			}
			response.Validators.AddRange(request.Validators.Select(name => Find<ValidatorDef>(request.ScopeInfo, name)).Where(v => v != null));
			return response;
		}

		private SaveRuntimeFormChangeResponseData SaveRuntimeFormChange(SaveRuntimeFormChangeRequestData request)
		{
			string form = request.RuntimeChange.FormName;
			if (!request.DeleteChange)
				runtimeChanges[form] = request.RuntimeChange;
			else if (!runtimeChanges.Remove(form))
				return new SaveRuntimeFormChangeResponseData { Success = false, ErrorMessage = string.Format("No runtime change is held for form {0}.", form) };
			return new SaveRuntimeFormChangeResponseData { Success = true };
		}
	}
}
