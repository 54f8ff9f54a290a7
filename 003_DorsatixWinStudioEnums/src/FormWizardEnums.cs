using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Determines the type of container (if any) to place wizard-generated components in
    /// </summary>
    public enum FormWizardContainerType
    {
        /// <summary>
        /// No container
        /// </summary>
        DEFAULT = 0,

        /// <summary>
        /// Notebook control container
        /// </summary>
        NOTEBOOK = 1,

        /// <summary>
        /// Form Page
        /// </summary>
        FORM_PAGE = 2
    };


    /// <summary>
    /// Flags determining special "wizard-relevant" properties
    /// </summary>
    [FlagsAttribute]
    public enum FormWizardPropertyFlags
    {
        NONE                       = 0x00000000, //       0

        // for containers specifies where components and containers 
        // should be placed upon creation
        QUERY_CRITERIA_PRIMARY     = 0x00000001, //       1
        /// <summary>
        /// Containers may combine these bits.
        /// </summary>
        QUERY_CRITERIA_ADDITIONAL  = 0x00000002, //       2
        QUERY_RESULTS              = 0x00000004,  //     4

        // for grid components
        /// <summary>
        /// DETAIL_GRID and QUERY_CRITERIA_PRIMARY are both 1; the flag is read by the kind of
        /// component.
        /// </summary>
        DETAIL_GRID                = 0x00000001, //       1
    };

    /// <summary>
    /// The values jump from 3 to 7, so the numbers are not contiguous.
    /// </summary>
    public enum FormWizardCompClass
    {
        NONE = 0,
        EDIT = 1,
        CHECKBOX = 2,
        DATECOMBO = 3,
        GRID = 7,
    };
}
