/*
 * IDO request handling in two forms: streaming a request into a response under a session ID, or
 * turning a request envelope into a response envelope.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using System.IO;
    using System.Xml.Serialization;
    using Dorsatix.Core.Common;
    
    /// <summary>
    /// Represents a generic IDO request processor implementation
    /// </summary>
    public interface IRequestProcessor
    {
        void ProcessRequest(
                            String iisSessionID,
                            Stream requestStream,
                            Stream responseStream);

        IDOResponseEnvelope ProcessRequest(IDORequestEnvelope requestEnv);
    }
}
