using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
  /// <summary>
  /// This class is common protocol object definitions used by 
  /// the script request and response classes.  MUST UPDATE BOTH
  /// IF YOU CHANGE THIS BASE CLASS!!
  /// </summary>
  public class ScriptProtocolObject : XmlSerializableObject
  {
    public CommandTarget Target;
    public ScriptCommand Command;
    public string TargetID = string.Empty;
    public string CommandID = string.Empty;
    /// <summary>
    /// Public fields are serialized directly. Request and response classes both derive from this
    /// one, so a field added here changes both messages.
    /// </summary>
    public List<string> Parameters = new List<string>();

    /// <summary>
    /// NOT for external use, base class must remain CommandTarget and ScriptCommand so 
    /// the serializer can process this class without problems.
    /// </summary>
    internal ScriptProtocolObject(){}

    /// <summary>
    /// Copy constructor internal only... just saves typing on derived class definitions...
    /// </summary>
    /// <param name="initFrom"></param>
    internal ScriptProtocolObject(ScriptProtocolObject initFrom)
    {
      this.Command = initFrom.Command;
      this.Target = initFrom.Target;
      this.TargetID = initFrom.TargetID;
      this.CommandID = initFrom.CommandID;
      // Parameters are copied into this object's own list, so later edits to the source list do
      // not affect it.
      this.Parameters.AddRange(initFrom.Parameters);
    }
  }

  /// <summary>
  /// Envelope for a MGScript request
  /// </summary>
  [MGPreGenSerializerAttribute]
  public class ScriptRequest : ScriptProtocolObject
  {
    public ScriptRequest() { }

    /// <summary>
    /// Return a class instance loaded from its serialized XML string
    /// </summary>
    /// <param name="xml">serialized version of a ScriptRequest</param>    
    public static ScriptRequest FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(ScriptRequest), xml) as ScriptRequest;
    }
  }
  
  /// <summary>
  /// Envelope for a MGScript response
  /// </summary>
  [MGPreGenSerializerAttribute]
  public class ScriptResponse : ScriptProtocolObject
  {
    /// <summary>
    /// Indicates if the script function executed with success/failure
    /// </summary>
    public bool Success = true;

    /// <summary>
    /// Some script functions return results, if Success attribute is true
    /// this attribute is the result value
    /// </summary>
    public string Result = string.Empty;

    public ScriptResponse() { }

    /// <summary>
    /// Copies the request's target, command, IDs and parameters, so the response echoes them back
    /// to the caller.
    /// </summary>
    public ScriptResponse(ScriptProtocolObject initFrom) : base(initFrom) { }

    /// <summary>
    /// Return a raw-object from the serialized string value (serialized instance of this object)
    /// </summary>
    /// <param name="xml">the string containing a serialized instance of this class</param>    
    public static ScriptResponse FromXml(string xml)
    {
      return XmlSerializableObject.FromXml(typeof(ScriptResponse), xml) as ScriptResponse;
    }
  }
}
