/*
 * Numeric codes for the IDO protocol: request kinds, session-open outcomes, collection paging
 * direction, read isolation, property metadata items and save actions. Members with explicit
 * values keep their numbers if others are added or reordered; members without one take the
 * previous value plus one.
 */
namespace Dorsatix.IDO.Protocol
{
    using System.Xml.Serialization;
    using Dorsatix.Core.Common;

    /// <summary>
    /// Values run from 0 to 26 with no gaps, and each is set explicitly.
    /// </summary>
    public enum RequestType
    {
        Unknown = 0,
        OpenSession = 1,
        CloseSession = 2,
        OpenServiceSession = 3,
        Impersonate = 4,
        EndImpersonation = 5,
        GetCryptLogonKey = 6,
        GetLicenseOption = 7,
        GetLicensedModules = 8,
        GetModuleLicensingOption = 9,
        GetPropertyInfo = 10,
        LoadCollection = 11,
        UpdateCollection = 12,
        Invoke = 13,
        GetRegisteredIDONames = 14,
        GetConfigurations = 15,
        LoadForm = 16,
        GetFormHierarchy = 17,
        GetFormHierarchyDetails = 18,
        SaveForm = 19,
        LoadGlobalObjects = 20,
        SaveGlobalObjects = 21,
        LoadExplorer = 22,
        SaveExplorer = 23,
        SaveRuntimeFormChange = 24,
        Reserved = 25,
        HeartbeatPulse = 26,
    }

    /// <summary>
    /// Only Success is 0; the other fourteen values are nonzero, including the two will-expire
    /// outcomes.
    /// </summary>
    public enum OpenSessionResult
    {
        Success = 0,
        InvalidCredentials = 1,
        AccountDisabled = 2,
        AccountLocked = 3,
        PasswordExpired = 4,
        PasswordWillExpire = 5,
        SessionLimit = 6,
        ConcurrentSessionLimit = 7,
        InvalidConfiguration = 8,
        UnknownFailure = 9,
        LicenseInconsistency = 10,
        LicenseExpired = 11,
        LicenseWillExpire = 12,
        AccountInactive = 13,
        TokenAuthenticationFailed = 14
    }

    /// <summary>
    /// Stored as ushort and numbered from 1, so default(LoadCollectionType), which is 0, matches no
    /// member.
    /// </summary>
    public enum LoadCollectionType : ushort
    {
        First = 1,
        Next = 2,
        Prev = 3,
        Last = 4
    }    

    public enum ReadMode
    {
        Default = 0,				// relies on user's defined read mode
        ReadCommitted = 1,			// overrides user's defined readmode. Standard rules apply.
        ReadUncommitted = 2			// overrides user's defined readmode. 'Dirty' reads are allowed.	
    }

    /// <summary>
    /// Only Unknown is numbered explicitly, so DataType is 1 and the rest count up to DomainIDOName
    /// at 21; inserting a member shifts every value after it.
    /// </summary>
    public enum PropertyMDItem
    {
        Unknown = 0,
        DataType,
        Length,
        ReadOnly,
        Required,
        RORecord,
        Identity,
        Warning,
        DefaultValue,
        LabelStringID,
        BoolTrue,
        BoolFalse,
        InputMask,
        Justify,
        Case,
        BinaryDataFormat,
        DateFormat,
        DefaultIMECharset,
        ColumnDataType,
        DomainProperty,
        DomainListProperties,
        DomainIDOName
    }

    /// <summary>
    /// Implicit numbering gives Standard 0, Refresh 1, InvokeMethod 2 and NullAction 3.
    /// </summary>
    public enum SaveOperation
    {
        Standard = 0,
        Refresh,
        InvokeMethod,
        NullAction
    }
}
