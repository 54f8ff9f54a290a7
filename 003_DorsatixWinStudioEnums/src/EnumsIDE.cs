/*
 * Numbers the IDE's kinds of configurable global objects, their edit state, the modifier-key
 * combinations and the menu commands, as plain enums with no logic. GlobalObjectType and
 * GlobalObjectState are stored as short, while KeyStroke and MenuIDs are stored as int. Each value
 * is a distinct code to compare for equality, not a set of bits to combine.
 */
using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// The various types of "global objects" that are IDE configurable in Webstudio
    /// Used by the designer and other infrastructure.
    /// </summary>
    public enum GlobalObjectType : short
    {
        /// <summary>
        /// None is -1, so default(GlobalObjectType), the value of an unset field, is Variable (0),
        /// not None. Set None explicitly where no type is meant.
        /// </summary>
        None = -1,
        Variable = 0,
        /// <summary>
        /// From here on the values are implicit, each one more than the last: Validator is 1,
        /// String 2, Script 3, and so on up to FormTemplate at 9. Inserting or reordering a member
        /// changes the number of every member after it.
        /// </summary>
        Validator,
        String,
        Script,
        ComponentClass,
        PropertyClassExtension,
        ShortCutMenu,
        Filter,
        Form,
        FormTemplate
    };

    /// <summary>
    /// State of a Webstudio-IDE global object
    /// </summary>
    public enum GlobalObjectState : short
    {
        /// <summary>
        /// Unlike GlobalObjectType, None is 0 here, so an unset GlobalObjectState field reads as
        /// None.
        /// </summary>
        None = 0,
        New = 1,
        Modified = 2,
        Deleted = 3
    };

    /// <summary>
    /// Modifier keys held down with a keystroke
    /// </summary>
    public enum KeyStroke : int
    {
        NONE = 0,
        CONTROL = 1,
        SHIFT = 2,
        /// <summary>
        /// Both modifiers together have their own code, 4. CONTROL | SHIFT gives 3, which names no
        /// member, so compare for equality instead of testing bits.
        /// </summary>
        CONTROL_SHIFT = 4
    };

    /// <summary>
    /// Menu command identifiers
    /// </summary>
    public enum MenuIDs : int
    {
        /// <summary>
        /// Every ID is written out, and they run without gaps from 0 to 97, so a new command takes
        /// the next free number, 98, rather than a slot in the middle. NONE is also the value an
        /// unset MenuIDs field holds.
        /// </summary>
        NONE                             =  0,
        ID_EDIT_CUT                      =  1,
        ID_EDIT_COPY                     =  2,
        ID_EDIT_PASTE                    =  3,
        ID_EDIT_PASTE_ROWS               =  4,
        ID_CONTROL_EDIT_SELECTED         =  5,
        ID_CONTROL_EDIT                  =  6,
        ID_CONTROL_DELETE_SELECTED       =  7,
        ID_CONTROL_DELETE                =  8,
        ID_CONTROL_ALIGN_LEFT            =  9,
        ID_CONTROL_ALIGN_RIGHT           = 10,
        ID_CONTROL_ALIGN_TOP             = 11,
        ID_CONTROL_ALIGN_BOTTOM          = 12,
        ID_CONTROL_SAME_WIDTH            = 13,
        ID_CONTROL_SAME_HEIGHT           = 14,
        ID_CONTROL_SPACE_HORIZONTALLY    = 15,
        ID_CONTROL_SPACE_VERTICALLY      = 16,
        ID_CONTROL_ARRANGE_COLUMN        = 17,
        ID_CONTROL_ARRANGE_ROW           = 18,
        ID_CONTROL_ADJUST_GRID           = 19,
        ID_COMPONENT_TAB_ORDER           = 20,
        ID_COMPONENT_TAB_ORDER_AT        = 21,
        ID_ADJUST_GRID_TO_FIT            = 22,
        ID_EDIT_FORM                     = 23,
        ID_EDIT_REVERT_CUSTOMIZATIONS    = 24,
        ID_FILE_REGENERATE               = 25,
        ID_WIZ_CREATE_METAMETA_FROM      = 26,
        ID_EDIT_FORM_PROPERTIES          = 27,
        ID_CONTROL_NEW_ACTIVEX_CONTROL   = 28,
        ID_CONTROL_NEW_BROWSER_CONTROL   = 29,
        ID_CONTROL_NEW_BUTTON            = 30,
        ID_CONTROL_NEW_CHECK_BOX         = 31,
        ID_CONTROL_NEW_COMBO             = 32,
        ID_CONTROL_NEW_DATE_COMBO        = 33,
        ID_CONTROL_NEW_DEF_BUTTON        = 34,
        ID_CONTROL_NEW_DROPLIST          = 35,
        ID_CONTROL_NEW_EDIT              = 36,
        ID_CONTROL_NEW_ENHANCED_COMBO    = 37,
        ID_CONTROL_NEW_FORM_PAGE         = 38,
        ID_CONTROL_NEW_GRAPH             = 39,
        ID_CONTROL_NEW_GRID              = 40,
        ID_CONTROL_NEW_GRID_COLUMN       = 41,
        ID_CONTROL_NEW_GROUP_BOX         = 42,
        ID_CONTROL_NEW_HYPERLINK_BUTTON  = 43,
        ID_CONTROL_NEW_LIST_BOX          = 44,
        ID_CONTROL_NEW_MULTILINE_EDIT    = 45,
        ID_CONTROL_NEW_NOTEBOOK          = 46,
        ID_CONTROL_NEW_NOTEBOOK_TAB      = 47,
        ID_CONTROL_NEW_MENU_ITEM         = 48,
        ID_CONTROL_NEW                   = 49,
        ID_CONTROL_NEW_RADIO             = 50,
        ID_CONTROL_NEW_STATIC            = 51,
        ID_CONTROL_NEW_TREE              = 52,
        ID_CONTROL_NEW_TOOLBAR_BUTTON    = 53,
        ID_CONTROL_NEW_RESET             = 54,
        ID_SET_CUR_FORM_PAGE             = 55,
        ID_HANDLERS_EDIT                 = 56,
        ID_COMPONENTS_EDIT               = 57,
        ID_VARIABLE_EDIT                 = 58,
        ID_SHORT_CUT_MENU_EDIT           = 59,
        ID_STRING_EDIT                   = 60,
        ID_VALIDATOR_EDIT                = 61,
        ID_SCRIPT_EDIT                   = 62,
        ID_COMPONENT_CLASS_EDIT          = 63,
        ID_PROPERTY_CLASS_EXTENSION_EDIT = 64,
        ID_FILTER_EDIT                   = 65,
        ID_FILTER_EDIT_CURRENT           = 66,
        ID_TOOLS_SHOW_IDE                = 67,
        ID_OBJECT_REFRESH                = 68,
        ID_OBJECT_REFRESH_CURRENT        = 69,
        ID_OBJECT_FILTER                 = 70,
        ID_FILTER_IN_PLACE               = 71,
        ID_FILTER_IN_PLACE_OK            = 72,
        ID_FILTER_IN_PLACE_CANCEL        = 73,
        ID_FILTER_IN_PLACE_CLEAR         = 74,
        ID_FILTER_IN_PLACE_TOGGLE        = 75,
        ID_FILTER_APPLY                  = 76,
        ID_FILTER_OPEN                   = 77,
        ID_FILTER_SAVE                   = 78,
        ID_FILTER_DELETE                 = 79,
        /// <summary>
        /// Navigation IDs run next, prev, first, last (80 to 83). WSActions orders them first,
        /// previous, next, last (10 to 13), so the two enums cannot be converted into each other by
        /// a fixed offset.
        /// </summary>
        ID_OBJECT_NEXT                   = 80,
        ID_OBJECT_PREV                   = 81,
        ID_OBJECT_FIRST                  = 82,
        ID_OBJECT_LAST                   = 83,
        ID_OBJECT_GET_MORE_ROWS          = 84,
        ID_OBJECT_NEW                    = 85,
        ID_OBJECT_COPY                   = 86,
        ID_OBJECT_SAVE                   = 87,
        ID_OBJECT_SAVE_CURRENT           = 88,
        ID_OBJECT_DELETE                 = 89,
        ID_FORM_DO_VALIDATIONS           = 90,
        ID_OBJECT_NOTES                  = 91,
        ID_CURRENT_OBJECT_NOTES          = 92,
        ID_OBJECT_GRAPH                  = 93,
        ID_OBJECT_SPREADSHEET            = 94,
        ID_CURRENT_OBJECT_DOCS           = 95,
        ID_OBJECT_VIEW_WORKFLOW          = 96,
        ID_FORM_HELP                     = 97
    };
}
