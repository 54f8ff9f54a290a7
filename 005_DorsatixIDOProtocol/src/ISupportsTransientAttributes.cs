/*
 * Exposes a string-to-string dictionary of transient attributes; the property has no setter.
 */
namespace Dorsatix.IDO.Protocol
{
    using System.Collections.Generic;
    using Dorsatix.Core.Common;
    
    
    public interface ISupportsTransientAttributes
    {
        IDictionary<string, string> TransientAttributes { get; }
    }
}
