using System.Linq;
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.Core.DataAccess;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Request to open a business session
  /// </summary>
  [XmlRoot("RequestData")]
  [MGPreGenSerializerAttribute]
  public class OpenSessionRequestData : OpenSessionRequestBase
  {
    bool trustedClient;
    /// <summary>
    /// Created up front so the constructor below can set Password.Value without a null check.
    /// </summary>
    LogonPassword password = new LogonPassword();
    string passcode = string.Empty;
    string workstation = string.Empty;

    public OpenSessionRequestData()
    { }

    /// <summary>
    /// Sets basic username, password, configuration name, language values other members default to empty or default values.
    /// </summary>
    /// <param name="userName">The user account to log in with</param>
    /// <param name="password">Password for the user logging in</param>
    /// <param name="configName">The MG configuration to login to for connection</param>
    /// <param name="languageID">The user's preferred language for the business tier session</param>
    public OpenSessionRequestData(string userName, string password, string configName, string languageID) : this()
    {
      UserName = userName;
      Password.Value = password;
      ConfigName = configName;
      LanguageID = languageID;
    }

    /// <summary>
    /// Return the data structure hydrated from an XML string
    /// </summary>
    /// <param name="xml">XML string to build the data structure from</param>
    /// <returns>data structure instance loaded from the XML string</returns>
    public static OpenSessionRequestData FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(OpenSessionRequestData), xml) as OpenSessionRequestData;
    }

    /// <summary>
    /// Load the data structure from the serialized request data
    /// </summary>
    /// <param name="requestData">request data hydrated from an IDO request containing *serializationElements* with request parameters</param>
    /// <returns>data structure populated from the serialized xml in the request data</returns>
    public static OpenSessionRequestData FromRequestData(RequestData requestData)
    {
      // Works because the class root element is RequestData, which is the same root that
      // RequestData.ToXml produces.
      return OpenSessionRequestData.FromXml(requestData.ToXml());
    }

    /// <summary>
    /// The password to login to the Dorsatix system
    /// </summary>
    public LogonPassword Password { get { return password; } set { password = value; } }

    /// <summary>
    /// The name of the workstation this user is associated with (defaults to empty string)
    /// </summary>
    public string Workstation { get { return workstation; } set { workstation = value; } }

    /// <summary>
    /// The access passcode for the user logging in (defaults to empty string)
    /// </summary>
    public string Passcode { get { return passcode; } set { passcode = value; } }

    /// <summary>
    /// If true, a trusted account authentication is being performed
    /// </summary>
    public bool TrustedClient { get { return trustedClient; } set { trustedClient = value; } }
  }
}
