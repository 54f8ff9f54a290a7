using System;

namespace Dorsatix.WinStudio.Enums
{
    /// <summary>
    /// Possible Form Visual Themes
    /// Currently only CLASSIC is supported. CLEAR exists as a test use case.
    /// </summary>
    public enum Theme
    {
        /// <summary>
        /// CLASSIC is 0, so an unset value defaults to it.
        /// </summary>
        CLASSIC     = 0,
        CLEAR       = 1
    };

    /// <summary>
    /// Type of validator applied to a component, or type of component this validator
    /// validates.  Note that none of these types are "format"-related imposed at validation
    /// by the mask attribute
    /// </summary>
    public enum ValTypes
        {
        /// <summary>
        /// NONE = -1; the "FF" comment shows it as a byte.
        /// </summary>
        NONE                      = -1, //   FF,  
        ALPHANUM                  =  0, //    0,
        ALPHA                     =  1, //    1,
        NUMERIC                   =  2, //    2,
        DATE                      =  3, //    3,
        TIME                      =  4, //    4,
        DATETIME                  =  5, //    5,
        CURRENCY                  =  6, //    6,
        OLE                       =  7, //    7,
        DLL                       =  8, //    8,
        IN_COLLECTION             =  9, //    9,
        /// <summary>
        /// 10, 12 and 13 are IDE cache markers, not validators, so validation code should not treat
        /// them as such.
        /// </summary>
        IN_LISTCACHE              = 10, //   10, Not a validator... used by IDE as a cache marker
        SCRIPT                    = 11, //   11,
        IN_INLINELIST             = 12, //   12, Not a validator... used by IDE as a cache marker
        LISTCACHE_ONLY            = 13, //   13, Not a validator... used by IDE as a cache marker
        INLINE_SCRIPT             = 14, //   14,
        /// <summary>
        /// 15 is the highest value; new types go after it.
        /// </summary>
        GEN_APP_EVENT             = 15  //   15,
    };
}
