using System;
using System.Text;

namespace Dorsatix.Core.Common
{
	/// <summary>
	/// The framework's own exception.
	/// </summary>
	[Serializable]
	public class MGException : Exception
	{
		public MGException() { }

		public MGException(string message) : base(message) { }

		/// <summary>
		/// Throws with the text formatted from its arguments; with no arguments the text is used
		/// as it stands, braces and all.
		/// </summary>
		public static void Throw(string format, params object[] args)
		{
			throw new MGException(args == null || args.Length == 0 ? format : string.Format(format, args));
		}

		/// <summary>
		/// The messages of an exception and its inner exceptions, one a line.
		/// </summary>
		public static string ExtractMessages(Exception ex)
		{
			StringBuilder sb = new StringBuilder();
			for (Exception e = ex; e != null; e = e.InnerException)
			{
				if (sb.Length > 0)
					sb.AppendLine();
				sb.Append(e.Message);
			}
			return sb.ToString();
		}
	}
}
