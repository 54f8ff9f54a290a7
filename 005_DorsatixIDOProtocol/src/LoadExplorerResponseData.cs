/*
 * Response payload for an explorer load: explorer nodes, form and workspace names to auto-run or
 * preload, string definitions with the names that were not found, and a success flag with an error
 * message. It is deserialized from XML rooted at LoadExplorer through FromXml or FromResponseData.
 * Every list property creates an empty list on first read, so readers never get null.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("LoadExplorer")]
    [MGPreGenSerializerAttribute]
    public class LoadExplorerResponseData : PayloadBase
    {
        /// <summary>
        /// Each list field stays null until its getter first runs. Assigning null through a setter
        /// resets it, and the next read creates a new empty list.
        /// </summary>
        private List<ExplorerNodeDef> nodes = null;
        private List<string> autoRunFormNames = null;
        private List<string> preLoadFormNames = null;
        private List<string> autoRunWorkspaceNames = null;
        private List<string> preLoadWorkspaceNames = null;
        private List<StringDef> stringList = null;
        private List<String> noExistStringNames = null;
        
        /// <summary>
        /// A new instance has Success true and empty, non-null ErrorMessage and StringTableName, so
        /// a payload that never sets them reads as a success.
        /// </summary>
        private string stringTableName = string.Empty;
        private bool success = true;
        private string errorMessage = string.Empty;

        #region Constructor(s)

        public LoadExplorerResponseData()
            : base()
        {
        }

        #endregion

        #region Deserialization Helper

        /// <summary>
        /// XmlSerializableObject.FromXml returns an object, and the as cast turns a result of any
        /// other type into null rather than an exception.
        /// </summary>
        public static LoadExplorerResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadExplorerResponseData), 
                                                        xml) as LoadExplorerResponseData;
        }

        /// <summary>
        /// Pulls the payload XML out of the ResponseData with GetPayloadXml and parses it with
        /// FromXml.
        /// </summary>
        public static LoadExplorerResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        #endregion

        #region Properties

        /// <summary>
        /// The getter allocates on first access, so just reading Nodes on an empty instance leaves
        /// an empty list behind.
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

        public List<String> AutoRunFormNames
        {
            get 
            {
                if (autoRunFormNames == null)
                {
                    autoRunFormNames = new List<string>();
                }

                return autoRunFormNames; 
            }
            set { autoRunFormNames = value; }
        }

        public List<String> PreLoadFormNames
        {
            get 
            {
                if (preLoadFormNames == null)
                {
                    preLoadFormNames = new List<string>();
                }

                return preLoadFormNames; 
            }
            set { preLoadFormNames = value; }
        }

        public List<String> AutoRunWorkspaceNames
        {
            get 
            {
                if (autoRunWorkspaceNames == null)
                {
                    autoRunWorkspaceNames = new List<string>();
                }

                return autoRunWorkspaceNames; 
            }
            set { autoRunWorkspaceNames = value; }
        }

        public List<String> PreLoadWorkspaceNames
        {
            get 
            {
                if (preLoadWorkspaceNames == null)
                {
                    preLoadWorkspaceNames = new List<string>();
                }

                return preLoadWorkspaceNames; 
            }
            set { preLoadWorkspaceNames = value; }
        }

        public bool Success
        {
            get { return success; }
            set { success = value; }
        }

        public string ErrorMessage
        {
            get { return errorMessage; }
            set { errorMessage = value; }
        }

        public string StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        /// <summary>
        /// Strings and NoExistStringNames are separate lists, and nothing here keeps them in step.
        /// </summary>
        public List<StringDef> Strings
        {
            get 
            {
                if (stringList == null)
                {
                    stringList = new List<StringDef>();
                }

                return stringList; 
            }
            set { stringList = value; }
        }

        public List<String> NoExistStringNames
        {
            get
            {
                if (noExistStringNames == null)
                {
                    noExistStringNames = new List<string>();
                }

                return noExistStringNames;
            }
            set { noExistStringNames = value; }
        }
        #endregion
    }
}
