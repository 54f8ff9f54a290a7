using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// This structure is the common "requestData" used to communicate requests for specified IDO operations. 
  /// It defines all the needed parameters for the defined protocol.
  /// </summary>
  [MGPreGenSerializerAttribute]
  public class RequestData : ProtocolDataBase
  {
    /// <summary>
    /// Value for the EventData.InitiatorType attribute to use when sending an IDO event to notify MG/EAM
    /// applications that the EAM SendEvent API method was called.
    /// </summary>
    public const string EventSystemInitiatorType = "FrameworkEvent";

    public RequestData() {}

    /// <summary>
    /// Return a RequestData object instance loaded from serialized string
    /// </summary>
    /// <param name="xml"></param>
    /// <returns></returns>
    public static RequestData FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(RequestData), xml) as RequestData;
    }
  }
}
