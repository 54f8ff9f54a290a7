using System;
using Dorsatix.Core;
using Dorsatix.Core.DataAccess;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Extensions to support enum and other support type conversions
  /// </summary>
  public static class IDOProtocolExtensions
  {
    /// <summary>
    /// Convert an IDO ReadMode to a Core QueryReadMode
    /// </summary>
    /// <param name="readMode"></param>
    /// <returns></returns>
    public static TxnIsolationLevel ToCoreQueryReadMode(this ReadMode readMode)
    {
      // Any read mode other than the two mapped below falls back to the Default isolation level.
      TxnIsolationLevel queryReadMode = TxnIsolationLevel.Default;
      if (readMode == ReadMode.ReadCommitted) 
      {
        queryReadMode = TxnIsolationLevel.ReadCommited;
      }
      else if (readMode == ReadMode.ReadUncommitted)
      {
        queryReadMode = TxnIsolationLevel.ReadUncommited;
      }
      // Note: I am not aware of any way this WS would know about the MG 
      // Alternate Execution Worker feature so I do not add a way to set QueryReadMode.ReadUncommitted2 here...

      return queryReadMode;
    }
  }
}
