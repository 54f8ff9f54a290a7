/*
 * Request payload for saving or deleting a form definition, bound to the XML root SaveForm,
 * carrying a FormDef, a delete flag and a scope. FromRequestData hands the envelope's payload XML
 * to FromXml, which deserializes it and casts the result.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("SaveForm")]
    public class SaveFormRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public SaveFormRequestData()
        {
        }

        #endregion

        #region properties -------------------------------------------

        /// <summary>
        ///  Gets or sets the form definition to be saved on the server
        /// </summary>
        public Dorsatix.FormServer.Protocol.FormDef TheForm
        {
            get { return theForm; }
            set { theForm = value; }
        }

        /// <summary>
        /// Gets or sets whether to delete the form from the from the
        /// designated scope. 
        /// </summary>
        public Boolean Delete
        {
            // Defaults to false, so a request that never sets Delete is a save.
            get { return delete; }
            set { delete = value; }
        }

        #endregion

        #region methods ----------------------------------------------

        public static SaveFormRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveFormRequestData), xml) as SaveFormRequestData;
        }

        public static SaveFormRequestData FromRequestData(RequestData requestData)
        {
            return SaveFormRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        /// <summary>
        /// The scope that the summary on Delete refers to; starts at ScopeInfo.Default.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;

        #region fields -----------------------------------------------

        /// <summary>
        /// No form is attached until TheForm is set; theForm stays null before that.
        /// </summary>
        FormDef theForm;
        Boolean delete;

        #endregion
    }
}
