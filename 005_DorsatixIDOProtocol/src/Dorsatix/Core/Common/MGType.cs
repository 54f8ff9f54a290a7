using System;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// Converts values to and from the internal (wire) text. A null travels as an empty element,
	/// so the null text is "".
	/// </summary>
	public static class MGType
	{
		private sealed class NullValue
		{
			public override string ToString() { return string.Empty; }
		}

		public static readonly object Null = new NullValue();

		public static bool IsNull(object value)
		{
			return value == null || value == Null || value is DBNull || (value is string && ((string)value).Length == 0);
		}

		public static string ToInternal(object value)
		{
			if (IsNull(value))
				return Null.ToString();
			return value as string ?? TextUtil.FormatNormalizedString(value);
		}

		public static T FromInternal<T>(string value)
		{
			return FromInternal(value, default(T));
		}

		public static T FromInternal<T>(string value, T ifNullValue)
		{
			return TextUtil.ParseNormalizedString(value, ifNullValue);
		}
	}
}
