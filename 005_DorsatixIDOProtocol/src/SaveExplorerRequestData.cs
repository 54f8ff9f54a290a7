/*
 * Request payload for saving explorer nodes for a user, bound to the XML root SaveExplorer. It
 * carries a user name and a list of ExplorerNodeDef items; FromRequestData extracts the envelope's
 * payload XML and FromXml deserializes it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("SaveExplorer")]
    public class SaveExplorerRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public SaveExplorerRequestData()
        {
        }

        #endregion

        #region properties -------------------------------------------

        public String UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public List<ExplorerNodeDef> Nodes
        {
            get 
            {
                // The node list is created and kept on first read, so Nodes.Add works on a new
                // request and the getter never returns null, even after Nodes is set to null.
                if (nodes == null)
                {
                    nodes = new List<ExplorerNodeDef>();
                }
                
                return nodes;
            }
            set { nodes = value; }
        }
        #endregion

        #region methods ----------------------------------------------

        public static SaveExplorerRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveExplorerRequestData), xml) as SaveExplorerRequestData;
        }

        public static SaveExplorerRequestData FromRequestData(RequestData requestData)
        {
            return SaveExplorerRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        #region fields -----------------------------------------------

        /// <summary>
        /// User name starts empty rather than null.
        /// </summary>
        String userName = String.Empty;
        List<ExplorerNodeDef> nodes;

        #endregion
    }
}
