/*
 * Parses and rebuilds inline list specs such as ENTRIES(1\Open,2\Closed) DISPLAY(2) VALUE(1),
 * where commas separate rows and backslashes separate columns. Each clause has its own regex, so
 * clauses may come in any order and a missing clause leaves its property null. FindValue looks up
 * a value in the one-based value column, and ToString writes the spec back out; Equals and
 * GetHashCode compare those rebuilt strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
	public class InlineList
	{
		/// <summary>
		/// Entry text ends at the first closing parenthesis, so an entry cannot contain one.
		/// </summary>
		static readonly Regex EntriesRegex = new Regex(@"ENTRIES\s*\((?<ent>[^)]*)\)");
		static readonly Regex DisplayRegex = new Regex(@"DISPLAY\s*\(\s*(?<cols>\d+(\s*,\s*\d+)*)\s*\)");
		static readonly Regex ValueRegex = new Regex(@"VALUE\s*\((?<val>\d+)\)");

		public InlineList()
		{
			Entries = null;
			DisplayIndex = null;
			ValueIndex = null;
		}

		public static InlineList Parse(string inlineListSpec)
		{
			Match match = EntriesRegex.Match(inlineListSpec);
			string[][] entries = null;
			int[] display = null;
			int? value = null;

			if (match.Success && match.Groups["ent"].Success)
			{
				string values =match.Groups["ent"].Value;
				// For example, 1\Open,2\Closed gives the rows [1, Open] and [2, Closed]; an empty
				// ENTRIES() gives one row holding one empty string.
				entries = values.Split(',').Select(entry => entry.Split('\\')).ToArray();
			}

			match = ValueRegex.Match(inlineListSpec);
			int index;
			if (match.Success && match.Groups["val"].Success && ToInt(match.Groups["val"].Value, out index))
			{
				value = index;
			}

			match = DisplayRegex.Match(inlineListSpec);
			if (match.Success && match.Groups["cols"].Success)
			{
				string[] cols = match.Groups["cols"].Value.Split(',');
				List<int> dcols = new List<int>();
				foreach (string col in cols)
				{
					// Columns that fail to parse are left out instead of failing the whole spec.
					if (ToInt(col.Trim(), out index))
						dcols.Add(index);
				}

				display = dcols.ToArray();
			}

			return new InlineList() { Entries = entries, DisplayIndex = display, ValueIndex = value };
		}

		/// <summary>
		/// Entries[row][col] - two-dimensional array of membership information
		/// </summary>
		public string[][] Entries { get; set; }

		/// <summary>
		/// Indexes to columns in Entries[][] to be actually displayed to the user
		/// </summary>
		public int[] DisplayIndex { get; set; }

		/// <summary>
		/// One-based index to column in Entries[][] that is the value to assign when an entry is selected
		/// </summary>
		public int? ValueIndex { get; set; }

		public int RowCount
		{
			get { return Entries == null ? 0 : Entries.Length; }
		}

		public int ColCount
		{
			// Only the first row is measured, and ToString indexes every row up to this count, so
			// every row needs at least that many columns.
			get { return Entries == null ? 0 : Entries.Length <= 0 ? 0 : Entries[0].Length; }

		}

		/// <summary>
		/// Finds matching Entries[row][ValueIndex - 1] for matchValue
		/// </summary>
		/// <returns>row index or -1</returns>
		public int FindValue(string matchValue)
		{
			int row = 0;
			int found = -1;
			while (row < RowCount && found == -1)
			{
				// A missing ValueIndex means column 1, and VALUE(2) compares Entries[row][1]. The
				// match is exact and case-sensitive, and the first matching row wins.
				if (Entries[row][(ValueIndex ?? 1) - 1] == matchValue)
					found = row;
				else
					row++;
			}

			return found;
		}

		public override string ToString()
		{
			StringBuilder sb = new StringBuilder("ENTRIES(");
			for (int i = 0; i < RowCount; i++ )
			{
				if (i > 0)
					sb.Append(",");
				for (int j = 0; j < ColCount; j++)
				{
					if (j > 0)
						sb.Append("\\");
					sb.Append(Entries[i][j]);
				}
			}

			sb.Append(")");
			if (DisplayIndex != null)
				sb.Append(string.Format(" DISPLAY({0})", string.Join(",", DisplayIndex)));
			if (ValueIndex != null)
				sb.Append(string.Format(" VALUE({0})", MGType.ToInternal(ValueIndex.Value)));

			return sb.ToString();
		}

		public override int GetHashCode()
		{
			return ToString().GetHashCode();
		}

		public override bool Equals(object obj)
		{
			// Any object whose ToString gives the same spec text counts as equal, including a
			// plain string.
			return obj != null && ToString() == obj.ToString();
		}

		private static bool ToInt(string value, out int result)
		{
			// int.MinValue serves as the failure marker, so that value itself would read as
			// unparsable.
			result = TextUtil.ParseNormalizedString<int>(value, int.MinValue);
			return result != int.MinValue;
		}
	}
}
