/*
 * Request payload that carries global object definitions to place on the server, bound to the XML
 * root SaveGlobalObjects. It holds fourteen typed lists (strings, validators, scripts, variables,
 * component and property classes, menus, filters, templates, images, themes, web assets, user
 * control assemblies and device types) plus a string table name and a scope. Each list is created
 * on first read of its property, and IsEmpty inspects the backing fields, so testing it allocates
 * nothing. FromRequestData extracts the payload XML and FromXml deserializes it.
 */
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Dorsatix.IDO.Protocol
{
    [MGPreGenSerializer]
    [XmlRootAttribute("SaveGlobalObjects")]
    public class SaveGlobalObjectsRequestData : PayloadBase
    {
        #region constructors -----------------------------------------

        public SaveGlobalObjectsRequestData()
        {
        }

        #endregion

        #region properties -------------------------------------------

        /// <summary>
        /// True only when each of the fourteen list fields is null or has no items; StringTableName
        /// and ScopeInfo are not looked at, so a request with just a table name still counts as
        /// empty.
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // Reads fields, not properties, so checking never allocates a list; for example,
                // with only one image added, the checks fall through to imageList and return false
                // there.
                if (stringList != null && stringList.Count > 0)
                    return false;
                if (validatorList != null && validatorList.Count > 0)
                    return false;
                if (variableList != null && variableList.Count > 0)
                    return false;
                if (scriptList != null && scriptList.Count > 0)
                    return false;
                if (compClassesList != null && compClassesList.Count > 0)
                    return false;
                if (propClassExtList != null && propClassExtList.Count > 0)
                    return false;
                if (menuList != null && menuList.Count > 0)
                    return false;
                if (filterList != null && filterList.Count > 0)
                    return false;
                if (formTemplateList != null && formTemplateList.Count > 0)
                    return false;
                if (imageList != null && imageList.Count > 0)
                    return false;
                if (themeList != null && themeList.Count > 0)
                    return false;
                if (assetList != null && assetList.Count > 0)
                    return false;
                if (userControlAssemblyList != null && userControlAssemblyList.Count > 0)
                    return false;
                if (deviceTypeList != null && deviceTypeList.Count > 0)
                    return false;

                // Reached when every list is null or empty, for example on a new instance, or on
                // one whose lists were read but never filled.
                return true;
            }
        }

        public String StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        /// <summary>
        /// Collection of Strings to place on server
        /// </summary>
        public List<StringDef> Strings
        {
            get 
            {
                // A null list becomes a new empty one that is stored, so Strings.Add(def) on a new
                // request lands in stringList and makes IsEmpty false.
                if (stringList == null)
                {
                    stringList = new List<StringDef>();
                }
                return stringList; 
            }
            // Null may be assigned; IsEmpty then treats the list as empty and the next read
            // replaces it.
            set { stringList = value; }
        }

        /// <summary>
        /// Collection of Validators to place on server
        /// </summary>
        public List<ValidatorDef> Validators
        {
            get 
            {
                // The first read of Validators allocates validatorList; after that the same list
                // is returned.
                if (validatorList == null)
                {
                    validatorList = new List<ValidatorDef>();
                }
                return validatorList; 
            }
            set { validatorList = value; }
        }

        /// <summary>
        /// Collection of scripts to place on server
        /// </summary>
        public List<ScriptDef> Scripts
        {
            get 
            {
                // Scripts never returns null; scriptList is created here on demand.
                if (scriptList == null)
                {
                    scriptList = new List<ScriptDef>();
                }
                return scriptList; 
            }
            set { scriptList = value; }
        }

        /// <summary>
        /// Collection of Variables to place on server
        /// </summary>
        public List<VariableDef> Variables
        {
            get 
            {
                // Reading Variables creates variableList, which alone does not change IsEmpty
                // since the new list has no items.
                if (variableList == null)
                {
                    variableList = new List<VariableDef>();
                }
                return variableList; 
            }
            set { variableList = value; }
        }


        /// <summary>
        /// Collection of Component Classes to place on server
        /// </summary>
        public List<CompBaseDef> CompClasses
        {
            // CompClasses and PropClassExtensions share the element type CompBaseDef but are kept
            // in separate fields and serialized as separate elements.
            get 
            {
                if (compClassesList == null)
                {
                    compClassesList = new List<CompBaseDef>();
                }
                return compClassesList; 
            }
            set { compClassesList = value; }
        }

        /// <summary>
        /// Collection of Property Class extensions 
        /// (i.e. EditBox:txtProperty_className) to place on server
        /// </summary>
        public List<CompBaseDef> PropClassExtensions
        {
            get 
            {
                // Created on demand in propClassExtList, independent of the component class list.
                if (propClassExtList == null)
                {
                    propClassExtList = new List<CompBaseDef>();
                }
                return propClassExtList; 
            }
            set { propClassExtList = value; }
        }

        /// <summary>
        /// Collection of ShortCut Menus to place on server
        /// </summary>
        public List<ShortCutMenuDef> ShortCutMenus
        {
            // The property is named ShortCutMenus, so its XML element name differs from the Menus
            // element of the load request.
            get 
            {
                if (menuList == null)
                {
                    menuList = new List<ShortCutMenuDef>();
                }
                return menuList; 
            }
            set { menuList = value; }
        }

        /// <summary>
        /// Collection of Filters to place on server
        /// </summary>
        public List<FilterDef> Filters
        {
            get 
            {
                // Filters follows the same create-on-read rule.
                if (filterList == null)
                {
                    filterList = new List<FilterDef>();
                }
                return filterList; 
            }
            set { filterList = value; }
        }

        /// <summary>
        /// Like the lists above, FormTemplates allocates formTemplateList on first read.
        /// </summary>
        public List<FormTemplate> FormTemplates
        {
            get
            {
                if (formTemplateList == null)
                {
                    formTemplateList = new List<FormTemplate>();
                }
                return formTemplateList;
            }
            set { formTemplateList = value; }
        }

        public List<ImageDef> Images
        {
            get
            {
                // Allocated on first read; IsEmpty checks imageList directly.
                if (imageList == null)
                {
                    imageList = new List<ImageDef>();
                }
                return imageList;
            }
            set { imageList = value; }
        }

        public List<ThemeDef> Themes
        {
            get
            {
                // themeList is created lazily and returned on every later read.
                if (themeList == null)
                {
                    themeList = new List<ThemeDef>();
                }
                return themeList;
            }
            set { themeList = value; }
        }

        /// <summary>
        /// WebAssets is backed by a field named assetList, which is the name IsEmpty checks.
        /// </summary>
        public List<WebAssetDef> WebAssets
        {
            get
            {
                if (assetList == null)
                {
                    assetList = new List<WebAssetDef>();
                }
                return assetList;
            }
            set { assetList = value; }
        }

        public List<UserControlAssemblyDef> UserControlAssemblies
        {
            get
            {
                // userControlAssemblyList is created on first read when still null.
                if (userControlAssemblyList == null)
                {
                    userControlAssemblyList = new List<UserControlAssemblyDef>();
                }
                return userControlAssemblyList;
            }
            set { userControlAssemblyList = value; }
        }

        /// <summary>
        /// Holds DeviceTypeDef definitions, whereas the load request uses integer device type ids.
        /// </summary>
        public List<DeviceTypeDef> DeviceTypes
        {
            get
            {
                if (deviceTypeList == null)
                {
                    deviceTypeList = new List<DeviceTypeDef>();
                }
                return deviceTypeList;
            }
            set { deviceTypeList = value; }
        }
        #endregion

        #region methods ----------------------------------------------

        /// <summary>
        /// Returns null instead of throwing when the XML deserializes to another type, because of
        /// the as cast.
        /// </summary>
        public static SaveGlobalObjectsRequestData FromXml(String xml)
        {
            return XmlSerializableObject.FromXml(typeof(SaveGlobalObjectsRequestData), xml) as SaveGlobalObjectsRequestData;
        }

        public static SaveGlobalObjectsRequestData FromRequestData(RequestData requestData)
        {
            // Only the payload part of the envelope is deserialized.
            return SaveGlobalObjectsRequestData.FromXml(requestData.GetPayloadXml());
        }

        #endregion

        /// <summary>
        /// Scope starts at ScopeInfo.Default and is not considered by IsEmpty.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;

        #region fields -----------------------------------------------

        /// <summary>
        /// String table name starts empty, never null, unless a caller assigns null.
        /// </summary>
        String stringTableName = String.Empty;
        /// <summary>
        /// All fourteen list fields start null; each is allocated only by its getter or assigned by
        /// its setter.
        /// </summary>
        List<StringDef> stringList;
        List<ValidatorDef> validatorList;
        List<ScriptDef> scriptList;
        List<VariableDef> variableList;
        List<CompBaseDef> compClassesList;
        List<CompBaseDef> propClassExtList;
        List<ShortCutMenuDef> menuList;
        List<FilterDef> filterList;
        List<FormTemplate> formTemplateList;
        List<ImageDef> imageList;
        List<ThemeDef> themeList;
        List<DeviceTypeDef> deviceTypeList;
        List<WebAssetDef> assetList;
        List<UserControlAssemblyDef> userControlAssemblyList;
        #endregion
    }
}
