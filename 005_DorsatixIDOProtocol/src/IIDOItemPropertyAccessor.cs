/*
 * A single lookup that returns a property value by name as a string.
 */
using System;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using Dorsatix.Core.Common;

namespace Dorsatix.IDO.Protocol
{
    public interface IIDOItemPropertyAccessor
    {
        String GetPropertyValue(String name);
    }
}
