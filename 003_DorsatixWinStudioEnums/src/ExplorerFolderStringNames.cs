using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Zero (0) impact on runtime, the purpose of this class is to hide the global strings about predefined folders in the 
    /// Global Explorer metadata
    /// </summary>
    public class ExplorerFolderStringNames
    {
        /// <summary>
        /// The ID values are plain upper case words, while the *_STRING values below are "std"
        /// prefixed names.
        /// </summary>
        public const String EXP_FOLDER_ID_MASTER                 = "MASTER";
        public const String EXP_FOLDER_ID_PUBLIC                 = "PUBLIC";
        public const String EXP_FOLDER_ID_USERS                  = "USERS";
        public const String EXP_FOLDER_ID_MYFOLDERS              = "MYFOLDERS";
        /// <summary>
        /// The "std" names can be referred to by the explorer metadata, so changing one breaks what
        /// already stores it.
        /// </summary>
        public const String EXP_MASTER_STRING                    = "stdMasterExplorer";
        public const String EXP_PUBLIC_FOLDERS_STRING            = "stdPublicFolders";
        public const String EXP_USER_FOLDERS_STRING              = "stdUserFolders";
        public const String EXP_MY_FOLDERS_STRING                = "stdMyFolders";
        public const String EXP_EXPLORER_CAPTION                 = "stdExplorerCaption";
        public const String EXP_AUTORUN_STRING                   = "stdAutoRun";
        public const String EXP_PRELOAD_STRING                   = "stdPreLoad";
    }
}
