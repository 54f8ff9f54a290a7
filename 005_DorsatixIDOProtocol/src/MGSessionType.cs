/*
 * Session kind as bit flags stored in a short. Each named member is one bit, so kinds can combine:
 * MGFullClient | MGIDO is 0x09, and Undefined, 0, means no bit is set.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using System.Xml.Serialization;
    using Dorsatix.Core.Common;
    
    /// <summary>
    /// Known MGSessionType values (FullClient, WebForm, etc)
    /// </summary>
    [FlagsAttribute()]
    public enum MGSessionType : short
    {
        Undefined = 0x00,                               // 0000 0000

        MGFullClient = 0x01,                            // 0000 0001

        MGWebFormOnly = 0x02,                           // 0000 0010

        MGService = 0x04,                               // 0000 0100

        MGIDO = 0x08,                                   // 0000 1000
    }
}
