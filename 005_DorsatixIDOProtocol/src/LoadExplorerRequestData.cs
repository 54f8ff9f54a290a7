/*
 * Request payload for loading explorer folders, bound to the XML root LoadExplorer. It carries the
 * folder kind, user, parent folder id, string table name, edit level and scope. FromRequestData
 * extracts the envelope payload and FromXml deserializes it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using Dorsatix.WinStudio.Enums;
using System;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("LoadExplorer")]
    public class LoadExplorerRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public LoadExplorerRequestData()
        {
        }

        #endregion

        #region properties -------------------------------------------

        /// <summary>
        /// The backing field is nodeRequestType, but the XML element follows the property name
        /// FolderRequestType.
        /// </summary>
        public ExplorerFolderType FolderRequestType
        {
            get { return nodeRequestType; }
            set { nodeRequestType = value; }
        }

        public String UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public Int32 ParentFolderId
        {
            get { return parentFolderId; }
            set { parentFolderId = value; }
        }

        public String StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        public EditLevels EditLevel
        {
            get { return editLevel; }
            set { editLevel = value; }
        }

        #endregion

        #region methods ----------------------------------------------

        public static LoadExplorerRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadExplorerRequestData), xml) as LoadExplorerRequestData;
        }

        public static LoadExplorerRequestData FromRequestData(RequestData requestData)
        {
            return LoadExplorerRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        /// <summary>
        /// Public field initialised to ScopeInfo.Default; it is set directly rather than through a
        /// property.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;

        #region fields -----------------------------------------------

        /// <summary>
        /// Defaults are: folder kind Root, user and string table empty, parent folder id 0, and
        /// edit level the zero value of EditLevels.
        /// </summary>
        ExplorerFolderType nodeRequestType = ExplorerFolderType.Root;
        String userName = String.Empty;
        Int32 parentFolderId;
        String stringTableName = String.Empty;
        EditLevels editLevel;

        #endregion
    }
}
