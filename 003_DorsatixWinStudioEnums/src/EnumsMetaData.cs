namespace Dorsatix.WinStudio.Enums
{
    #region Scoping enums


    /// <summary>
    /// Indicates the level at which a scoped object is defined
    /// </summary>
    public enum ScopeTypes : short
    {
        /// <summary>
        /// Indicates the system default scope (a choice of "not scoped") Used largely for metabrowser.  
        /// </summary>
        VENDOR_DEFAULT = 0,
        /// <summary>
        /// Indicates the site default scope.  Used largely for metabrowser. 
        /// </summary>
        SITE_DEFAULT,
        ///<summary>
        ///Indicates the group scope.  SCOPEID should be set to apid.
        // <remarks>The SITE_DEFAULT entry always exists so that there will be at least one entry for most operations</remarks>
        /// </summary>
        GROUP,
        ///<summary>
        /// Indicates the user scope.  SCOPEID should be set to loginid.
        /// <remarks> Use of VENDOR_DEFAULT for a given object indicates there
        /// was no "custom entry", but that there is a default record</remarks>
        ///</summary>
        USER
    };

    /// <summary>
    /// Levels of editing rights
    /// </summary>
    public enum EditLevels : int
    {
        /// <summary>
        /// A higher number means more rights, so a check such as level &gt;= SiteDev depends on
        /// this ordering.
        /// </summary>
        VendorDev = 4,
        SiteDev = 3,
        FullUser = 2,
        BasicUser = 1,
        None = 0
    };

    #endregion

    #region Additional Custom Edit Scenarios

    /// <summary>
    /// Actions a user can perform on a form
    /// </summary>
    public enum WSActions : int
        {
        /// <summary>
        /// The values are fixed from 1 to 27; the comments show the matching menu or button
        /// captions.
        /// </summary>
        NONE = 0,
        OPEN_FORM                 =  1,  // WinStudio started
        SAVE_DATA_METADATA        =  2,  // Save
        SAVE_CLOSE_FORM           =  3,  // OK
        CANCEL_CLOSE_FORM         =  4,  // Cancel
        NEW_OBJECT_COLLECTION     =  5,  // New
        DELETE_OBJECT_COLLECTION  =  6,  // Delete
        REFRESH_COLLECTION        =  7,  // Refresh
        REFRESH_CURRENT_RECORD    =  8,  // Refresh Current
        FILTER_IN_PLACE           =  9,  // Filter
        FIRST_RECORD              = 10,  // First
        PREVIOUS_RECORD           = 11,  // Previous
        NEXT_RECORD               = 12,  // Next
        LAST_RECORD               = 13,  // Last
        FIND_FOR_CURRENT_FIELD    = 14,  // Find (from component pop-up menu)
        ADD_FOR_CURRENT_FIELD     = 15,  // Add (from component pop-up menu)
        DETAILS_CURRENT_FIELD     = 16,  // Details (from component pop-up menu)
        NOTES                     = 17,  // Notes
        /// <summary>
        /// WROKFLOW is spelled this way in the name, and callers must use it as written.
        /// </summary>
        VIEW_WROKFLOW             = 18,  // View workflow
        HELP_CURRENT_FORM         = 19,  // Help (specific to form)
        HELP                      = 20,  // Help (specific to component, from component pop-up menu)
        DESIGNER                  = 21,  // Design
        REGENERATE_FORM           = 22,  // Regenerate
        UNDO_DESIGN_ACTION        = 23,  // Undo last design action
        REDO_DESIGN_ACTION        = 24,  // Redo last design action
        SPREADSHEET_COPY          = 25,  // Spreadsheet
        DOCS                      = 26,  // Doc Manager
        MORE_RECORDS              = 27   // Get More
    };

    #endregion

    #region form designer enums

    /// <summary>
    /// State of an operation with respect to consumption by a tool menu/button caption change action
    /// </summary>
    public enum UndoRedoState : int
        {
        /// <summary>
        /// Undo = 1 and Redo = 2; no zero member exists, so default(UndoRedoState) has no name.
        /// </summary>
        Undo                    = 1,
        Redo                    = 2
        };

    /// <summary>
    /// Actions of an Undo/Redo operation in the IDE
    /// </summary>
    public enum UndoRedoAction : int
        {
        /// <summary>
        /// The actions start at 0 with SetProperty.
        /// </summary>
        SetProperty             = 0,
        Resize                  = 1,
        Move                    = 2,
        Cut                     = 3,
        Paste                   = 4,
        Create                  = 5,
        Delete                  = 6,
        Format                  = 7
        };

    #endregion
}
