/*
 * Turns values into culture-invariant text and back, so that dates, numbers, booleans, enums and
 * binary read the same on every machine. FormatNormalizedString and the ParseNormalizedString
 * overloads are matched pairs. A bool goes out as "1" or "0" and both read back, and an enum goes
 * out as its integer value, which Enum.Parse accepts. Empty or null text counts as no value. It
 * fails every type but string and object, and the generic overload then returns the caller's
 * fallback.
 */
using System;
using System.Globalization;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// Normalized (culture-invariant) text forms of values, as the protocol carries them.
	/// </summary>
	public static class TextUtil
	{
		/// <summary>
		/// A four-digit year, two-digit month and day, a space, then 24-hour time with
		/// milliseconds.
		/// </summary>
		public const string NormalizedDateFormat = "yyyyMMdd HH:mm:ss.fff";

		public static string FormatNormalizedDate(DateTime value)
		{
			return value.ToString(NormalizedDateFormat, CultureInfo.InvariantCulture);
		}

		public static bool ParseNormalizedDate(string value, out DateTime result)
		{
			// The exact normalized form is tried first; any other invariant-culture date text is
			// accepted as a fallback.
			return DateTime.TryParseExact(value, NormalizedDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out result)
				|| DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out result);
		}

		public static string FormatNormalizedString(object value)
		{
			if (MGType.IsNull(value))
				return string.Empty;
			if (value is DateTime)
				return FormatNormalizedDate((DateTime)value);
			if (value is bool)
				return (bool)value ? "1" : "0";
			// An enum goes out as its underlying integer, so a member whose value is 2 is written
			// as "2".
			if (value is Enum)
				return Convert.ToInt64(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
			if (value is byte[])
				return Convert.ToBase64String((byte[])value);
			IFormattable formattable = value as IFormattable;
			// Formatting with the invariant culture keeps the decimal point: 1.5m is written "1.5"
			// on every machine.
			return formattable != null ? formattable.ToString(null, CultureInfo.InvariantCulture) : value.ToString();
		}

		/// <summary>
		/// Parses normalized text into the type asked for; false when the text is empty (for any
		/// type but string) or doesn't parse.
		/// </summary>
		public static bool ParseNormalizedString(string value, Type type, out object result)
		{
			result = null;
			// A nullable type is parsed as its underlying type, so int? reads "7" as 7.
			type = Nullable.GetUnderlyingType(type) ?? type;
			if (type == typeof(string) || type == typeof(object))
			{
				// String and object never fail; null text becomes "".
				result = value ?? string.Empty;
				return true;
			}
			if (string.IsNullOrEmpty(value))
				return false;
			try
			{
				if (type == typeof(DateTime))
				{
					DateTime date;
					if (!ParseNormalizedDate(value, out date))
						return false;
					result = date;
				}
				else if (type == typeof(bool))
				{
					string v = value.Trim().ToUpperInvariant();
					// The text is trimmed and upper-cased first, so " y " reads as true; anything
					// else fails instead of defaulting.
					if (v == "1" || v == "Y" || v == "TRUE") result = true;
					else if (v == "0" || v == "N" || v == "FALSE") result = false;
					else return false;
				}
				else if (type == typeof(Guid))
					result = new Guid(value);
				else if (type == typeof(byte[]))
					result = Convert.FromBase64String(value);
				else if (type.IsEnum)
					result = Enum.Parse(type, value, true);
				else
					result = Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
				return true;
			}
			catch (FormatException) { return false; }
			catch (OverflowException) { return false; }
			catch (ArgumentException) { return false; }
			catch (InvalidCastException) { return false; }
		}

		public static T ParseNormalizedString<T>(string value, T ifFailed)
		{
			object result;
			// The fallback is returned on failure; MGType.FromInternal passes default(T) here, so
			// an empty string read as int gives 0.
			return ParseNormalizedString(value, typeof(T), out result) ? (T)result : ifFailed;
		}

		/// <summary>
		/// "SL.SLItems" gives "SLItems"; a name without a prefix is returned as it is.
		/// </summary>
		public static string TrimIDOPrefix(string idoName)
		{
			if (idoName == null)
				return null;
			// With no dot LastIndexOf gives -1, so the substring starts at 0; "A.B.C" gives "C".
			return idoName.Substring(idoName.LastIndexOf('.') + 1);
		}

		public static bool IsEmpty(string value)
		{
			return string.IsNullOrEmpty(value);
		}

		public static int CompareNoCaseInv(string a, string b)
		{
			return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
		}
	}
}
