namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Implements version low limits for conditional serialization.
	/// </summary>
	public static class VersionInfo
	{
		/// <summary>
		/// Major 5, minor 2, which passes both checks below.
		/// </summary>
		internal const string CurrentProtocolVersion = "5.02";

		/// <summary>
		/// Tests if a protocol version is high enough for themes support.
		/// </summary>
		public static bool ThemesSupported(int majorVersion, int minorVersion)
		{
			// Example: 5.1 and 6.0 pass, 4.9 and 5.0 do not.
			return majorVersion > 5 || (majorVersion == 5 && minorVersion >= 1);
		}


		public static bool WebAssetsSupported(int majorVersion, int minorVersion)
		{
			return majorVersion > 5 || (majorVersion == 5 && minorVersion >= 2);
		}
	}
}
