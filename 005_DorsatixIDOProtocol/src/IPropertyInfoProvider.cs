/*
 * Read-only view of one IDO property's metadata: key position, subcollection links, data type and
 * size, and display and validation settings.
 */
namespace Dorsatix.IDO.Protocol
{
    using System;
    using Dorsatix.Core.Common;
    
    
    public interface IPropertyInfoProvider
    {
        string Name { get; }

        /// <summary>
        /// This is the only integer member; DataLength and DataDecimalPos are strings, so callers
        /// must parse them.
        /// </summary>
        Int32 KeySequence { get; }

        bool PseudoKey { get; }

        String SubcollectionName { get; }

        String LinkBySpec { get; }

        String PropertyClass { get; }

        String DataType { get; }

        String DataLength { get; }

        String DataDecimalPos { get; }

        String LabelStringID { get; }

        /// <summary>
        /// IsReadOnly, IsRequired and IsRORecordFlag are strings, not bool, so callers must convert
        /// them. The only bool members are PseudoKey, IsItemID, IsItemWarnings and
        /// IsContainsRelationship.
        /// </summary>
        String IsReadOnly { get; }

        String IsRequired { get; }

        String IsRORecordFlag { get; }

        String BinaryDataFormat { get; }

        String BoolFalseValue { get; }

        String BoolTrueValue { get; }

        String CaseFormat { get; }

        String DefaultValue { get; }

        String DefaultIMECharset { get; }

        String ColumnDataType { get; }

        String DateFormat { get; }

        String DomainIDOName { get; }

        String DomainProperty { get; }

        String DomainListProperties { get; }

        String InputMask { get; }

        String JustifyFormat { get; }

        bool IsItemID { get; }

        bool IsItemWarnings { get; }

        bool IsContainsRelationship { get; }

        String InlineList { get; }

        String Validators { get; }
    }
}
