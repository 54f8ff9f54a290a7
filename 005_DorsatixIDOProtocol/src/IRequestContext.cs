/*
 * Describes where a request comes from and where it goes, as four read-only strings: initiator
 * type and name, source and target.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using System.Xml.Serialization;
    using Dorsatix.Core.Common;
    
    
    public interface IRequestContext
    {
        String InitiatorType { get; }

        String InitiatorName { get; }

        String SourceName { get; }

        String TargetName { get; }
    }
}
