using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// Request to open a service session... a service session cannot access any IDO... 
  /// only Dorsatix Scripts... They not only don't consume a user account, they cannot call
  /// operations that would
  /// </summary>
  [MGPreGenSerializerAttribute]
  [XmlRoot("RequestData")]
  public class OpenServiceSessionRequestData : OpenSessionRequestBase
  {
    /// <summary>
    /// specifies optional pass phrase required to connect to a Dorsatix environment in service mode.
    /// </summary>
    string passPhrase = string.Empty;

    public OpenServiceSessionRequestData() { }

    /// <summary>
    /// Return a class instance from an XML string that represents a OpenServiceSessionRequestData instance
    /// </summary>
    /// <param name="xml">serialized OpenServiceSessionRequestData XML</param>
    /// <returns>OpenServiceSessionRequestData instance loaded into memory</returns>
    public static OpenServiceSessionRequestData FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(OpenServiceSessionRequestData), xml) as OpenServiceSessionRequestData;
    }

    /// <summary>
    /// Returns an instance from the XML in the requestData
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    public static OpenServiceSessionRequestData FromRequestData(RequestData requestData)
    {
      // Uses the same RequestData root trick as the other request types, so the fields must match
      // the serialized element names.
      return OpenServiceSessionRequestData.FromXml(requestData.ToXml());
    }

    /// <summary>
    /// the Service Pass Phrase for the target configuration name
    /// </summary>
    public string PassPhrase { get { return passPhrase; } set { passPhrase = value; } }
  }
}
