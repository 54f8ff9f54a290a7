/*
 * Shared helpers that don't depend on each other. One maps data type names to CLR types. A small
 * parser splits keyword-and-parentheses text. Others hash text and encrypt it under a password,
 * and one compares assembly public key tokens. Messages are written to Trace.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Dorsatix.Core.Common
{
	public static class TypeUtil
	{
		/// <summary>
		/// The CLR type of a property's data type name; an unknown name is held as text.
		/// </summary>
		public static Type TypeFromDorsatixType(string dataType)
		{
			// The name is trimmed and upper-cased, so "Numeric" maps to decimal; an unknown or
			// null name gives string.
			switch ((dataType ?? string.Empty).Trim().ToUpperInvariant())
			{
				case "DATE":
				case "DATETIME": return typeof(DateTime);
				case "DECIMAL":
				case "NUMERIC": return typeof(decimal);
				case "INTEGER":
				case "INT": return typeof(int);
				case "LONG": return typeof(long);
				case "SHORT": return typeof(short);
				case "BYTE": return typeof(byte);
				case "FLOAT":
				case "DOUBLE": return typeof(double);
				case "BOOLEAN": return typeof(bool);
				case "GUID": return typeof(Guid);
				case "BINARY": return typeof(byte[]);
				default: return typeof(string);
			}
		}
	}

	/// <summary>
	/// Splits "KEYWORD(parameters) KEYWORD2(...)" into keywords and their parenthesized text
	/// (nested parentheses and quoted text kept whole).
	/// </summary>
	public class QuickKeywordParser
	{
		public class Result
		{
			public string Keyword { get; set; }
			public string Parameters { get; set; }
		}

		public static readonly QuickKeywordParser Default = new QuickKeywordParser(@"[A-Za-z_]\w*");
		public static readonly QuickKeywordParser DottedKeyword = new QuickKeywordParser(@"[A-Za-z_][\w.]*");

		private readonly Regex keyword;

		private QuickKeywordParser(string keywordPattern)
		{
			// \G makes each match start exactly where the last one stopped, so parsing ends at the
			// first text that isn't separators followed by a keyword.
			keyword = new Regex(@"\G[\s,]*(" + keywordPattern + @")\s*");
		}

		public List<Result> Parse(string text)
		{
			List<Result> results = new List<Result>();
			int pos = 0;
			text = text ?? string.Empty;
			Match m;
			while (pos < text.Length && (m = keyword.Match(text, pos)).Success)
			{
				Result result = new Result { Keyword = m.Groups[1].Value, Parameters = string.Empty };
				pos = m.Index + m.Length;
				// Tracing "F(a(b)) G": the opening parenthesis at index 1 sets start to 2, depth
				// reaches 2 and falls to 0 at index 6, so Parameters is "a(b)" and the scan
				// resumes at index 7, where G is matched with empty parameters.
				if (pos < text.Length && text[pos] == '(')
				{
					int depth = 0, start = pos + 1;
					char quote = '\0';
					for (; pos < text.Length; pos++)
					{
						char c = text[pos];
						// Inside quotes every character but the closing quote is skipped, so a
						// parenthesis in 'x)' doesn't change the depth.
						if (quote != '\0') { if (c == quote) quote = '\0'; }
						else if (c == '\'' || c == '"') quote = c;
						else if (c == '(') depth++;
						else if (c == ')' && --depth == 0) break;
					}
					// With no closing parenthesis the loop ends at the text's end, and the
					// parameters run to the end of the text.
					result.Parameters = text.Substring(start, Math.Min(pos, text.Length) - start);
					pos++;
				}
				results.Add(result);
			}
			return results;
		}
	}

	public static class Crypto
	{
		public static string GenerateMD5Hash(string text)
		{
			using (MD5 md5 = MD5.Create())
			{
				// BitConverter gives upper-case hex pairs joined by dashes; removing them leaves
				// 32 characters.
				return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text ?? string.Empty))).Replace("-", string.Empty);
			}
		}

		/// <summary>
		/// AES with a key derived from the password; the salt and IV lead the Base64 result.
		/// </summary>
		public static string EncryptWithPassword(string text, string password)
		{
			byte[] salt = new byte[16];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
				rng.GetBytes(salt);
			// PBKDF2 with 10000 iterations turns the password and a fresh random salt into a
			// 32-byte key, so the same text encrypts differently every call.
			using (Rfc2898DeriveBytes key = new Rfc2898DeriveBytes(password ?? string.Empty, salt, 10000))
			using (Aes aes = Aes.Create())
			{
				aes.Key = key.GetBytes(32);
				aes.GenerateIV();
				byte[] plain = Encoding.UTF8.GetBytes(text ?? string.Empty);
				byte[] cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
				// Layout: 16 bytes of salt, the 16-byte IV, then the ciphertext; a decryptor must
				// split the bytes at these offsets.
				byte[] all = new byte[salt.Length + aes.IV.Length + cipher.Length];
				salt.CopyTo(all, 0);
				aes.IV.CopyTo(all, salt.Length);
				cipher.CopyTo(all, salt.Length + aes.IV.Length);
				return Convert.ToBase64String(all);
			}
		}
	}

	public static class SecurityUtil
	{
		/// <summary>
		/// Trusted only when the assembly is signed with this library's own (non-empty) key.
		/// </summary>
		public static bool IsTrustedAssembly(Assembly assembly)
		{
			byte[] own = typeof(SecurityUtil).Assembly.GetName().GetPublicKeyToken();
			byte[] other = assembly == null ? null : assembly.GetName().GetPublicKeyToken();
			// An unsigned library has an empty token, which makes this false for every assembly,
			// itself included.
			return own != null && own.Length > 0 && other != null && Convert.ToBase64String(own) == Convert.ToBase64String(other);
		}
	}

	public enum LogMessageTypes
	{
		Debug,
		Information,
		Warning,
		Error
	}

	public static class MGLog
	{
		public static void LogMessage(string source, LogMessageTypes type, string format, params object[] args)
		{
			// With no arguments the format is used as it stands, so braces in it need no escaping.
			Trace.WriteLine(string.Format("{0} [{1}] {2}", source, type, args.Length == 0 ? format : string.Format(format, args)));
		}
	}
}
