namespace Dorsatix.IDO
{
  /// <summary>
  /// Enumeration of data invocation methods
  /// </summary>
  public enum IDOProtocol
  {
    /// <summary>
    /// Invocation is through IIS web server.
    /// </summary>
    Http,
    /// <summary>
    /// IDOData object is instanced and run in same process address space as IDORequestClient.
    /// </summary>
    InProcess
    /// <summary>
    /// IDOData object is instanced and run in separate process.  Interprocess communication is utilized
    /// </summary>
    ,Ipc
  } ;
}
