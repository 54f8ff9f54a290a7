using System;
using System.Collections.Generic;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// The steps of a custom save spec, in order: "STEP1, STEP2". The step STANDARD is the
	/// framework's own save; the defaults are that step alone.
	/// </summary>
	public class SaveOperationSequence : List<string>
	{
		public const string StandardSave = "STANDARD";

		public static SaveOperationSequence DefaultDelete { get { return Parse(StandardSave); } }

		public static SaveOperationSequence DefaultInsertUpdate { get { return Parse(StandardSave); } }

		public static SaveOperationSequence Parse(string spec)
		{
			SaveOperationSequence sequence = new SaveOperationSequence();
			foreach (string step in (spec ?? string.Empty).Split(','))
			{
				if (step.Trim().Length > 0)
					sequence.Add(step.Trim());
			}
			return sequence;
		}

		public bool ContainsStandardSave
		{
			get { return Exists(s => string.Equals(s, StandardSave, StringComparison.OrdinalIgnoreCase)); }
		}
	}
}
