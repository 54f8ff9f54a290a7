using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.WinStudio.Enums;

namespace Dorsatix.FormServer.Protocol
{
	// Form server definitions that the protocol's form and global-object messages carry, with
	// only the members that the client's forms metadata calls need.

	/// <summary>
	/// The customization scope a form request applies to.
	/// </summary>
	public class ScopeInfo
	{
		public ScopeTypes ScopeType = ScopeTypes.VENDOR_DEFAULT;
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

	public class StringDef
	{
		[XmlAttribute]
		public string Name { get; set; }

		[XmlText]
		public string Value { get; set; }
	}

	public class ValidatorDef
	{
		[XmlAttribute]
		public string Name { get; set; }
	}

	public class CompBaseDef { }
	public class VariableDef { }

	public class ExplorerNodeDef
	{
		[XmlAttribute]
		public string Name { get; set; }
	}

	public class ImageDef { }
	public class ThemeDef { }
	public class ScriptDef { }
	public class ShortCutMenuDef { }
	public class FilterDef { }
	public class FormTemplate { }
	public class DeviceTypeDef { }
	public class WebAssetDef { }
	public class UserControlAssemblyDef { }

	public class FormDef
	{
		[XmlAttribute]
		public string Name { get; set; }

		[XmlAttribute]
		public string Caption { get; set; }
	}

	/// <summary>
	/// The scopes at which a form is held.
	/// </summary>
	public class FormHierarchyMap
	{
		[XmlArrayItem("Scope")]
		public List<ScopeInfo> Scopes { get; set; } = new List<ScopeInfo>();
	}

	/// <summary>
	/// The name and caption of each form held.
	/// </summary>
	public class FormHierarchyDetails
	{
		[XmlArrayItem("Form")]
		public List<FormDef> Forms { get; set; } = new List<FormDef>();
	}

	public class RuntimeFormChange
	{
		[XmlAttribute]
		public string FormName { get; set; }
	}
}
