/*
 * Collects column/value pairs for one row of one table and renders them as an INSERT, or as an
 * UPDATE when IsInsert is false. Pairs are keyed by upper-cased column name in a SortedList, so
 * the first value given for a column wins and columns come out in key order. Each pair keeps the
 * SQL literal for the statement text and the raw value, which TableInsertMakers uses to fill
 * DataTables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    class TableInsertMaker
    {
        #region Members
        public string TableName;
        public string MessageID { get; set; } = "";

        private SQLHL7Importer ParentImporter;
        public List<DataTable> CommandTables = new List<DataTable>();
        public int RowIndex;

        public SortedList<string, ColumnValuePair> ColumnVPs = new SortedList<string, ColumnValuePair>();

        public string WhereClause { get; set; } = "";
        public bool IsInsert = true;
        #endregion
        public TableInsertMaker(SQLHL7Importer oParentImporter, string sTableName, int rwIndex)
        {
            ParentImporter = oParentImporter;
            TableName = sTableName;
            RowIndex = rwIndex;
        }
        ~TableInsertMaker()
        {
            Clear();
        }

        public void Clear()
        {
            ColumnVPs.Clear();
            CommandTables.Clear();
        }

        public bool HasUpdates { get { return (ColumnVPs.Count > 0); } }

        public int Count
        {
            get { return ColumnVPs.Count; }
        }

        /// <summary>
        /// An UPDATE with no WhereClause throws before anything is built. No pairs returns "",
        /// which callers skip. Example: pairs A='x' and B=5 give "INSERT INTO T (A, B)" followed by
        /// a newline and "VALUES ('x', 5);".
        /// </summary>
        public string GenerateSQL()
        {
            if(! IsInsert && WhereClause.Length == 0)
            {
                throw new System.ArgumentException("Parameter cannot be null [WHERE]", "GenerateSQL()");
            }

            if(ColumnVPs.Count == 0)
            {
                return "";
            }

            StringBuilder sb = new StringBuilder("");

            if (IsInsert)
            {
                sb.Append("INSERT INTO " + TableName + " "); 
                 StringBuilder cols = new StringBuilder("(");
                StringBuilder vals = new StringBuilder(System.Environment.NewLine + "VALUES (");
                for(int i = 0; i < ColumnVPs.Count; i++)
                {
                    ColumnValuePair oCol = ColumnVPs.Values[i];
                    if(i == 0)
                    {
                        cols.Append(oCol.ColumnName);
                        vals.Append(oCol.ColumnValue);
                    }
                    else
                    {
                        cols.Append(", " + oCol.ColumnName);
                        vals.Append(", " + oCol.ColumnValue);
                    }
                }

                cols.Append(")");
                vals.Append(");");

                sb.Append(cols.ToString());
                sb.Append(vals.ToString());
                return sb.ToString();
            }
            //update

            sb.Append("UPDATE " + TableName + " SET ");

            for (int i = 0; i < ColumnVPs.Count; i++)
            {
                ColumnValuePair oCol = ColumnVPs.Values[i];
                if(i == 0)
                {
                    sb.Append(oCol.ColumnName + " = " + oCol.ColumnValue);
                }
                else
                {
                    sb.Append(", " + System.Environment.NewLine + oCol.ColumnName + " = " + oCol.ColumnValue);
                }
            }

            // WhereClause is appended verbatim, so it must carry its own WHERE keyword.
            sb.Append(System.Environment.NewLine + WhereClause + ";");

            return sb.ToString();
        }

        /// <summary>
        /// Uses the same "TABLENAME.rowIndex" format that TableInsertMakers builds, so both sides
        /// address the same builder.
        /// </summary>
        public string TableKey { get { return TableName.ToUpper() + "." + RowIndex.ToString(); } }

        /// <summary>
        /// A column already present, compared case-insensitively, is ignored. String values are
        /// wrapped by SQuote; other values go into the SQL as given.
        /// </summary>
        public void Add(string sColName, string sValue, bool blnIsAString)
        {
            if(ColumnVPs.IndexOfKey(sColName.ToUpper()) < 0)
            {
                if (blnIsAString)
                {
                    ColumnVPs.Add(sColName.ToUpper(), new ColumnValuePair(sColName, ParentImporter.oVB.SQuote(sValue), sValue));
                }
                else
                {
                    ColumnVPs.Add(sColName.ToUpper(), new ColumnValuePair(sColName, sValue, sValue));
                }
            }
        }
    }

    class ColumnValuePair
    {
        public string ColumnName, ColumnValue, ColumnValue2;
        public string ColumnKey { get { return ColumnName.ToUpper(); } }

        /// <summary>
        /// A literal of exactly two single quotes is stored as Null, so empty strings insert as
        /// NULL. ColumnValue2 keeps the raw value either way.
        /// </summary>
        public ColumnValuePair(string sColName, string sColValue, string sRealValue)
        {
            ColumnName = sColName;
            if(sColValue == "''")
            {
                ColumnValue = "Null";
            }
            else
            {
                ColumnValue = sColValue;
            }
            
            ColumnValue2 = sRealValue;

        }
    }
}
