namespace Dorsatix.Core
{
	/// <summary>
	/// What a script command is aimed at.
	/// </summary>
	public enum CommandTarget
	{
		None,
		Form,
		Component,
		Application
	}

	/// <summary>
	/// A command that a script sends to its target.
	/// </summary>
	public enum ScriptCommand
	{
		None,
		Execute,
		Refresh,
		Close
	}
}

namespace Dorsatix.Core.DataAccess
{
	public enum TxnIsolationLevel
	{
		Default,
		ReadCommited,
		ReadUncommited
	}
}
