/*
 * Request payload asking for global objects, bound to the XML root LoadGlobalObjects. Objects are
 * chosen by a name or mask, an object type and a names-only flag, alongside fourteen lists of
 * strings or integer ids. Every list property creates its backing list on first read when it is
 * null, so callers can add to it directly. FromRequestData extracts the envelope payload and
 * FromXml deserializes it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.WinStudio.Enums;

namespace Dorsatix.IDO.Protocol
{
    /// <summary>
    /// Here the lists hold strings, and device types are int ids, whereas the save request holds
    /// typed definition objects.
    /// </summary>
    [MGPreGenSerializer]
    [XmlRootAttribute("LoadGlobalObjects")]
    public class LoadGlobalObjectsRequestData : PayloadBase
    {
        #region constructors -----------------------------------------
        public LoadGlobalObjectsRequestData()
        {
        }

        #endregion
        #region properties -------------------------------------------

        /// <summary>
        /// Flag to indicate whether the client wants the whole object,
        /// or just a list of the names. (Useful to gather data before 
        /// the client goes out to get the full object)
        /// </summary>
        public Boolean GetNameListOnly
        {
            get { return getNameListOnly; }
            set { getNameListOnly = value; }
        }

        /// <summary>
        /// The Name or name maks (i.e. "MG_40DIM*" of the GO's to load 
        /// </summary>
        public String NameOrMask
        {
            get { return nameOrMask; }
            set { nameOrMask = value; }
        }

        /// <summary>
        /// Defaults to -1 cast to GlobalObjectType rather than to the enum's zero value, so an
        /// unset ObjectType does not read back as that zero value.
        /// </summary>
        public GlobalObjectType ObjectType
        {
            get { return objectType; }
            set { objectType = value; }
        }

        public String StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        /// <summary>
        /// Collection of Strings to place on server
        /// </summary>
        public List<String> Strings
        {
            get
            {
                // A null list is replaced by a new empty one and stored, so Strings.Add("x") on a
                // new request puts x into stringList and the next read sees it.
                if (stringList == null)
                {
                    stringList = new List<String>();
                }
                return stringList;
            }
            // Assigning null is accepted; the next read swaps in a fresh empty list, so the getter
            // never returns null.
            set { stringList = value; }
        }

        /// <summary>
        /// Collection of Validators to place on server
        /// </summary>
        public List<String> Validators
        {
            get
            {
                // Same lazy creation as Strings: the first read of Validators allocates
                // validatorList.
                if (validatorList == null)
                {
                    validatorList = new List<String>();
                }
                return validatorList;
            }
            set { validatorList = value; }
        }

        /// <summary>
        /// Collection of scripts to place on server
        /// </summary>
        public List<String> Scripts
        {
            get
            {
                // The first read allocates scriptList; later reads return that same instance.
                if (scriptList == null)
                {
                    scriptList = new List<String>();
                }
                return scriptList;
            }
            set { scriptList = value; }
        }

        /// <summary>
        /// Collection of Property Class extensions 
        /// (i.e. EditBox:txtProperty_className) to place on server
        /// </summary>
        public List<String> PropClassExtensions
        {
            get
            {
                // Allocated on demand like the other lists, into propClassExtList.
                if (propClassExtList == null)
                {
                    propClassExtList = new List<String>();
                }
                return propClassExtList;
            }
            set { propClassExtList = value; }
        }

        /// <summary>
        /// Collection of Component Classes (type name) to place on the server
        /// </summary>
        public List<String> CompClasses
        {
            get
            {
                // CompClasses is backed by compClassList; a null field becomes an empty list here.
                if (compClassList == null)
                {
                    compClassList = new List<String>();
                }
                return compClassList;
            }
            set { compClassList = value; }
        }

        /// <summary>
        /// Collection of Variables to place on server
        /// </summary>
        public List<String> Variables
        {
            get
            {
                // Reading Variables on a new request allocates variableList even if nothing is
                // added to it.
                if (variableList == null)
                {
                    variableList = new List<String>();
                }
                return variableList;
            }
            set { variableList = value; }
        }

        /// <summary>
        /// Collection of ShortCut Menus to place on server
        /// </summary>
        public List<String> Menus
        {
            get
            {
                // The property is named Menus while its field is menuList; the first read creates
                // it.
                if (menuList == null)
                {
                    menuList = new List<String>();
                }
                return menuList;
            }
            set { menuList = value; }
        }

        /// <summary>
        /// Collection of Filters to place on server
        /// </summary>
        public List<String> Filters
        {
            get
            {
                // Reading Filters never yields null; an empty list is created and kept on demand.
                if (filterList == null)
                {
                    filterList = new List<String>();
                }
                return filterList;
            }
            set { filterList = value; }
        }

        /// <summary>
        /// FormTemplates and the list properties after it follow the same create-on-read pattern.
        /// </summary>
        public List<String> FormTemplates
        {
            get
            {
                if (formTemplateList == null)
                {
                    formTemplateList = new List<String>();
                }
                return formTemplateList;
            }
            set { formTemplateList = value; }
        }

        public List<String> Images
        {
            get
            {
                if (imageList == null)
                {
                    imageList = new List<String>();
                }
                return imageList;
            }
            set{ imageList = value; }
        }

        public List<String> Themes
        {
            get
            {
                if (themeList == null)
                {
                    themeList = new List<String>();
                }
                return themeList;
            }
            set { themeList = value; }
        }

        public List<String> WebAssets
        {
            get
            {
                if (webAssetList == null)
                {
                    webAssetList = new List<String>();
                }
                return webAssetList;
            }
            set { webAssetList = value; }
        }

        public List<String> UserControlAssemblies
        {
            get
            {
                if (userControlAssemblyList == null)
                {
                    userControlAssemblyList = new List<String>();
                }
                return userControlAssemblyList;
            }
            set { userControlAssemblyList = value; }
        }

        /// <summary>
        /// The only list of integers: device types are given as int ids rather than strings.
        /// </summary>
        public List<int> DeviceTypeIds
        {
            get
            {
                if (deviceTypeIds == null)
                {
                    deviceTypeIds = new List<int>();
                }
                return deviceTypeIds;
            }
            set { deviceTypeIds = value; }
        }

        #endregion

        #region methods ----------------------------------------------

        /// <summary>
        /// Returns null when the XML deserializes to some other type, because of the as cast.
        /// </summary>
        public static LoadGlobalObjectsRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadGlobalObjectsRequestData), xml) as LoadGlobalObjectsRequestData;
        }

        /// <summary>
        /// Passes only the envelope's payload XML, not the whole envelope, to FromXml.
        /// </summary>
        public static LoadGlobalObjectsRequestData FromRequestData(RequestData requestData)
        {
            return LoadGlobalObjectsRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        /// <summary>
        /// Scope starts at ScopeInfo.Default; callers overwrite the field directly since it is not
        /// a property.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;

        #region fields -----------------------------------------------

        String stringTableName = String.Empty;
        String nameOrMask = String.Empty;
        /// <summary>
        /// False by default, so unless a caller sets GetNameListOnly the request asks for whole
        /// objects.
        /// </summary>
        Boolean getNameListOnly = false;
        GlobalObjectType objectType = (GlobalObjectType)(-1);
        /// <summary>
        /// All list fields start null and are allocated only in their getters, so an untouched list
        /// costs nothing.
        /// </summary>
        List<String> stringList;
        List<String> validatorList;
        List<String> scriptList;
        List<String> variableList;
        List<String> menuList;
        List<String> compClassList;
        List<String> propClassExtList;
        List<String> filterList;
        List<String> imageList;
        List<int> deviceTypeIds;
        List<String> formTemplateList;
        List<String> themeList;
        List<String> webAssetList;
        List<String> userControlAssemblyList;
        #endregion
    }
}
