/*
 * Per-item property access by name, plus GetItem, which returns the item as a type derived from
 * IDOItem.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using Dorsatix.Core.Common;
    
    
    public interface IIDOItem
    {
        IDOPropertyValue GetValue(String propertyName);

        void SetValue(String propertyName, Object value);

        Boolean IsPropertyIncluded(String propertyName);

        TYPE GetItem<TYPE>() where TYPE : IDOItem;
    }
}
