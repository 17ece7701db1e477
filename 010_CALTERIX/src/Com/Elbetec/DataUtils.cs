/*
 * Builds empty copies of DataTable schemas and DataView settings, and composes literal text for
 * DataTable filter expressions. Clone_Table_Schema walks the source columns and copies a property
 * only when it is chosen in one flag set and not excluded by the other, testing each bit through
 * Has_Flag. Select_Equal turns a column name and a value into "col=constant". Select_Constant
 * decides between bare numbers and quoted text, and Select_Escape doubles the quotes inside that
 * text.
 */
using System;
using System.ComponentModel;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Text.RegularExpressions;
using System.Linq;
using System.Data;

namespace Com.Elbetec
{
    public class DataUtils
    {
        /// <summary>
        /// Each member is one distinct bit, so values combine with "|" and All is the union of
        /// every bit listed.
        /// </summary>
        [Flags]
        public enum ColumnProperties
        {
            AllowDBNull = 1,
            AutoIncrementStep = 2,
            AutoIncrementSeed = 4,
            Caption = 8,
            ColumnMapping = 16,
            ColumnName = 32,
            DataType = 64,
            DefaultValue = 128,
            Expression = 256,
            MaxLength = 512,
            Namespace = 1024,
            Prefix = 2048,
            ReadOnly = 4096,
            Unique = 8192,
            All = AllowDBNull | AutoIncrementStep | AutoIncrementSeed | Caption | ColumnMapping | ColumnName | DataType | DefaultValue | Expression | MaxLength | Namespace | Prefix | ReadOnly | Unique
	    }

        /// <summary>
        /// Rows are not copied; only the column properties in Clone minus No_Clone are set. For
        /// example, Clone=All with No_Clone=ColumnName gives columns with the collection's default
        /// names instead of the source names.
        /// </summary>
        public static DataTable Clone_Table_Schema(DataTable Src_Table, ColumnProperties Clone = ColumnProperties.All, ColumnProperties No_Clone = 0)
        {
            var Dest_Table = new DataTable();
            foreach (DataColumn Src_Col in Src_Table.Columns)
            {
                // The column is added first with default settings, so any property left unselected
                // keeps the DataColumn default.
                DataColumn Dest_Col = Dest_Table.Columns.Add();
                if (Has_Flag(Clone, ColumnProperties.AllowDBNull) && !Has_Flag(No_Clone, ColumnProperties.AllowDBNull))
                    Dest_Col.AllowDBNull = Src_Col.AllowDBNull;
                if (Has_Flag(Clone, ColumnProperties.AutoIncrementStep) && !Has_Flag(No_Clone, ColumnProperties.AutoIncrementStep))
                    Dest_Col.AutoIncrementStep = Src_Col.AutoIncrementStep;
                if (Has_Flag(Clone, ColumnProperties.Caption) && !Has_Flag(No_Clone, ColumnProperties.Caption))
                    Dest_Col.Caption = Src_Col.Caption;
                if (Has_Flag(Clone, ColumnProperties.ColumnMapping) && !Has_Flag(No_Clone, ColumnProperties.ColumnMapping))
                    Dest_Col.ColumnMapping = Src_Col.ColumnMapping;
                if (Has_Flag(Clone, ColumnProperties.ColumnName) && !Has_Flag(No_Clone, ColumnProperties.ColumnName))
                    Dest_Col.ColumnName = Src_Col.ColumnName;
                if (Has_Flag(Clone, ColumnProperties.DataType) && !Has_Flag(No_Clone, ColumnProperties.DataType))
                    Dest_Col.DataType = Src_Col.DataType;
                if (Has_Flag(Clone, ColumnProperties.DefaultValue) && !Has_Flag(No_Clone, ColumnProperties.DefaultValue))
                    Dest_Col.DefaultValue = Src_Col.DefaultValue;
                if (Has_Flag(Clone, ColumnProperties.Expression) && !Has_Flag(No_Clone, ColumnProperties.Expression))
                    Dest_Col.Expression = Src_Col.Expression;
                if (Has_Flag(Clone, ColumnProperties.MaxLength) && !Has_Flag(No_Clone, ColumnProperties.MaxLength))
                    Dest_Col.MaxLength = Src_Col.MaxLength;
                if (Has_Flag(Clone, ColumnProperties.Namespace) && !Has_Flag(No_Clone, ColumnProperties.Namespace))
                    Dest_Col.Namespace = Src_Col.Namespace;
                if (Has_Flag(Clone, ColumnProperties.Prefix) && !Has_Flag(No_Clone, ColumnProperties.Prefix))
                    Dest_Col.Prefix = Src_Col.Prefix;
                if (Has_Flag(Clone, ColumnProperties.ReadOnly) && !Has_Flag(No_Clone, ColumnProperties.ReadOnly))
                    Dest_Col.ReadOnly = Src_Col.ReadOnly;
                if (Has_Flag(Clone, ColumnProperties.Unique) && !Has_Flag(No_Clone, ColumnProperties.Unique))
                    Dest_Col.Unique = Src_Col.Unique;
            }
            return Dest_Table;
        }

        /// <summary>
        /// The copy reads the same DataTable, so row changes show through both views; only the
        /// filter and sort settings are copied.
        /// </summary>
        public static DataView Clone_View(DataView view)
        {
            var Dest_View = new DataView(view.Table);
            Dest_View.RowFilter = view.RowFilter;
            Dest_View.RowStateFilter = view.RowStateFilter;
            Dest_View.Sort = view.Sort;
            Dest_View.ApplyDefaultSort = view.ApplyDefaultSort;
            return Dest_View;
        }
        public static string Select_Escape(string value)
        {
            // Doubling single quotes lets text sit inside a quoted literal: "O'Brien" becomes
            // "O''Brien".
            return Regex.Replace(value, "'", "''");
        }
        /// <summary>
        /// Integer types come out as bare digits. Decimal and double use the invariant culture, so
        /// 1.5 is always written "1.5". Every other type, float included, becomes a quoted, escaped
        /// string of its ToString. A null value throws, because GetType is called on it.
        /// </summary>
        public static string Select_Constant(object value)
        {
            if (value.GetType() == typeof(short))
                return value.ToString();
            else if (value.GetType() == typeof(int))
                return value.ToString();
            else if (value.GetType() == typeof(long))
                return value.ToString();
            else if (value.GetType() == typeof(ushort))
                return value.ToString();
            else if (value.GetType() == typeof(uint))
                return value.ToString();
            else if (value.GetType() == typeof(ulong))
                return value.ToString();
            else if (value.GetType() == typeof(decimal))
                return ((decimal)value).ToString(System.Globalization.CultureInfo.InvariantCulture);
            else if (value.GetType() == typeof(double))
                return ((double)value).ToString(System.Globalization.CultureInfo.InvariantCulture);
            else
                return "'" + Select_Escape(value.ToString()) + "'";
        }
        /// <summary>
        /// Select_Equal("Name", "O'Brien") yields Name='O''Brien', and Select_Equal("Id", 7) yields
        /// Id=7; the column name is inserted as given.
        /// </summary>
        public static string Select_Equal(string col, object value)
        {
            return col + "=" + Select_Constant(value);
        }

        /// <summary>
        /// True only when every bit of Flag is set in Flags, so a Flag of 0 would always pass.
        /// </summary>
        private static bool Has_Flag(ColumnProperties Flags, ColumnProperties Flag)
        {
            return (Flags & Flag) == Flag;
        }
    }

}
