using System;

namespace Dorsatix.IDO.Protocol
{
    #region Enumerations

    /// <summary>
    /// Result of a method call where success is an expected return value.  Minimum warning in a method reflects a multi-step method where partial completion is possible.
    /// </summary>
    public enum StdMethodResult
    {
        /// <summary>
        /// Method executed successfully
        /// </summary>
        Success,
        /// <summary>
        /// Minimum warning boundary
        /// </summary>
        MinWarning,
        /// <summary>
        /// Maximum warning boundary
        /// </summary>
        MaxWarning = 4,
        /// <summary>
        /// Minimum error boundary
        /// </summary>
        MinError
    }

    /// <summary>
    /// Applies to a whole collection or to a single item.
    /// </summary>
    public enum TxnScope
    {
        Collection,
        Item
    }

    /// <summary>
    /// Values combine bitwise; test with HasFlag or a mask, since a change can carry several
    /// actions.
    /// </summary>
    [Flags]
    public enum UpdateAction : ushort
    {
        None = 0x0,
        Insert = 0x1,
        Update = 0x2,
        Delete = 0x4,
        /// <summary>
        /// Sets all 16 bits, so it matches every action, including any added later.
        /// </summary>
        All = 0xFFFF
    }
    #endregion Enumerations
}
