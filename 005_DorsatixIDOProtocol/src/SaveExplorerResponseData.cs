/*
 * Response payload for an explorer save. It holds only the list of explorer nodes and is
 * deserialized from XML rooted at SaveExplorer.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("SaveExplorer")]
    [MGPreGenSerializerAttribute]
    public class SaveExplorerResponseData : PayloadBase
    {
        private List<ExplorerNodeDef> nodes = null;

        public SaveExplorerResponseData() 
            : base()
        {
        }

        /// <summary>
        /// Created empty on first read, so Nodes never returns null, even after being set to null.
        /// </summary>
        public List<ExplorerNodeDef> Nodes
        {
            get 
            {
                if (nodes == null)
                {
                    nodes = new List<ExplorerNodeDef>();
                }

                return nodes; 
            }
            set { nodes = value; }
        }

        /// <summary>
        /// The as cast after XmlSerializableObject.FromXml yields null for a result of another
        /// type.
        /// </summary>
        public static SaveExplorerResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveExplorerResponseData), xml) as SaveExplorerResponseData;
        }

        public static SaveExplorerResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }
    }
}
