namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Fields start as empty strings rather than null, so unset values serialize as empty elements.
  /// </summary>
  public class OpenSessionRequestBase : OpenSessionDataBase
  {
    bool allowCloseExistingSessions;
    string configName = string.Empty;
    string machineName = string.Empty;
    string domainUserName = string.Empty;
    string applicationName = string.Empty;
    string languageID = string.Empty;
    string authenticationToken = string.Empty;

    /// <summary>
    /// The request to open a session's data structure
    /// </summary>
    public OpenSessionRequestBase()
    { }

    /// <summary>
    /// The configuration name in the target Dorsatix environment to start a session to use
    /// </summary>
    public string ConfigName { get { return configName; } set { configName = value; } }

    /// <summary>
    /// The machine name of the client requesting a business session
    /// </summary>
    public string MachineName { get { return machineName; } set { machineName = value; } }

    /// <summary>
    /// The domain qualified user name of the PC user requesting a business session		
    /// </summary>
    public string DomainUserName { get { return domainUserName; } set { domainUserName = value; } }

    /// <summary>
    /// The name of the Dorsatix application module being used by the user... 
    /// provided for logging, tracing statistics, etc
    /// </summary>
    public string ApplicationName { get { return applicationName; } set { applicationName = value; } }

    /// <summary>
    /// If this member of the data structure is set and allows for the client to kill a session it didn't open, as long 
    /// as it is for the same user, the previous session is closed and one is opened with the new credentials.  If the
    /// CloseAllExistingSessions value is set to false, this is meaningless so the idea is to always set this to true
    /// and send the MachineName + ApplicationName + User information to track as much diagnostic info as possible as to
    /// how users might always get multiple unintended sessions.
    /// </summary>
    public bool AllowCloseExistingSessions { get { return allowCloseExistingSessions; } set { allowCloseExistingSessions = value; } }

    /// <summary>
    /// Authentication token passed through from another licensed product
    /// </summary>
    public string AuthenticationToken { get { return authenticationToken; } set { authenticationToken = value; } }
  }
}
