using System;
using Dorsatix.WinStudio.Enums;

namespace Dorsatix.FormServer.Protocol
{
	// Form server definitions that the protocol's form and global-object messages carry. No job
	// of this project loads or saves forms, so they hold no members beyond those called.

	/// <summary>
	/// The customization scope a form request applies to.
	/// </summary>
	public class ScopeInfo
	{
		public ScopeTypes ScopeType = ScopeTypes.ZENBEDOR_DEFAULT;
		public string GroupName = string.Empty;
		public string UserName = string.Empty;

		/// <summary>
		/// A fresh value each time, so a request that changes its scope changes only its own.
		/// </summary>
		public static ScopeInfo Default { get { return new ScopeInfo(); } }
	}

	[Flags]
	public enum ObjectPrivileges
	{
		None = 0,
		Read = 1,
		Edit = 2,
		Delete = 4
	}

	public class StringDef { }
	public class ValidatorDef { }
	public class CompBaseDef { }
	public class VariableDef { }
	public class ExplorerNodeDef { }
	public class ImageDef { }
	public class ThemeDef { }
	public class ScriptDef { }
	public class ShortCutMenuDef { }
	public class FilterDef { }
	public class FormTemplate { }
	public class DeviceTypeDef { }
	public class WebAssetDef { }
	public class UserControlAssemblyDef { }
	public class FormDef { }
	public class FormHierarchyMap { }
	public class FormHierarchyDetails { }
	public class RuntimeFormChange { }
}
