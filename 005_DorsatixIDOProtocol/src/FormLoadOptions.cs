/*
 * Form-load bit flags: AllDependencies, 3, equals Captions | PropertyDefs, and ExactScopeMatch,
 * 4096, is a separate bit.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;

    [FlagsAttribute()]
    public enum FormLoadOptions : int
    {
        None = 0,

        Captions = 1,

        PropertyDefs = 2,

        AllDependencies = 3,

        ExactScopeMatch = 4096,
    }
}
