namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Kinds of folders shown in the explorer
    /// </summary>
    public enum ExplorerFolderType : int
    {
        /// <summary>
        /// None = -1 marks no folder type.
        /// </summary>
        None = -1,
        Root = 0,
        MasterFolders = 1,
        PublicFolders = 2,
        UserFolders = 3,
        UsersMyFolder = 4,
        AllFormsFolders = 5,
        Normal = 6,
        AutoRunPreload = 7
    };

    /// <summary>
    /// Kinds of objects held in explorer folders
    /// </summary>
    public enum ExplorerObjectType : int
    {
        /// <summary>
        /// These values are not in sequence; each is fixed and must be kept as it is.
        /// </summary>
        NormalForm = 82,
        QueryForm = 81,
        AllForms = 65,
        Folder = 70,
        Workspace = 87
    };

    /// <summary>
    /// Ids of the predefined top level explorer folders
    /// </summary>
    public enum ExplorerTopLevelFolderIds : int
    {
        /// <summary>
        /// The top level folder IDs are negative, presumably so they stay apart from ordinary
        /// folder IDs.
        /// </summary>
        Master = -1,
        Public = -2,
        Users = -3,
        User = -4,
        AllForms = -5
    };
}
