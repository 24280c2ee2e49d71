/*
 * Static helpers for query DataTables and display strings. Trim0OnHand drops all-zero numeric
 * columns from a matrix in two passes. The first pass removes zero columns just after the fixed
 * leading columns, and the second removes zero columns just before the fixed trailing ones. The
 * string extensions return null unchanged, and the two CssAlign overloads map numeric types to
 * right alignment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;


namespace EvnoTix
{
    public static class DataHelper
    {
        /// <summary>
        /// Columns before leftStartIndex are never touched, and with these defaults the last
        /// rightStartIndex - 1 columns are always kept. Every cell examined must be null or
        /// convertible by Convert.ToDecimal, otherwise the call throws.
        /// </summary>
        public static void Trim0OnHand(DataTable dtQueryMatrix, int leftStartIndex = 3, int rightStartIndex = 4, int minimumColumnsQuantity = 6)
        {
            // Trim rows from right and left. Up to but not including minimum column quantity

            #region Trimm right side
            var rangeStartIndex = leftStartIndex;
            var leftToInclude = rightStartIndex;
            // start from right put at least Normal, O/S, On Hand, and some more columns

            int rightToInclude = (dtQueryMatrix.Columns.Count - rightStartIndex);

            int[] nonZeroColumns = new int[dtQueryMatrix.Columns.Count];

            for (int j = rangeStartIndex; j < dtQueryMatrix.Columns.Count; j++)
            {
                // Every row except the last is examined, so a non-zero value in the final row
                // alone does not keep a column.
                for (int i = 0; i < dtQueryMatrix.Rows.Count - 1; i++)
                {
                    nonZeroColumns[j] = (dtQueryMatrix.Rows[i].IsNull(j) || Convert.ToDecimal(dtQueryMatrix.Rows[i][j]) == 0) ? 0 : 1; //keeps sum of non 0 values per column
                    if (nonZeroColumns[j] == 1) break; // stop if found at least one not 0
                }

                // Because the outer scan halts at the first column holding a non-zero value, at
                // most one entry of nonZeroColumns ends up marked.
                if (nonZeroColumns.Any(v => v > 0)) break; // stop if found at least one not 0 is column
            }

            #region Find Left To Index
            int startInd = rangeStartIndex;
            // Entries below rangeStartIndex are always 0, so this finds the marked column, or the
            // last index when none is marked.
            for (int i = 0; i < nonZeroColumns.Length; i++)
            {
                startInd = i;
                if (nonZeroColumns[i] > 0) break;
            }
            // The clamp protects the trailing columns. With 10 columns and the defaults, an
            // all-zero table gives startInd 9, which is cut to 7, so columns 6 down to 3 are
            // removed and 6 columns remain.
            if (startInd > rightToInclude + 1)
                startInd = rightToInclude + 1;
            #endregion

            if (startInd > rangeStartIndex)
            {
                // Removing from the highest index down keeps the lower indexes valid while columns
                // are dropped.
                for (int j = startInd - 1; j >= rangeStartIndex; j--)
                { 
                    dtQueryMatrix.Columns.Remove(dtQueryMatrix.Columns[j]);
                }
            }

            if (dtQueryMatrix.Columns.Count <= minimumColumnsQuantity) return; // We always like to have "OnHand" column even if it is all zeroes
            #endregion

            #region Trimm left side

            nonZeroColumns = new int[dtQueryMatrix.Columns.Count];


            // This is recomputed because the first pass changed the column count. Columns after
            // this index are the kept trailing ones.
            rightToInclude = (dtQueryMatrix.Columns.Count - rightStartIndex);

            // Scans from the right and stops at the rightmost column in range that holds a
            // non-zero value.
            for (int j = rightToInclude; j >= rangeStartIndex; j--)
            {
                for (int i = 0; i < dtQueryMatrix.Rows.Count - 1; i++)
                {
                    nonZeroColumns[j] = (dtQueryMatrix.Rows[i].IsNull(j) || Convert.ToDecimal(dtQueryMatrix.Rows[i][j]) == 0) ? 0 : 1; //keeps sum of non 0 values per column
                    if (nonZeroColumns[j] == 1) break; // stop if found at least one not 0
                }

                if (nonZeroColumns.Any(v => v > 0)) break; // stop if found at least one not 0 is column
            }

            #region Find Left Index
            // It stays at the array length when nothing is marked, which makes the removal test
            // below false, so an all-zero range is left intact by this pass.
            var endInd = nonZeroColumns.Length; // start from end

            if (nonZeroColumns.Any(v => v > 0))
            {

                for (int i = rightToInclude; i >= rangeStartIndex; i--)
                {
                    endInd = i;
                    if (nonZeroColumns[i] > 0) break;
                }
            }
            #endregion

            if (endInd + 1 <= rightToInclude)
            {
                // With 12 columns and the rightmost non-zero value in column 5, rightToInclude is
                // 8, so columns 8, 7 and 6 are removed.
                for (int j = rightToInclude; j >= endInd + 1; j--)
                {
                    dtQueryMatrix.Columns.Remove(dtQueryMatrix.Columns[j]);
                }
            }

            #endregion
        }

        public static string WrapInBraces( this string s)
        {
            if (s == null) return s;
            return  "{" + s + "}";
        }
        /// <summary>
        /// Apostrophes are swapped for backticks rather than escaped, so the resulting text differs
        /// from the input.
        /// </summary>
        public static string ReplaceApostrophe(this string s)
        {
            if (s == null) return s;
            return s.Replace("'", "`");

        }
        /// <summary>
        /// Trailing whitespace is trimmed first, then a final ".00" is cut, so "12.00 " becomes
        /// "12". Strings of three characters or fewer, such as ".00" itself, come back trimmed but
        /// otherwise unchanged.
        /// </summary>
        public static string TrimDot00(this string s)
        {
            if (s == null) return s;
            s = s.TrimEnd();
            if (s.Length <= 3)
                return s;
            if (s.Substring(s.Length - 3) == ".00")
                return s.Substring(0, s.Length -3);
            return s;
        }

        /// <summary>
        /// Doubling each apostrophe lets the value sit inside a single-quoted SQL literal, which is
        /// how UsersManager uses it.
        /// </summary>
        public static string DoubleApostrophe(this string s)
        {
            if (s == null) return s;
            return s.Replace("'", "''");
        }


        /// <summary>
        /// Datatable helper methods
        /// </summary>

        public static string CssAlign(this DataColumn c)
        {
            // Only the nine listed numeric types give "right"; any other type, byte included,
            // gives an empty string.
            if (
            c.DataType == typeof(Int32) ||
            c.DataType == typeof(Int16) ||
            c.DataType == typeof(Int64) ||
            c.DataType == typeof(decimal) ||
            c.DataType == typeof(double) ||
            c.DataType == typeof(float) ||
            c.DataType == typeof(UInt16) ||
            c.DataType == typeof(UInt32) ||
            c.DataType == typeof(UInt64)
            )
                return "right";
            else
                return "";
        }

        public static string CssAlign(this Type cDataType)
        {
            // Applies the same rule to a bare Type, so a nullable type such as int? does not match
            // and gives an empty string.
            if (
            cDataType == typeof(Int32) ||
            cDataType == typeof(Int16) ||
            cDataType == typeof(Int64) ||
            cDataType == typeof(decimal) ||
            cDataType == typeof(double) ||
            cDataType == typeof(float) ||
            cDataType == typeof(UInt16) ||
            cDataType == typeof(UInt32) ||
            cDataType == typeof(UInt64)
            )
                return "right";
            else
                return "";
        }

        public static void TrimEmptyWil(DataTable dtQueryMatrix)
        {
            if (!dtQueryMatrix.Columns.Contains("Wil"))
                return;
            // DataTable.Select with this filter finds rows whose Wil is non-empty. When there are
            // none, the column is dropped and AcceptChanges commits the table's pending row
            // changes.
            if (dtQueryMatrix.Select(" Wil <> '' AND Wil is Not Null").Count() == 0)
            {
                dtQueryMatrix.Columns.Remove("Wil");
                dtQueryMatrix.AcceptChanges();
            }
        }
    }
}
