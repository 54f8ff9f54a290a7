/*
 * Response envelope type on ProtocolDataBase that is rebuilt from XML; it adds no members of its
 * own.
 */
using Dorsatix.Core.Common;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    public class ResponseData : ProtocolDataBase
    {
        #region constructors -----------------------------------------

        public ResponseData()
        {
        }

        #endregion

        #region methods ----------------------------------------------

        public static ResponseData FromXml(String xml)
        {
            // Uses the as cast, so XML for another type yields null.
            return XmlSerializableObject.FromXml(typeof(ResponseData), xml) as ResponseData;
        }

        #endregion
    }
}
