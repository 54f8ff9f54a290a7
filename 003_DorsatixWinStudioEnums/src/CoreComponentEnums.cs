using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Component Types (match the OLE enums for largely historical reasons)
    /// </summary>
    public enum ComponentTypes
        {
        /// <summary>
        /// Pointer and None share -1, so Enum.ToString and switch labels cannot tell them apart.
        /// </summary>
        Pointer                   = -1,
        None                      = -1,
        /// <summary>
        /// The numbers are stored and exchanged, so existing members must keep their values.
        /// </summary>
        Static                    =  0,
        Edit                      =  1,
        Combobox                  =  2,
        DropList                  =  3,
        List                      =  4,
        Checkbox                  =  5,
        Groupbox                  =  6,
        RadioButton               =  7,
        Button                    =  8,
        DefButton                 =  9,
        MenuItem                  = 10,
        ToolbarButton             = 11,
        Notebook                  = 12,
        NotebookTab               = 13,
        Grid                      = 14,
        GridColumn                = 15,
        Graph                     = 16,
        GraphSeries               = 17,
        MultilineEdit             = 18,
        Tree                      = 19,
        TreeBranch                = 20,
        TreeLeaf                  = 21,
        Slider                    = 22,
        SpinButton                = 23,
        FormPage                  = 24,
        ActivexControl            = 25,
        DateCombo                 = 26,
        /// <summary>
        /// Values 28 to 37 are unused, and the web types begin at 38.
        /// </summary>
        EnhancedCombo             = 27,
        // Web Types (don't break the native runtime support!)
        HyperlinkButton           = 38,
        /// <summary>
        /// The web types keep numbers above the native range, so new web types should do the same.
        /// </summary>
        Browser                   = 39,
        CancelButton              = 40,
        Diagram                   = 41,
        VerticalGrid              = 42,
        VerticalGridElement       = 43
        }

    /// <summary>
    /// Component Visual Flags (part of the "base" properties in the EEONFC) 
    /// </summary>
    [FlagsAttribute]
    public enum ComponentFlags
    {
        NONE                      = 0,
        /// <summary>
        /// Most bits are reused by several component kinds, so what a bit means depends on the
        /// component type; a test such as (flags &amp; EDIT_PASSWORD) is true for any flag that
        /// shares 4.
        /// </summary>
        SPLITTER_PANE_1           = 0x0000001,	//   1, Component can access 2 form panes (default form has splitter)

        STATIC_RIGHT_JUST         = 0x0000002,	//   2, right justified text
        /// <summary>
        /// These all equal 2, so Enum.ToString shows only one of these names for the bit.
        /// </summary>
        VALUE_IS_LIST_INDEX       = 0x0000002,	//   2, Bound value is index into list (combo, etc).
        ACTIVEX_WANT_RIGHT_CLICK  = 0x0000002,	//   2, Component requests right click
        NO_SCROLL_NOTEBOOK        = 0x0000002,	//   2, Notebook should not use ActiveX to auto scroll
        GRID_NO_SCROLL            = 0x0000002,	//   2, Grid doesn't need scrollbars
        TOOLBAR_WEB_TITLEBAR      = 0x0000002,	//   2, Forms only, render as a web titlebar/banner.
        GROUPBOX_COLOR_HEADER     = 0x0000002,  //   2, GroupBox header area rendered as banner

        STATIC_CENTER_JUST        = 0x0000004,	//   4, center justified text
        EDIT_PASSWORD             = 0x0000004,	//   4, Edit component password
        LIST_SORT                 = 0x0000004,	//   4, Sort List Component
        GRID_ROWHEADER_HIDDEN     = 0x0000004,	//   4, Hide grid row headers
        /// <summary>
        /// GRID_COL_CHECKBOX and GROUP are both 8.
        /// </summary>
        GRID_COL_CHECKBOX         = 0x0000008,	//   8, Column is checkbox attribute

        GROUP                     = 0x0000008,  //   8, Static, Groupbox, NotebookTab "begin" marker

        /// <summary>
        /// These all equal 16, and which name applies depends on the component type.
        /// </summary>
        DEFAULT_ON_COPY           = 0x0000010,    //  16,  Default the value of the component when a "copy" operation is performed
        STATIC_NO_COLON           = 0x0000010,    //  16, Static Component Text, when bound, does not display colon
        LIST_MULTISELECT          = 0x0000010,    //  16, Lists use multiple selection when set.

        VALIDATE_IMMEDIATELY      = 0x0000020,	//  32, Validate value immediately when field looses focus
        /// <summary>
        /// These all equal 64.
        /// </summary>
        GRID_COL_FROZEN           = 0x0000040,	//  64, Don't let user drag column from frozen cols into scrollable
        STATIC_FRAME              = 0x0000040,	//  64, Static component has framed border
        SELF_CONTAINED_CAPTION    = 0x0000040,  //  64, GroupBox has its own caption and visual container
        /// <summary>
        /// GLUE_LEFT and GLUE_TOP are at the top bits below, apart from GLUE_RIGHT and GLUE_BOTTOM.
        /// </summary>
        GLUE_RIGHT                = 0x0000080,	// 128
        GLUE_BOTTOM               = 0x0000100,	// 256

        REQUIRED                  = 0x0000200,	// 512,  Must have value

        NO_CLEAR_ON_NEW           = 0x0000400,    // 1024,  On New, Do not clear of its contentes

        UPPERCASE                 = 0x0000800,	// 2048,  Convert typed entry to uppercase


        NO_FILTER_IN_PLACE        = 0x0001000,	// 4096,  Exclude this component's value from the in-place filter
        READ_ONLY_FOR_EXISTING    = 0x0002000,	// 8192,  This component is view only on an existing object
        READ_ONLY_FOR_NEW         = 0x0004000,	// 16384,  This component is view only on new object
        ENABLE_ON_NON_MOD_OBJ     = 0x0008000,	// 32768,  Enable this field even when not in a modification state
        ENABLE_ON_REQ_DATA_ENTERED = 0x0010000,	// 65536,  Enable this component only after its validations have been performed
        /// <summary>
        /// TBD holds bit 0x20000, so a new flag placed here would clash with anything already set
        /// by it.
        /// </summary>
        TBD                       = 0x0020000,	// 131072

        /// <summary>
        /// These all equal 0x40000, and their meaning depends on the component type.
        /// </summary>
        EDITCOMP_RIGHT_JUSTIFY    = 0x0040000,	// 262144,  Edit Validity = The datatype is numeric
        STATIC_RECT               = 0x0040000,	// 262144,  Static Frame = rendered as a rectangle
        HTML_BLEND                = 0x0040000,	// 262144,  Static = Actively decode

        NO_TAB_STOP               = 0x0080000,	// 524288,  Keyboard won't navigate to this control

        COMBO_AUTO_COMPLETE       = 0x0100000,	// 1048576,  Edit Comp = Enable Auto Complete Behaviour, note must be set before creating component, not in design
        VAL_ERR_STATUS_LINE       = 0x0200000,	// 2097152,  Display all messages on status line.
        GRID_DATE_COMBO           = 0x0400000,	// 4194304,  Column is datetimepicker type
        READ_ONLY_FOR_DELETED     = 0x0800000,	// 8388608,  This component is read only on a Deleted object

        /// <summary>
        /// MOVE_LOCKED and GRIDCOL_HYPERLINK are both 0x1000000.
        /// </summary>
        MOVE_LOCKED               = 0x1000000,	// 16777216,  Component is custom placed, cannot be moved through 'Adjust Grid'

        GRIDCOL_HYPERLINK         = 0x1000000,  // 16777216, web column interprets column value as a URL (http)

        SIZE_LOCKED               = 0x2000000,	// 33554432,  Component is custom sized, cannot be resized through 'Adjust Grid'

        NO_INTERPRET_CONTENTS     = 0x4000000,	// 67108864,  Component's Contents to be interpreted are preserved
        INTERPRET_BOUND_CONTENTS  = 0x8000000,	// 134217728, Component's Bound Contents be interpreted by UCS

        /// <summary>
        /// 0x10000000 and 0x20000000 are the highest bits used; 0x40000000 is still free below the
        /// sign bit.
        /// </summary>
        GLUE_LEFT                 = 0x10000000,	// 268435456
        GLUE_TOP                  = 0x20000000,	// 536870912      
    };

    /// <summary>
    /// Flags on Components in "base" section of EEONFC
    /// </summary>
    [FlagsAttribute]
    public enum ComponentBaseFlags
    {
        /// <summary>
        /// None
        /// </summary>
        NONE                 = 0,

        /// <summary>
        /// READ_ONLY is on for certain components (static) that have no interactive value.
        /// </summary>
        READ_ONLY            = 0x0000001,  
    };

    /// <summary>
    /// Component Binding Types
    /// </summary>
    public enum ComponentBindings
        {
        /// <summary>
        /// The order and values are persisted binding kinds; add new ones only at the end.
        /// </summary>
        NONE                      = 0,
        STANDARD_OBJECT           = 1,
        OTHER_OBJECT              = 2,
        FORM_COLLECTION           = 3,
        SUB_COLLECTION            = 4,
        OBJECT_ERROR              = 5,
        VARIABLE                  = 6,
        FILTER                    = 7,
        SECONDARY_COLLECTION      = 8,      
        COLLECTION_ID             = 9,
        GRAPH                     = 10,
        /// <summary>
        /// Values 11 to 15 are graph control bindings.
        /// </summary>
        GRAPH_XLIMIT              = 11,
        GRAPH_NEXT                = 12,
        GRAPH_PREVIOUS            = 13,
        GRAPH_REDRAW              = 14,
        GRAPH_PROPERTIES          = 15,
        TREE                      = 16,
        DIAGRAM                   = 17
        };

    /// <summary>
    /// The values are not in declaration order; each number is fixed and must be kept as it is.
    /// </summary>
    public enum WSImeMode : int
        {
        /// <summary>
        /// These numbers match System.Windows.Forms.ImeMode, so a cast between the two keeps the
        /// meaning.
        /// </summary>
        Disable = 4,
        Katakana = 6,
        On = 2, 
        Off = 3, 
        Hiragana = 5, 
        HangulFull = 10, 
        Close = 12, 
        OnHalf = 13, 
        AlphaFull = 8, 
        Alpha = 9, 
        Hangul = 11, 
        KatakanaHalf = 7,
        /// <summary>
        /// The default input mode is used. The default mode is to inherit the mode of the parent control. 
        /// If there is no parent control, the default for the IME mode is on.
        /// </summary>
        Inherit = 0,
        //
        // Summary:
        //     No control over the input mode is allowed so the Win32 API is not called.
        //     The IME state is unaffected.
        NoControl = 1,
    }
}
