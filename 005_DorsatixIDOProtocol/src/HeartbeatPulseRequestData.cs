using System.Linq;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// The body of a message to keep a session open and idle disconnect details
  /// </summary>
  [MGPreGenSerializerAttribute]
  [XmlRoot("RequestData")]
  public class HeartbeatPulseRequestData : HeartbeatPulseRequestBase
  {
    public HeartbeatPulseRequestData()
    {
    }

    /// <summary>
    /// Pulse with the given session ID
    /// </summary>
    public HeartbeatPulseRequestData(string sessionID) : this()
    {
      this.SessionID = sessionID;
    }

    /// <summary>
    /// Return a class instance from an XML string that represents a HeartbeatPulseRequestData instance
    /// </summary>
    /// <param name="xml">serialized HeartbeatPulseRequestData XML</param>
    /// <returns>HeartbeatPulseRequestData instance loaded into memory</returns>
    public static HeartbeatPulseRequestData FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(HeartbeatPulseRequestData), xml) as HeartbeatPulseRequestData;
    }

    /// <summary>
    /// Returns an instance from the XML in the requestData
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    public static HeartbeatPulseRequestData FromRequestData(RequestData requestData)
    {
      // Relies on the shared root name RequestData, declared on this class, to read the generic
      // request data back as this type.
      return HeartbeatPulseRequestData.FromXml(requestData.ToXml());
    }
  }
}
