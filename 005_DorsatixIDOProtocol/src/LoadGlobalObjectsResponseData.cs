/*
 * Response payload for a global objects load. It holds lists of names, captions, descriptions,
 * types and device ID lists; strings, validators, scripts, variables, component classes, property
 * class extensions, menus, filters, templates, images, device types, themes, web assets and user
 * control assemblies; names of missing items; and scope and flag values. It is deserialized from
 * XML rooted at LoadGlobalObjects through FromXml or FromResponseData. No member carries an XML
 * naming attribute, so each element name is the C# member name, and renaming a member, or fixing
 * its spelling, changes the format.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;

namespace Dorsatix.IDO.Protocol
{
    [XmlRoot("LoadGlobalObjects")]
    [MGPreGenSerializerAttribute]
    public class LoadGlobalObjectsResponseData : PayloadBase
    {
        /// <summary>
        /// All list fields start null and are filled lazily by their getters. Setting one to null
        /// makes the next read create a new empty list, so the getters never return null.
        /// </summary>
        private List<string> nameList = null;
        private List<string> nameStringList = null;
        private List<string> formCaptionList = null;
        private List<string> formDescriptionList = null;
        private List<int> formTypeList = null;
        private List<List<int>> formDeviceIDsList = null;
        private List<StringDef> stringList = null;
        private List<ValidatorDef> validatorList = null;
        private List<ScriptDef> scriptList = null;
        private List<VariableDef> variableList = null;
        private List<CompBaseDef> compClassesList = null;
        private List<CompBaseDef> propClassExtList = null;
        private List<ShortCutMenuDef> menuList = null;
        private List<FilterDef> filterList = null;
        private List<FormTemplate> formTemplateList = null;
        private List<ImageDef> imageList = null;
        private List<DeviceTypeDef> deviceTypeList = null;
        private List<ThemeDef> themeList = null;
        private List<WebAssetDef> webAssetList = null;
        private List<UserControlAssemblyDef> userControlAssemblyList = null;
        private List<String> noExistStringNames = null;
        private List<String> noExistVariableNames = null;
        private List<String> noExistPropClsExtNames = null;
        /// <summary>
        /// A public field rather than a property, initialized to ScopeInfo.Default; XmlSerializer
        /// still writes and reads public fields, here as the element ScopeInfo.
        /// </summary>
        public ScopeInfo ScopeInfo = ScopeInfo.Default;
        /// <summary>
        /// StringTableName defaults to an empty string, and the three bool fields below default to
        /// false.
        /// </summary>
        string stringTableName = string.Empty;
        private bool isPost701FormsDb = false;
        private bool canExtendForm = false;
        /// <summary>
        /// The field and its property keep the spelling Runtiem, and the property name is also the
        /// XML element name.
        /// </summary>
        private bool canSaveRuntiemChanges = false;


        public LoadGlobalObjectsResponseData() 
            : base()
        {
        }

        /// <summary>
        /// Parses xml with XmlSerializableObject.FromXml for this type and casts with as, so a
        /// result of another type becomes null.
        /// </summary>
        public static LoadGlobalObjectsResponseData FromXml(string xml)
        {
            return XmlSerializableObject.FromXml(typeof(LoadGlobalObjectsResponseData), xml) as LoadGlobalObjectsResponseData;
        }

        public string StringTableName
        {
            get { return stringTableName; }
            set { stringTableName = value; }
        }

        /// <summary>
        /// Serialized as a NameList element with one string element per entry, which is the default
        /// XmlSerializer item name for strings.
        /// </summary>
        public List<String> NameList
        {
            get 
            {
                if (nameList == null)
                {
                    nameList = new List<string>();
                }

                return nameList;
            }
            set { nameList = value; }
        }

        /// <summary>
        /// NameStringList, FormCaptionList and FormDescriptionList are independent lists beside
        /// NameList; no code here checks that they share length or order.
        /// </summary>
        public List<String> NameStringList
        {
            get
            {
                if (nameStringList == null)
                {
                    nameStringList = new List<string>();
                }

                return nameStringList;
            }
            set { nameStringList = value; }
        }

        public List<String> FormCaptionList
        {
            get
            {
                if (formCaptionList == null)
                {
                    formCaptionList = new List<string>();
                }

                return formCaptionList;
            }
            set { formCaptionList = value; }
        }

        public List<String> FormDescriptionList
        {
            get
            {
                if (formDescriptionList == null)
                {
                    formDescriptionList = new List<string>();
                }

                return formDescriptionList;
            }
            set { formDescriptionList = value; }
        }

        /// <summary>
        /// Items serialize as int elements; the list holds raw integers, not an enum.
        /// </summary>
        public List<int> FormTypeList
        {
            get
            {
                if (formTypeList == null)
                {
                    formTypeList = new List<int>();
                }

                return formTypeList;
            }
            set { formTypeList = value; }
        }

        /// <summary>
        /// A list of lists. By default each inner list is written as an ArrayOfInt element inside
        /// FormDeviceIDsList.
        /// </summary>
        public List<List<int>> FormDeviceIDsList
        {
            get
            {
                if (formDeviceIDsList == null)
                {
                    formDeviceIDsList = new List<List<int>>();
                }

                return formDeviceIDsList;
            }
            set { formDeviceIDsList = value; }
        }

        /// <summary>
        /// Holds StringDef objects, while NoExistStringNames holds only names; nothing here keeps
        /// the two consistent.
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

        /// <summary>
        /// Validators, Scripts and Variables follow the same lazy pattern, so reading one on a
        /// deserialized instance whose XML lacked that element yields an empty list rather than
        /// null.
        /// </summary>
        public List<ValidatorDef> Validators
        {
            get
            {
                if (validatorList == null)
                {
                    validatorList = new List<ValidatorDef>();
                }

                return validatorList;
            }
            set { validatorList = value; }
        }

        public List<ScriptDef> Scripts
        {
            get
            {
                if (scriptList == null)
                {
                    scriptList = new List<ScriptDef>();
                }

                return scriptList;
            }
            set { scriptList = value; }
        }

        public List<VariableDef> Variables
        {
            get
            {
                if (variableList == null)
                {
                    variableList = new List<VariableDef>();
                }

                return variableList;
            }
            set { variableList = value; }
        }

        /// <summary>
        /// CompClasses and PropClassExtensions share the CompBaseDef element type and differ only
        /// in element name.
        /// </summary>
        public List<CompBaseDef> CompClasses
        {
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

        public List<CompBaseDef> PropClassExtensions
        {
            get
            {
                if (propClassExtList == null)
                {
                    propClassExtList = new List<CompBaseDef>();
                }

                return propClassExtList;
            }
            set { propClassExtList = value; }
        }

        /// <summary>
        /// Backed by the field menuList; the XML element uses the property name ShortCutMenus.
        /// </summary>
        public List<ShortCutMenuDef> ShortCutMenus
        {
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

        public List<FilterDef> Filters
        {
            get
            {
                if (filterList == null)
                {
                    filterList = new List<FilterDef>();
                }

                return filterList;
            }
            set { filterList = value; }
        }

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
                if (imageList == null)
                {
                    imageList = new List<ImageDef>();
                }

                return imageList;
            }
            set { imageList = value; }
        }

        /// <summary>
        /// Holds DeviceTypeDef objects, while FormDeviceIDsList holds integer lists; nothing here
        /// links the two.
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

        public List<ThemeDef> Themes
        {
            get
            {
                if (themeList == null)
                {
                    themeList = new List<ThemeDef>();
                }

                return themeList;
            }
            set { themeList = value; }
        }

        public List<WebAssetDef> WebAssets
        {
            get
            {
                if (webAssetList == null)
                {
                    webAssetList = new List<WebAssetDef>();
                }

                return webAssetList;
            }
            set { webAssetList = value; }
        }

        /// <summary>
        /// The property name keeps the triple s in Asssemblies, so the XML element is
        /// UserControlAsssemblies.
        /// </summary>
        public List<UserControlAssemblyDef> UserControlAsssemblies
        {
            get
            {
                if (userControlAssemblyList == null)
                {
                    userControlAssemblyList = new List<UserControlAssemblyDef>();
                }

                return userControlAssemblyList;
            }
            set { userControlAssemblyList = value; }
        }

        /// <summary>
        /// The three NoExist lists carry plain names as strings, and each is lazily created like
        /// the other lists.
        /// </summary>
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
        /// Serialized as an element named IsPost701FormsDb, with a default of false.
        /// </summary>
        public Boolean IsPost701FormsDb
        {
            get { return isPost701FormsDb; }
            set { isPost701FormsDb = value; }
        }

        /// <summary>
        /// Stays false when the payload omits it, because XmlSerializer leaves unset members at
        /// their field values.
        /// </summary>
        public bool CanExtendForm
        {
            get { return canExtendForm; }
            set { canExtendForm = value; }
        }

        public bool CanSaveRuntiemChanges
        {
            get { return canSaveRuntiemChanges; }
            set { canSaveRuntiemChanges = value; }
        }

        /// <summary>
        /// Extracts the payload with GetPayloadXml and delegates to FromXml, returning null when
        /// the cast there fails.
        /// </summary>
        public static LoadGlobalObjectsResponseData FromResponseData(ResponseData responseData)
        {
            return FromXml(responseData.GetPayloadXml());
        }
    }
}
