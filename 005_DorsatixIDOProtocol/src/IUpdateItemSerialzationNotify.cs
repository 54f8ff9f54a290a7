/*
 * Declared internal, so only this assembly sees it; implementers receive a Boolean through
 * SetRequestFlag.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using Dorsatix.Core.Common;
    
    
    
    internal interface IUpdateItemSerialzationNotify
    {
        void SetRequestFlag(Boolean isRequest);
    }
}
