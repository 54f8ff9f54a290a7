/*
 * Parses validator specs such as ININLINELIST(...), INCOLLECTION(...) and IDOMETHOD(...) into
 * typed definitions and writes them back out. ValidatorList.Parse splits the text into keyword
 * results with QuickKeywordParser, builds the matching subclass for each one, and skips other
 * keywords. The inline and collection validators pass their parameter text to the base
 * constructor, whose ParseArgs parses it again and sends each inner keyword to the virtual
 * SetKeyword; the base handles ERRORMSG and the subclasses handle the rest. FormatClientDef
 * renders a definition with an optional prefix placed before property names, and ToString adds the
 * outer keyword so ValidatorList.ToString can join the definitions with spaces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// A list of validator definitions
	/// </summary>
	public class ValidatorList : List<ValidatorDefinition>
	{
		public ValidatorList() { }

		/// <summary>
		/// Parses validator definition from text.
		/// </summary>
		public static ValidatorList Parse(string validatorSpec)
		{
			ValidatorList results = new ValidatorList();

			foreach (QuickKeywordParser.Result item in QuickKeywordParser.Default.Parse(validatorSpec))
			{
				// Keywords are matched case-sensitively.
				if (item.Keyword == "ININLINELIST")
					results.Add(new InlineListValidator(item.Parameters));
				else if (item.Keyword == "INCOLLECTION")
					results.Add(new InCollectionValidator(item.Parameters));
				else if(item.Keyword == "IDOMETHOD")
					results.Add(new IDOMethodValidator(item.Parameters));
			}

			return results;
		}

		public override string ToString()
		{
			return string.Join(" ", this);
		}
	}

	/// <summary>
	/// A rule that is used to configure validation for a property.
	/// </summary>
	public abstract class ValidatorDefinition
	{
		/// <summary>
		/// SetKeyword is virtual and is called from here, before the derived constructor body runs.
		/// C# runs derived field initializers earlier still, so values parsed here are not reset by
		/// them.
		/// </summary>
		protected ValidatorDefinition(string args)
		{
			ParseArgs(args);
		}

		/// <summary>
		/// Gets or sets the resolved error message for a validation failure.
		/// </summary>
		public string ErrorMessage { get; set; }

		protected void ParseArgs(string args)
		{
			foreach (QuickKeywordParser.Result item in QuickKeywordParser.Default.Parse(args))
			{
				SetKeyword(item.Keyword, item.Parameters);
			}
		}

		protected virtual void SetKeyword(string name, string args)
		{
			if (name == "ERRORMSG")
				ErrorMessage = args;
		}

		public abstract string FormatClientDef(string propertyPrefix = null);
	}

	/// <summary>
	/// Requires that the value be determined by the properties resulting from selection
	/// of an item in an inline list.
	/// </summary>
	public class InlineListValidator : ValidatorDefinition
	{
		public struct PropertyListIndex { public string PropertyName; public int ListIndex; };

		/// <summary>
		/// Matches name=index items; for example, Code=1,Desc=2 gives two entries.
		/// </summary>
		private static readonly Regex SetPropArgRegex = new Regex(@",?(?<prop>[\w_]+)\s*=\s*(?<ix>\d+)");

		public PropertyListIndex[] SetProperties;

		public InlineListValidator(string args)
			: base(args)
		{
		}

		protected override void SetKeyword(string name, string args)
		{
			if (name == "SETPROPFROMINLINE")
			{
				List<PropertyListIndex> entries = new List<PropertyListIndex>();
				foreach (Match item in SetPropArgRegex.Matches(args))
				{
					PropertyListIndex ent = new PropertyListIndex()
					{
						PropertyName = item.Groups["prop"].Value,
						ListIndex = MGType.FromInternal<int>(item.Groups["ix"].Value, 0)
					};
					entries.Add(ent);
				}
				// With no matches the array is null, and FormatClientDef treats that the same as
				// an empty array.
				SetProperties = entries.Count == 0 ? null : entries.ToArray();
			}
			else
				base.SetKeyword(name, args);
		}

		public override string ToString()
		{
			return string.Format("ININLINELIST({0})", FormatClientDef());
		}


		public override string FormatClientDef(string propertyPrefix = null)
		{
			string setprop = string.Empty;
			string errmsg = string.Empty;

			if (SetProperties != null && SetProperties.Length > 0)
			{
				string result = string.Empty;
				string comma = null;
				foreach (PropertyListIndex item in SetProperties)
				{
					// comma is null only for the first item, so separators fall between items. The
					// prefix goes before each property name, so the prefix Line. turns Code into
					// Line.Code.
					result += string.Format("{0}{1}{2}={3}", comma ?? "", propertyPrefix, item.PropertyName,
						MGType.ToInternal(item.ListIndex));
					comma = comma ?? ",";
				}
					
				if (!string.IsNullOrEmpty(result))
					setprop = string.Format("SETPROPFROMINLINE({0})", result);
			}

			if (!string.IsNullOrEmpty(this.ErrorMessage))
				errmsg = string.Format("ERRORMSG({0})", ErrorMessage);

			// The two clauses are joined with no separator, and either one may be empty.
			return string.Format("{0}{1}", setprop, errmsg);
		}
	}

	public class InCollectionValidator : ValidatorDefinition
	{
		public struct PropertyAssignment { public string Target; public string Source; };

		private static readonly Regex SetPropArgRegex = new Regex(@",?(?<prop>[\w_]+)\s*=\s*(?<dprop>[\w_]+)");

		public string IDOName = string.Empty;
		public string PropertyName = string.Empty;
		public string Filter = string.Empty;
		public PropertyAssignment[] SetProperties;

		public InCollectionValidator(string args) : base(args)
		{
		}

		public override string ToString()
		{
			// ToString nests the IDO name inside INCOLLECTION(IDO(...)), while FormatClientDef
			// uses the name as the outer keyword, as in Items(PROPERTY(Code)). ToString never
			// applies a prefix.
			return string.Format("INCOLLECTION(IDO({0}){1})", this.IDOName, FormatCommonParms());
		}

		public override string FormatClientDef(string propertyPrefix = null)
		{
			return string.Format("{0}({1})", IDOName, FormatCommonParms(propertyPrefix));
		}

		private string FormatCommonParms(string propertyPrefix = null)
		{
			StringBuilder formattedDef = new StringBuilder();

			if (!string.IsNullOrEmpty(this.PropertyName))
				formattedDef.AppendFormat("PROPERTY({0})", PropertyName);
			if (!string.IsNullOrEmpty(Filter))
				formattedDef.AppendFormat("FILTER({0})", Filter);
			if (SetProperties != null && SetProperties.Length > 0)
			{
				string setp = string.Empty;
				string comma = null;
				foreach (PropertyAssignment item in SetProperties)
				{
					// NOTE: the parentprop/prefix is necessary for client-side IDO binding!
					setp += string.Format("{0}{1}{2}={3}", comma ?? "", propertyPrefix, item.Target, item.Source);
					comma = comma ?? ",";
				}

				if (!string.IsNullOrEmpty(setp))
					formattedDef.AppendFormat("SETP({0})", setp);
			}

			if (!string.IsNullOrEmpty(ErrorMessage))
				formattedDef.AppendFormat("ERRORMSG({0})", ErrorMessage);

			return formattedDef.ToString();
		}

		protected override void SetKeyword(string name, string args)
		{
			if (name == "IDO")
				IDOName = args;
			else if (name == "PROPERTY")
				PropertyName = args;
			else if (name == "FILTER")
				Filter = args;
			else if (name == "SETP")
			{
				List<PropertyAssignment> entries = new List<PropertyAssignment>();
				// Each Target=Source item becomes one assignment; for example, Code=ItemCode gives
				// Target Code and Source ItemCode. No matches leave the array null.
				foreach (Match item in SetPropArgRegex.Matches(args))
				{
					PropertyAssignment assignment = new PropertyAssignment()
					{
						Target = item.Groups["prop"].Value,
						Source = item.Groups["dprop"].Value
					};
					entries.Add(assignment);
				}
				SetProperties = entries.Count == 0 ? null : entries.ToArray();
			}
			else
				base.SetKeyword(name, args);
		}
	}

	public class IDOMethodValidator : ValidatorDefinition
	{
		/// <summary>
		/// Message is 9, which includes the ByRef bit, so Message must be tested by equality before
		/// any flag test, as FormatClientDef does.
		/// </summary>
		[Flags]
		public enum ParmType { ByVal = 0, ByRef = 1, Property = 2, Literal = 4, Message = 9 };
		public struct Parameter { public ParmType Type; public string Value; };

		/// <summary>
		/// With whitespace ignored, the pattern reads: MESSAGE, or VAR or RVAR followed by
		/// whitespace and then either P(name) or a literal that takes the rest of the item. For
		/// example, RVAR P(Qty) gives ByRef|Property with Value Qty, and VAR 10 gives ByVal|Literal
		/// with Value 10.
		/// </summary>
		private const string PARM_REGEX = "(?<msg>MESSAGE) |              (?<pdir>R?VAR)\\s+                (                                (P\\((?<prop>[\\w_]+)\\)) |       (?<lit>.*)                   )                            ";

		protected static readonly Regex ParmRegex = new Regex(PARM_REGEX, RegexOptions.IgnorePatternWhitespace);

		public string IDOName { get; set; }
		public string MethodName { get; set; }
		public Parameter[] Parameters;

		/// <summary>
		/// The base constructor receives empty text, and the dotted parser reads the real spec
		/// instead. For example, Items.Check(PARMS(VAR P(Code))) gives IDOName Items and MethodName
		/// Check, and then only the first definition's parameters are dispatched. Without a dot
		/// IDOName is empty, and with no definitions both names stay null.
		/// </summary>
		public IDOMethodValidator(string args) : base(string.Empty)
		{
			var defs = QuickKeywordParser.DottedKeyword.Parse(args);
			if (defs.Count > 0)
			{
				string[] nameParts = defs[0].Keyword.Split('.');
				if (nameParts.Length > 0)
				{
					MethodName = nameParts[nameParts.Length - 1];
					IDOName = string.Join(".", nameParts, 0, nameParts.Length - 1);
				}
				ParseArgs(defs[0].Parameters);
			}
		}

		public override string ToString()
		{
			return string.Format("IDOMETHOD({0})", FormatClientDef());
		}

		public override string FormatClientDef(string propertyPrefix = null)
		{
			var parms = string.Empty;
			string name;
			if(string.IsNullOrEmpty(this.IDOName))
				name = MethodName;
			else
				name = string.Format("{0}.{1}", IDOName, MethodName);

			if (Parameters != null)
			{
				List<string> ps = new List<string>();
				foreach (var item in Parameters)
				{
					if (item.Type == ParmType.Message)
					{
						ps.Add("MESSAGE");
					}
					else
					{
						var ptype = (item.Type & ParmType.ByRef) == ParmType.ByRef ? "RVAR" : "VAR";
						string val;
						if ((item.Type & ParmType.Property) == ParmType.Property)
							val = string.Format("P({0}{1})", propertyPrefix, item.Value);
						else
							val = item.Value;

						ps.Add(string.Format("{0} {1}", ptype, val));
					}
				}
				parms = string.Format("PARMS({0})", string.Join(",", ps));
			}

			if (!string.IsNullOrEmpty(this.ErrorMessage))
				parms += string.Format("ERRORMSG({0})", ErrorMessage);

			// For example, IDOName Items, MethodName Check and one by-value property parameter
			// Code with the prefix Line. give Items.Check(PARMS(VAR P(Line.Code))).
			return string.Format("{0}({1})", name, parms);
		}

		protected override void SetKeyword(string name, string args)
		{
			if (name == "PARMS")
			{
				// Items are split on commas before matching, so a literal cannot contain a comma.
				// Items that match neither form are dropped.
				var parmdefs = args.Split(',');
				List<Parameter> ps = new List<Parameter>();
				foreach (var item in parmdefs)
				{
					var pd = ParmRegex.Match(item);
					if (pd.Success)
					{
						if (pd.Groups["msg"].Success)
						{
							ps.Add(new Parameter() { Type = ParmType.Message });
						}
						else if (pd.Groups["pdir"].Success)
						{
							var p = new Parameter();
							// Only an exact RVAR makes a parameter by-reference. ByVal is 0, so a
							// by-value property parameter carries just the Property flag.
							p.Type = pd.Groups["pdir"].Value == "RVAR" ? ParmType.ByRef : ParmType.ByVal;
							if (pd.Groups["prop"].Success)
							{
								p.Type = p.Type | ParmType.Property;
								p.Value = pd.Groups["prop"].Value;
							}
							else if (pd.Groups["lit"].Success)
							{
								p.Type = p.Type | ParmType.Literal;
								p.Value = pd.Groups["lit"].Value;
							}
							ps.Add(p);
						}
					}
				}
				Parameters = ps.Count == 0 ? null : ps.ToArray();
			}
			else
				base.SetKeyword(name, args);
		}
	}
}
