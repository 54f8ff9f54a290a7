using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Runtime.CompilerServices;
using Dorsatix.Core.Common;

namespace Integral.IDO
{
    /// <summary>
    /// Helpers over the Adapter's tables, whose columns are all strings holding the IDO's
    /// normalized text.
    /// </summary>
    public static class Tools
    {
        private const string IsModifiedKey = "IsModified";
        private const string RecordIdsKey = "RecordIds";
        private static readonly ConditionalWeakTable<DataRow, string> recordIds = new ConditionalWeakTable<DataRow, string>();

        public static bool IsNumeric(string value)
        {
            int unused;
            return int.TryParse(value, NumberStyles.Integer, CultureInfo.CurrentCulture, out unused);
        }

        public static bool GetIsModified(DataColumn column)
        {
            return column.ExtendedProperties[IsModifiedKey] is bool && (bool)column.ExtendedProperties[IsModifiedKey];
        }

        public static void SetIsModified(DataColumn column, bool isModified)
        {
            column.ExtendedProperties[IsModifiedKey] = isModified;
        }

        /// <summary>
        /// The IDO item id of a row, kept beside the row (no data column), so it is there for
        /// detached and deleted rows too. A row that carries none, such as one of a copied
        /// table, is found by its index in the table.
        /// </summary>
        public static string GetRecordId(DataRow row, int rowIndex)
        {
            string id;
            if (recordIds.TryGetValue(row, out id))
                return id;
            RowIds(row.Table).TryGetValue(rowIndex, out id);
            return id ?? string.Empty;
        }

        public static void SetRecordId(DataRow row, string id, int rowIndex)
        {
            recordIds.Remove(row);
            recordIds.Add(row, id ?? string.Empty);
            RowIds(row.Table)[rowIndex] = id ?? string.Empty;
        }

        private static Dictionary<int, string> RowIds(DataTable table)
        {
            Dictionary<int, string> ids = table.ExtendedProperties[RecordIdsKey] as Dictionary<int, string>;
            if (ids == null)
                table.ExtendedProperties[RecordIdsKey] = ids = new Dictionary<int, string>();
            return ids;
        }

        public static string GetString(DataRow row, string name)
        {
            return row.IsNull(name) ? string.Empty : row[name].ToString();
        }

        public static decimal GetDecimal(DataRow row, string name)
        {
            decimal value;
            return decimal.TryParse(GetString(row, name), NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out value) ? value : 0m;
        }

        public static int GetInteger(DataRow row, string name)
        {
            return Convert.ToInt32(GetDecimal(row, name));
        }

        /// <summary>
        /// The IDO's date text ("yyyyMMdd HH:mm:ss.fff"); Date.MinValue when empty or not a date.
        /// </summary>
        public static DateTime GetDate(DataRow row, string name)
        {
            DateTime value;
            return DateTime.TryParseExact(GetString(row, name), TextUtil.NormalizedDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out value) ? value : DateTime.MinValue;
        }
    }
}
