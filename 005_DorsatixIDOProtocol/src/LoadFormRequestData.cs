/*
 * Request payload for loading a single form, bound to the XML root LoadForm, carrying the form
 * name, a string table name, load options and a scope. FromRequestData takes the payload XML from
 * the RequestData envelope and FromXml deserializes it, giving null if the result is not a
 * LoadFormRequestData.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("LoadForm")]
    public class LoadFormRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public LoadFormRequestData()
        {
        }

        #endregion

        #region properties ------------------------------------------

        public String FormName
        {
            get { return formName; }
            set { formName = value; }
        }

        public String StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        public FormLoadOptions Options
        {
            get { return loadOptions; }
            set { loadOptions = value; }
        }

        #endregion

        #region methods ----------------------------------------------

        public static LoadFormRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadFormRequestData), xml) as LoadFormRequestData;
        }

        public static LoadFormRequestData FromRequestData(RequestData requestData)
        {
            return LoadFormRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        public ScopeInfo ScopeInfo = ScopeInfo.Default;

        #region fields -----------------------------------------------

        /// <summary>
        /// Names start as empty strings, not null, so an unset name still reads as String.Empty.
        /// </summary>
        String formName = String.Empty;
        String stringTableName = String.Empty;
        /// <summary>
        /// Left at the default value of FormLoadOptions until set.
        /// </summary>
        FormLoadOptions loadOptions;

        #endregion
    }
}
