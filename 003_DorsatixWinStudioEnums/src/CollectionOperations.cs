using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Collection Operations (sometimes these are only for enabling a control, though)
    /// </summary>
    [FlagsAttribute]
    public enum CollectionOperations
    {
        /// <summary>
        /// None
        /// </summary>
        None                 = 0x00000000, //         0

        /// <summary>
        /// Control can be fired to refresh the collection from the database
        /// </summary>
        Refresh              = 0x00000001, //         1

        /// <summary>
        /// Control can be fired to open a new detail form and create a new object in the collection
        /// </summary>
        New                  = 0x00000002, //         2

        /// <summary>
        /// Control can be fired to commit a new object in the collection to the database
        /// </summary>
        Add                  = 0x00000004, //         4

        /// <summary>
        /// Control can be fired to "save" changes to an object
        /// </summary>
        Save                 = 0x00000008,  //        8

        /// <summary>
        /// Control can be fired to delete an object currently in the collection
        /// </summary>
        Delete               = 0x00000010,  //       16

        /// <summary>
        /// Control can perform some kind of navigation operation (first,next,prev,last) within the collection
        /// </summary>
        Navigate             = 0x00000020,  //       32

        /// <summary>
        /// Control can be fired to copy an object in a collection to a new object
        /// </summary>
        Copy                 = 0x00000040,  //       64

        /// <summary>
        /// Control can be fired to edit a filter for the collection
        /// </summary>
        Filter               = 0x00000080,  //      128

        /// <summary>
        /// Control can be fired to edit notes "associated with the current object" in the collection
        /// </summary>
        Notes                = 0x00000100,  //      256

        /// <summary>
        /// Control can be fired to generate a graph of data from the collection
        /// </summary>
        Graph                = 0x00000200,  //      512

        /// <summary>
        /// Control can fire pre-save (e.g. check box)
        /// </summary>
        Validate             = 0x00000400,  //     1024

        /// <summary>
        /// Currently disabled
        /// </summary>
        SpreadsheetDisabled  = 0x00000800  //     2048
    }
}
