namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Names of the supported script languages
    /// </summary>
    public struct ScriptLang
    {
        /// <summary>
        /// The display text is the key, so compare it exactly.
        /// </summary>
        public const string VisualBasic = "Visual Basic";
        public const string CSharp      = "Visual C#";
    }
}
