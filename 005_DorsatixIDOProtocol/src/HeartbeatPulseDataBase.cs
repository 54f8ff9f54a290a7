using System;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// The body of a message to keep a session open and idle disconnect details
  /// </summary>
  public class HeartbeatPulseDataBase : PayloadBase
  {
    string sessionID = String.Empty;

    /// <summary>
    /// Protected constructor
    /// </summary>
    protected HeartbeatPulseDataBase()
    {
    }
  
    /// <summary>
    /// Get a serialized XML string storing the data structure instance
    /// </summary>
    /// <returns></returns>
    public override System.Xml.XmlElement[] GetSerializationElements()
    {
      // Stays null when the serialized payload has no child elements, so callers must accept null.
      System.Xml.XmlElement[] ret = null;
      System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
      xmlDoc.LoadXml(ToXml());

      // Only the child elements under the root are returned. Those become the contents of
      // RequestData, without the payload's own root element.
      System.Xml.XmlNodeList children = xmlDoc.DocumentElement.SelectNodes("*");
      if (children.Count > 0)
      {
        int i=0;
        ret = new System.Xml.XmlElement[children.Count];
        foreach (System.Xml.XmlElement child in children)
        {
          ret[i++] = child;
        }
      }

      return ret;
    }

    /// <summary>
    /// Gets or sets identifier for the business session to continue with this request
    /// </summary>
    [XmlElement("SessionID")]
    public string SessionID { get { return sessionID; } set { sessionID = value; } }
  }
}
