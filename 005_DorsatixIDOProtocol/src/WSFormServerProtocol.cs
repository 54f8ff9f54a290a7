/*
 * Recognizes SQL-style default-value expressions by their text, and defines the exception thrown
 * when a load has no connection.
 */
using System;
using System.Xml.Serialization;
using System.Text.RegularExpressions;

using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    public static class PropertyDefault
	{
		public static bool IsGetDateFunction(String defaultValue)
		{
			// Case-insensitive whole-string comparison: "GETDATE()" matches, but " getdate()" does
			// not, and null gives false.
			return string.Compare(defaultValue, "getdate()", true) == 0;
		}
		public static bool IsNewGuidFunction(String defaultValue)
		{
			return string.Compare(defaultValue, "newid()", true) == 0;
		}
		public static bool IsUserNameFunction(String defaultValue)
		{
			return RegularExpressions.UserNameFunction.IsMatch(defaultValue);
		}
		
		///<summary>
		/// Regular Expressions used within this class
		///</summary>
		///
		private class RegularExpressions
		{
			/// <summary>
			/// Unanchored and case-insensitive, so "x SUSER_SNAME()" matches. IsMatch throws on a
			/// null input.
			/// </summary>
			public static Regex UserNameFunction = new Regex(@"((suser_sname)|(user_name)|([dbo\.]?usernamesp))\(\)", RegexOptions.IgnoreCase|RegexOptions.Compiled);
		}
	}

	public class NoIDOConnectionException : ApplicationException
	{
		public NoIDOConnectionException() : base("IDODataSet.Load method requires an active connection.") {}
	}
}
