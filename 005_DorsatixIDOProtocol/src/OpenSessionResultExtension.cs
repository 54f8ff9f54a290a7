using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// Extension methods for OpenSessionResult.
    /// </summary>
    public static class OpenSessionResultExtension
    {
        /// <summary>
        /// Returns true to indicate the response was successful
        /// </summary>
        /// <param name="result">The result of the operation</param>
        /// <returns>true/false</returns>
        public static Boolean Succeeded(this OpenSessionResult result)
        {
            // A password that will soon expire still counts as a successful open. Every other
            // result counts as a failure.
            if ((result == OpenSessionResult.Success) ||
                (result == OpenSessionResult.PasswordWillExpire))
            {
                return true;
            }

            return false;
        }
    }
}
