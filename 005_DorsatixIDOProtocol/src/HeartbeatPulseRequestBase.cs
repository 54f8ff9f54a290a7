/*
 * Exposes a public parameterless constructor over the protected heartbeat base, so request
 * subclasses can be built.
 */
namespace Dorsatix.IDO.Protocol
{
  public class HeartbeatPulseRequestBase : HeartbeatPulseDataBase
  {
    public HeartbeatPulseRequestBase()
    {
    }
  }
}
