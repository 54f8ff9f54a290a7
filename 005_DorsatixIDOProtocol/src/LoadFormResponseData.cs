/*
 * Response payload for a form load: the FormDef; the strings, variables, component classes and
 * property class extensions it references; names of those that were not found; and privilege,
 * license and string table details. XML names are set by attributes, so the short names such as
 * Priv, Lic, RefStrings and Str are the wire format, and renaming a C# property leaves the XML
 * unchanged. List properties create an empty list when first read, while Form stays null until
 * assigned.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializerAttribute()]
    [XmlRoot("LoadForm")]
    public class LoadFormResponseData : PayloadBase
    {
        #region Fields

        /// <summary>
        /// Defaults are no form, privileges ObjectPrivileges.None, licensed true, an empty string
        /// table name and IsPost701FormsDb false; list fields stay null until first read.
        /// </summary>
        FormDef formDef = null;
        List<StringDef> referencedStrings = null;
        List<VariableDef> referencedVariables = null;
        List<CompBaseDef> referencedCompClasses = null;
        List<CompBaseDef> referencedPropClsExtensions = null;
        List<String> noExistStringNames = null;
        List<String> noExistVariableNames = null;
        List<String> noExistPropClsExtNames = null;
        ObjectPrivileges privileges = ObjectPrivileges.None;
        string stringTableName = string.Empty;
        bool isPost701FormsDb = false;
        bool licensed = true;
        #endregion

        #region Constructor(s)

        public LoadFormResponseData()
            : base()
        {
        }
        #endregion

        #region Deserialization Helper

        /// <summary>
        /// Deserializes through XmlSerializableObject.FromXml and narrows with as, yielding null
        /// when the result is another type.
        /// </summary>
        public static LoadFormResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadFormResponseData), xml) as LoadFormResponseData;
        }

        /// <summary>
        /// Feeds ResponseData.GetPayloadXml() into FromXml.
        /// </summary>
        public static LoadFormResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }

        #endregion

        #region Properies

        /// <summary>
        /// Written as the XML attribute Priv on the LoadForm root rather than as a child element.
        /// </summary>
        [XmlAttribute("Priv")]
        public ObjectPrivileges Privileges
        {
            get { return privileges; }
            set { privileges = value; }
        }
        /// <summary>
        /// Serialized as the attribute Lic. It starts true, so a payload without the attribute
        /// reads as licensed.
        /// </summary>
        [XmlAttribute("Lic")]
        public bool Licensed
        {
            get { return licensed; }
            set { licensed = value; }
        }
        /// <summary>
        /// Has no XmlArray or XmlAttribute, so it serializes as a child element named Form; unlike
        /// the lists, it is not created on read and may be null.
        /// </summary>
        public FormDef Form
        {
            get { return formDef; }
            set { formDef = value; }
        }

        /// <summary>
        /// Serialized as a RefStrings element holding one Str element per StringDef.
        /// </summary>
        [XmlArrayItem("Str")]
        [XmlArray("RefStrings")]
        public List<StringDef> ReferencedStrings
        {
            get
            {
                if (referencedStrings == null)
                {
                    referencedStrings = new List<StringDef>();
                }
                
                return referencedStrings;
            }
            set
            {
                referencedStrings = value;
            }
        }

        [XmlArray("RefVars")]
        [XmlArrayItem("Var")]
        public List<VariableDef> ReferencedVariables
        {
            get
            {
                if (referencedVariables == null)
                {
                    referencedVariables = new List<VariableDef>();
                }

                return referencedVariables;
            }
            set  { referencedVariables = value; }
        }

        /// <summary>
        /// ReferencedCompClasses and ReferencedPropClsExtensions share the CompBaseDef type and
        /// differ only in their XML names, RefCompCls/CompCls and RefPCEs/PCE.
        /// </summary>
        [XmlArray("RefCompCls")]
        [XmlArrayItem("CompCls")]
        public List<CompBaseDef> ReferencedCompClasses
        {
            get
            {
                if (referencedCompClasses == null)
                {
                    referencedCompClasses = new List<CompBaseDef>();
                }

                return referencedCompClasses;
            }
            set { referencedCompClasses = value; }
        }

        [XmlArrayItem("PCE")]
        [XmlArray("RefPCEs")]
        public List<CompBaseDef> ReferencedPropClsExtensions
        {
            get
            {
                if (referencedPropClsExtensions == null)
                {
                    referencedPropClsExtensions = new List<CompBaseDef>();
                }

                return referencedPropClsExtensions;
            }
            set { referencedPropClsExtensions = value; }
        }

        /// <summary>
        /// The three lists of missing names use single-letter item elements: S for strings, V for
        /// variables and X for property class extensions.
        /// </summary>
        [XmlArray("NoExistStrs")]
        [XmlArrayItem("S")]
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
        [XmlArray("NoExistVars")]
        [XmlArrayItem("V")]
        public List<String> NoExistVariableNames
        {
            get
            {
                if (noExistVariableNames == null)
                {
                    noExistVariableNames = new List<string>();
                }

                return noExistVariableNames;
            }
            set { noExistVariableNames = value; }
        }

        [XmlArray("NoExistPCEs")]
        [XmlArrayItem("X")]
        public List<String> NoExistPropClsExtNames
        {
            get
            {
                if (noExistPropClsExtNames == null)
                {
                    noExistPropClsExtNames = new List<string>();
                }

                return noExistPropClsExtNames;
            }
            set { noExistPropClsExtNames = value; }
        }

        /// <summary>
        /// Serialized as the attribute StrTbl; it defaults to an empty string, not null.
        /// </summary>
        [XmlAttribute("StrTbl")]
        public string StringTableName
        {
            get 
            {
                return stringTableName;
            }
            set { stringTableName = value; }
        }

        /// <summary>
        /// Its XML attribute is DrgTblX, so the attribute name does not follow the property name.
        /// </summary>
        [XmlAttribute("DrgTblX")]
        public Boolean IsPost701FormsDb
        {
            get { return isPost701FormsDb;  }
            set { isPost701FormsDb = value; }
        }
        #endregion
    }
}
