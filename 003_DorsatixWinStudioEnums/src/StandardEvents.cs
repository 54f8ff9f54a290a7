/*
 * Holds the names of the standard form, object, component, query-form, filter, graph and inbox
 * events as string constants, in a class that cannot be instantiated. Most actions come as a pair:
 * the event name and the same name with "Completed" appended. Every value starts with "Std".
 * Because they are const, the strings are copied into each assembly that uses them when it is
 * compiled, so a changed value takes effect there only after that assembly is rebuilt.
 */
namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Container class for handling string prefixes for standard events.
    /// Also useful for looking up if a method name is an event handler...
    /// </summary>
    public class StandardEvents
    {
        #region standard static events
        /// <summary>
        /// "StdFormRefresh" is also the start of "StdFormRefreshCurrent" and of both Completed
        /// names. A prefix test on this value matches all four, so only an exact comparison tells
        /// these events apart.
        /// </summary>
        public const string FORM_REFRESH                  = "StdFormRefresh";
        public const string FORM_NEW                      = "StdFormNew";
        public const string FORM_COPY                     = "StdFormCopy";
        public const string FORM_SAVE                     = "StdFormSave";
        public const string FORM_SAVE_CURRENT             = "StdFormSaveCurrent";
        /// <summary>
        /// "StdFormFilter" likewise begins every FILTER_IN_PLACE_* value, for example
        /// "StdFormFilterInPlaceBegin", so a prefix match on it also catches the filter-in-place
        /// events.
        /// </summary>
        public const string FORM_FILTER                   = "StdFormFilter";
        public const string FORM_DELETE                   = "StdFormDelete";
        public const string FORM_FIRST                    = "StdFormFirst";
        public const string FORM_LAST                     = "StdFormLast";
        public const string FORM_NEXT                     = "StdFormNext";
        public const string FORM_PREVIOUS                 = "StdFormPrevious";
        public const string FORM_REFRESH_CURRENT          = "StdFormRefreshCurrent";
        public const string FORM_GET_MORE_ROWS            = "StdFormGetMoreRows";
        public const string FORM_NOTES                    = "StdFormNotes";
        /// <summary>
        /// The Completed names for the notes and docs events sit beside their events here, not in
        /// the Completed block below.
        /// </summary>
        public const string FORM_NOTES_COMPLETED          = "StdFormNotesCompleted";
        public const string FORM_CURRENT_NOTES            = "StdFormCurrentNotes";
        public const string FORM_CURRENT_NOTES_COMPLETED  = "StdFormCurrentNotesCompleted";
        public const string FORM_CURRENT_DOCS             = "StdFormCurrentDocs";
        public const string FORM_CURRENT_DOCS_COMPLETED   = "StdFormCurrentDocsCompleted";
        public const string FORM_LINK_UPDATE              = "StdFormLinkUpdate";
        public const string FORM_COL_FIND                 = "StdFormColFind";
        public const string FORM_COL_REPLACE              = "StdFormColReplace";
        public const string FORM_COL_SORT                 = "StdFormColSort";
        public const string FORM_GRAPH                    = "StdFormGraph";
        public const string FORM_SPREADSHEET_COPY         = "StdFormSpreadsheetCopy";
        public const string FORM_VIEW_WORKFLOW            = "StdFormViewWorkflow";

        /// <summary>
        /// Each of these is its event's value with "Completed" appended; for example, FORM_SAVE's
        /// "StdFormSave" becomes "StdFormSaveCompleted". FORM_REFRESH_CURRENT and
        /// FORM_GET_MORE_ROWS pair the same way.
        /// </summary>
        public const string FORM_REFRESH_COMPLETED          = "StdFormRefreshCompleted";
        public const string FORM_NEW_COMPLETED              = "StdFormNewCompleted";
        public const string FORM_COPY_COMPLETED             = "StdFormCopyCompleted";
        public const string FORM_SAVE_COMPLETED             = "StdFormSaveCompleted";
        public const string FORM_SAVE_CURRENT_COMPLETED     = "StdFormSaveCurrentCompleted";
        public const string FORM_FILTER_COMPLETED           = "StdFormFilterCompleted";
        public const string FORM_DELETE_COMPLETED           = "StdFormDeleteCompleted";
        public const string FORM_FIRST_COMPLETED            = "StdFormFirstCompleted";
        public const string FORM_LAST_COMPLETED             = "StdFormLastCompleted";
        public const string FORM_NEXT_COMPLETED             = "StdFormNextCompleted";
        public const string FORM_PREVIOUS_COMPLETED         = "StdFormPreviousCompleted";
        public const string FORM_REFRESH_CURRENT_COMPLETED  = "StdFormRefreshCurrentCompleted";
        public const string FORM_GET_MORE_ROWS_COMPLETED    = "StdFormGetMoreRowsCompleted";
        public const string FORM_LINK_UPDATE_COMPLETED      = "StdFormLinkUpdateCompleted";
        public const string FORM_COL_FIND_COMPLETED         = "StdFormColFindCompleted";
        public const string FORM_COL_REPLACE_COMPLETED      = "StdFormColReplaceCompleted";
        public const string FORM_COL_SORT_COMPLETED         = "StdFormColSortCompleted";
        public const string FORM_GRAPH_COMPLETED            = "StdFormGraphCompleted";
        public const string FORM_SPREADSHEET_COPY_COMPLETED = "StdFormSpreadsheetCopyCompleted";
        public const string FORM_VIEW_WORKFLOW_COMPLETED    = "StdFormViewWorkflowCompleted";
        
        /// <summary>
        /// Indicates the first item on a wizard is ready for a web/smart client.
        /// </summary>
        public const string FORM_MODAL_CHILD_FORM_READY = "StdFormModalChildFormReady";

        // "standard" Collection Level objects refresh etc
        public const string OBJ_REFRESH                  = "StdObjectRefresh";
        /// <summary>
        /// Object-level values use "StdObject" where the form-level ones use "StdForm", so FORM_NEW
        /// and OBJ_NEW differ only in that word.
        /// </summary>
        public const string OBJ_NEW                      = "StdObjectNew";
        public const string OBJ_COPY                     = "StdObjectCopy";
        public const string OBJ_SAVE                     = "StdObjectSave";
        public const string OBJ_SAVE_CURRENT             = "StdObjectSaveCurrent";
        /// <summary>
        /// "StdObjectDelete" is a prefix of the DeleteNew and DeleteExisting values below, so only
        /// exact matching separates the general delete from the two specific ones.
        /// </summary>
        public const string OBJ_DELETE                   = "StdObjectDelete";
        public const string OBJ_DELETE_NEW               = "StdObjectDeleteNew";
        public const string OBJ_DELETE_EXISTING          = "StdObjectDeleteExisting";
        public const string OBJ_FIRST                    = "StdObjectFirst";
        public const string OBJ_LAST                     = "StdObjectLast";
        public const string OBJ_NEXT                     = "StdObjectNext";
        public const string OBJ_PREVIOUS                 = "StdObjectPrevious";
        public const string OBJ_REFRESH_CURRENT          = "StdObjectRefreshCurrent";
        /// <summary>
        /// OBJ_SELECT_CURRENT has no form-level counterpart among the constants above.
        /// </summary>
        public const string OBJ_SELECT_CURRENT           = "StdObjectSelectCurrent";
        public const string OBJ_GET_MORE_ROWS            = "StdObjectGetMoreRows";
        
        public const string OBJ_REFRESH_COMPLETED         = "StdObjectRefreshCompleted";
        public const string OBJ_NEW_COMPLETED             = "StdObjectNewCompleted";
        public const string OBJ_COPY_COMPLETED            = "StdObjectCopyCompleted";
        public const string OBJ_SAVE_COMPLETED            = "StdObjectSaveCompleted";
        public const string OBJ_SAVE_CURRENT_COMPLETED    = "StdObjectSaveCurrentCompleted";
        public const string OBJ_DELETE_COMPLETED          = "StdObjectDeleteCompleted";
        public const string OBJ_DELETE_NEW_COMPLETED      = "StdObjectDeleteNewCompleted";
        public const string OBJ_DELETE_EXISTING_COMPLETED = "StdObjectDeleteExistingCompleted";
        public const string OBJ_FIRST_COMPLETED           = "StdObjectFirstCompleted";
        public const string OBJ_LAST_COMPLETED            = "StdObjectLastCompleted";
        public const string OBJ_NEXT_COMPLETED            = "StdObjectNextCompleted";
        public const string OBJ_PREVIOUS_COMPLETED        = "StdObjectPreviousCompleted";
        public const string OBJ_REFRESH_CURRENT_COMPLETED = "StdObjectRefreshCurrentCompleted";
        public const string OBJ_SELECT_CURRENT_COMPLETED  = "StdObjectSelectCurrentCompleted";
        public const string OBJ_GET_MORE_ROWS_COMPLETED   = "StdObjectGetMoreRowsCompleted";

        /// <summary>
        /// "StdFormPagePop" begins with "StdForm", so a "StdForm" prefix test counts this form-page
        /// event among the form events.
        /// </summary>
        public const string FORMPAGE_POP                 = "StdFormPagePop";

        public const string FORM_PREDISPLAY              = "StdFormPredisplay";
        public const string FORM_CALLED_FORM_RETURNED    = "StdFormCalledFormReturned";
        public const string FORM_CLOSE                   = "StdFormClose";
        /// <summary>
        /// Some values shorten words from their constant's name. FORM_CURRENT_CACHE_CHANGING is
        /// "StdFormCurCacheChanging" and FORM_LOAD_BOUND_COMPONENT_VALUES is
        /// "StdFormLoadBoundValues", so the string cannot be rebuilt from the name.
        /// </summary>
        public const string FORM_CURRENT_CACHE_CHANGING  = "StdFormCurCacheChanging";
        public const string FORM_CURRENT_CACHE_CHANGED   = "StdFormCurCacheChanged";
        public const string FORM_INIT_COMPLETED          = "StdFormInitCompleted";
        public const string FORM_TIMER_TICK              = "StdFormTimerTick";
        public const string FORM_LOAD_BOUND_COMPONENT_VALUES = "StdFormLoadBoundValues";
        public const string FORM_LOAD_DERIVED_COMPONENT_VALUES = "StdFormLoadDerivedValues";
        public const string FORM_GET_BOUND_COMPONENT_VALUES = "StdFormGetBoundValues";
        public const string FORM_PUT_BOUND_COMPONENT_VALUES = "StdFormPutBoundValues";
        public const string FORM_PERFORM_VALIDATIONS = "StdFormPerformValidations";
        /// <summary>
        /// FORM_EXIT_OK, FORM_EXIT_CANCEL and FORM_CLOSE are three separate values, so a match on
        /// one does not catch the others.
        /// </summary>
        public const string FORM_EXIT_OK                 = "StdFormExitOk";
        public const string FORM_EXIT_CANCEL             = "StdFormExitCancel";
        public const string FORM_HELP                    = "StdFormHelp";
        public const string FORM_COMPONENT_HELP          = "StdFormComponentHelp";
        /// <summary>
        /// This Completed name pairs with FORM_PERFORM_VALIDATIONS, yet it is not that value plus
        /// "Completed", because the word Perform is dropped.
        /// </summary>
        public const string FORM_VALIDATIONS_COMPLETED    = "StdFormValidationsCompleted";

        /// <summary>
        /// Events on the current component use the "StdCurComp" prefix. CUR_COMPONENT_GRIDCOL_MAINT
        /// maps to "StdCurCompEditGridColumns", another value whose wording differs from its name.
        /// </summary>
        public const string CUR_COMPONENT_FIND                     = "StdCurCompFind";
        public const string CUR_COMPONENT_DETAILS                  = "StdCurCompDetails";
        public const string CUR_COMPONENT_ADD                      = "StdCurCompAdd";
        public const string CUR_COMPONENT_GRAPH_PROPERTIES         = "StdCurCompGraphProperties";
        public const string CUR_COMPONENT_GRIDCOL_MAINT            = "StdCurCompEditGridColumns";
        public const string CUR_COMPONENT_CLIPBOARD_COPY           = "StdCurCompClipboardCopy";
        public const string CUR_COMPONENT_CLIPBOARD_PASTE          = "StdCurCompClipboardPaste";
        public const string CUR_COMPONENT_CLIPBOARD_CUT            = "StdCurCompClipboardCut";
        public const string CUR_COMPONENT_CLIPBOARD_PASTE_APPEND   = "StdCurCompClipboardPasteAppend";
        public const string CUR_COMPONENT_CLIPBOARD_PASTE_OVERWRITE = "StdCurCompClipboardPasteOverwrite";

        // query Form events
        public const string QUERY_FORM_INITIALIZE                  = "StdQueryFormInitialize";
        public const string QUERY_FORM_ADD_ADDITIONAL              = "StdQueryFormAddAdditional";
        public const string QUERY_FORM_REMOVE_ADDITIONAL           = "StdQueryFormRemoveAdditional";
        public const string QUERY_FORM_CLEAR                       = "StdQueryFormClear";
        public const string QUERY_FORM_SELECT_ADDITIONAL_PROPERTY  = "StdQueryFormSelectAdditionalProperty";

        public const string FILTER_IN_PLACE_BEGIN        = "StdFormFilterInPlaceBegin";
        /// <summary>
        /// The name says OK but the value says Execute. Its Completed partner follows the value:
        /// "StdFormFilterInPlaceExecuteCompleted".
        /// </summary>
        public const string FILTER_IN_PLACE_OK           = "StdFormFilterInPlaceExecute";
        public const string FILTER_IN_PLACE_CANCEL       = "StdFormFilterInPlaceCancel";
        /// <summary>
        /// Toggle is the only filter-in-place event without a Completed name below.
        /// </summary>
        public const string FILTER_IN_PLACE_TOGGLE       = "StdFormFilterInPlaceToggle";
        
        public const string FILTER_IN_PLACE_BEGIN_COMPLETED     = "StdFormFilterInPlaceBeginCompleted";
        public const string FILTER_IN_PLACE_OK_COMPLETED        = "StdFormFilterInPlaceExecuteCompleted";
        public const string FILTER_IN_PLACE_CANCEL_COMPLETED    = "StdFormFilterInPlaceCancelCompleted";

        /// <summary>
        /// Graph element events start with "StdGraph" instead of "StdForm", so a "StdForm" prefix
        /// test does not include them.
        /// </summary>
        public const string GRAPH_ELEMENT_CLICKED = "StdGraphElementClicked";
        public const string GRAPH_ELEMENT_CLICKED_COMPLETED = "StdGraphElementClickedCompleted";

        /// <summary>
        /// "StdLastIMEValueUpdated" starts with neither "StdForm" nor "StdObject" and has no
        /// Completed partner.
        /// </summary>
        public const string LAST_IME_VALUE_UPDATED = "StdLastIMEValueUpdated";

        // inbox events
        public const string INBOX_PAYLOAD_INIT_COMPLETED = "StdInboxPayloadInitCompleted";
        /// <summary>
        /// The two app-launch values start with "StdApp", not "StdInbox" like the init event above,
        /// so a prefix test for "StdInbox" finds only INBOX_PAYLOAD_INIT_COMPLETED.
        /// </summary>
        public const string APP_LAUNCH_INBOX             = "StdAppLaunchInbox";
        public const string APP_LAUNCH_TASKS             = "StdAppLaunchTasks";

        public const string WEB_CONTAINER_MESSAGE_RECEIVED = "StdWebContainerMessageReceived";
        #endregion

        /// <summary>
        /// This private constructor is the only one, so the class cannot be created. Every member
        /// is const and is read through the class name, as in StandardEvents.FORM_SAVE.
        /// </summary>
        private StandardEvents() {}
    }
}
