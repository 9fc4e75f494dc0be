/*
 * Collects column values for pending row writes, one TableInsertMaker per table and row index. It
 * renders them in three ways: per-row INSERT or UPDATE text, DataTables in batches shaped by the
 * importer's schema tables, or one INSERT ... SELECT ... UNION ALL statement per table.
 * TableInsertMakers keys its makers by the upper-cased table name plus "." plus the row index, so
 * repeated Add calls for the same table and row fill one maker. ColumnValuePair keeps both a SQL
 * literal and the raw value. The DataTable path uses the raw value, while both SQL generators use
 * the literal. CachedDataTables and CachedUnionAll accumulate rows per table and are created fresh
 * inside each generation call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace UltraPortSQLObjects {

#region TableInsertMakers - collection of single table insert makers
internal class TableInsertMakers {
    #region Private Data Members
    private SQLHL7Importer ParentImporter;
    /// <summary>
    /// Keyed like TableKey, for example "PID.2". Because the keys are strings, "PID.10" sorts
    /// before "PID.2", and every generator walks makers in this order.
    /// </summary>
    public SortedList<string,TableInsertMaker> Inserters = new SortedList<string,TableInsertMaker>();

    #endregion
    #region ctor
    public TableInsertMakers(SQLHL7Importer oParentImporter) {
        ParentImporter = oParentImporter;
    }
    #endregion
    #region Destructor
    /// <summary>
    /// The finalizer empties the list when the garbage collector finalizes this object.
    /// </summary>
    ~TableInsertMakers() {
        Inserters.Clear();
    }
    #endregion

    #region Public Interface
    #region GetTable
    /// <summary>
    /// Looks up a maker or creates it. Table names differing only in case share one maker, but the
    /// maker keeps the casing from the first call.
    /// </summary>
    public TableInsertMaker GetTable(string sTableName, int rowIndex) {
        string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
        int iIndex = Inserters.IndexOfKey(sKey);
        if (iIndex<0) {
            Inserters.Add(sKey, new TableInsertMaker(ParentImporter , sTableName, rowIndex ));
            iIndex = Inserters.IndexOfKey(sKey);
        }
        return Inserters.Values[iIndex];
    }
    #endregion
    #region Count
    public int Count {
        get {
            return Inserters.Count;
        }
    }
    #endregion
    #region Add
    /// <summary>
    /// A maker whose TableKey is already present is ignored, not replaced.
    /// </summary>
    public void Add(TableInsertMaker o) {
        if(Inserters.IndexOfKey(o.TableKey) < 0) {
            Inserters.Add(o.TableKey, o);
        }
    }
    #endregion
    #region Clear
    public void Clear() {
        Inserters.Clear();
    }
    #endregion

    #region Add
    /// <summary>
    /// Creates the maker for this table and row if needed, then adds the column. A column already
    /// set on that maker keeps its first value.
    /// </summary>
    public void Add(string sTableName, string sColName, string sValue, int rowIndex, bool bTreatAsString = true) {
        string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
        int iIndex = Inserters.IndexOfKey(sKey);
        if (iIndex<0) {
            Inserters.Add(sKey, new TableInsertMaker(ParentImporter , sTableName, rowIndex ));
            iIndex = Inserters.IndexOfKey(sKey);
        }
        Inserters.Values[iIndex].Add(sColName, sValue, bTreatAsString );
    }
    #endregion
    #region AddTable - adds a table w/o any columns which holds MessageID but NO OTHER DATA
    /// <summary>
    /// Registers a maker with no columns. HasUpdates stays false, so all three generators skip it
    /// until columns are added.
    /// </summary>
    public void AddTable(string sTableName, int rowIndex) {
        string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
        if(Inserters.IndexOfKey(sKey) < 0) {
            Inserters.Add(sKey, new TableInsertMaker(ParentImporter, sTableName, rowIndex));
        }
    }
    #endregion
    #region GenerateDataTables - creates an array of 20 row tables
    /// <summary>
    /// Groups makers by TableName and fills a blank schema table for each group. A group that
    /// already holds batchSize rows is copied to the output and reset before its next row. With a
    /// batch size of 20, 45 rows for one table come out as tables of 20, 20 and 5.
    /// </summary>
    public List<DataTable> GenerateDataTables(int batchSize = 20) {
        List<DataTable> TableList = new List<DataTable>();
        if(Inserters.Count==0) {
            return TableList;
        }
        SortedList<string, CachedDataTables> UnSorted = new SortedList<string, CachedDataTables>();
        for (int i = 0; i<Inserters.Count; i++) {
            TableInsertMaker OTI = Inserters.Values[i];
            if(OTI.HasUpdates) {
                // Groups are keyed by TableName exactly as stored, not upper-cased like the maker
                // keys.
                int iIndex = UnSorted.IndexOfKey(OTI.TableName);
                if (iIndex<0) {
                    DataTable dt = ParentImporter.GetSchemaTable(OTI.TableName).GetBlankDT();
                    CachedDataTables U = new CachedDataTables(OTI.TableName, dt);
                    UnSorted.Add(OTI.TableName, U);
                    iIndex = UnSorted.IndexOfKey(OTI.TableName);           
                } else {
                        if (UnSorted.Values[iIndex].Rows>=batchSize) {
                            TableList.Add(UnSorted.Values[iIndex].ActiveTable.Copy());
                            UnSorted.Values[iIndex].Reset();
                        }
                }
                DataRow oNewRow = UnSorted.Values[iIndex].ActiveTable.NewRow();
                bool bGoodRow = false;
                for(int ix = 0; ix<OTI.ColumnVPs.Count; ix++) {
                    ColumnValuePair CV = OTI.ColumnVPs.Values[ix];
                    // Only non-empty raw values are written. A maker whose raw values are all
                    // empty adds no row.
                    if(CV.ColumnValue2.Length>0) {
                        bGoodRow = true;
                        // The DataRow indexer throws if the schema table lacks this column name,
                        // so every added column must exist in the segment table.
                        oNewRow[CV.ColumnName] = CV.ColumnValue2;
                    }
                }
                if(bGoodRow) {
                    UnSorted.Values[iIndex].ActiveTable.Rows.Add(oNewRow);

                }
              

            }
        }
        // capture any leftovers
        for(int i = 0; i<UnSorted.Count; i++) {
            // Full batches are output in the order they filled, and the partial remainders follow
            // in group-key order. Empty remainders are dropped.
            if (UnSorted.Values[i].ActiveTable.Rows.Count>0) {
                TableList.Add(UnSorted.Values[i].ActiveTable.Copy());
            }
        }

        return TableList;
    }
    #endregion
    #region GenerateUnionAll - list of sql strings for Union All commands in lieu of SQL Bulk Copy
    /// <summary>
    /// Builds one statement per table with no batch limit, so every maker for a table lands in a
    /// single INSERT ... SELECT ... UNION ALL text.
    /// </summary>
    public List<string> GenerateUnionAll() {
        List<string> Commands = new List<string>();
        if(Inserters.Count==0) {
            return Commands;
        }
        SortedList<string, CachedUnionAll> UnSorted = new SortedList<string, CachedUnionAll>();
        for (int i = 0; i<Inserters.Count; i++) {
            TableInsertMaker OTI = Inserters.Values[i];
            if(OTI.HasUpdates) {
                int iIndex = UnSorted.IndexOfKey(OTI.TableName);
                CachedUnionAll u;
                if (iIndex<0) {
                    DataTable dt = ParentImporter.GetSchemaTable(OTI.TableName).GetBlankDT();
                    UnSorted.Add(dt.TableName, new CachedUnionAll(dt));
                    iIndex = UnSorted.IndexOfKey(OTI.TableName);
                    
                    u = UnSorted.Values[iIndex];
                } else {
                    u = UnSorted.Values[iIndex];
                   
                }
               
                // Uses the SQL literal form of each value, unlike GenerateDataTables, which uses
                // the raw form.
                u.AddRow(OTI);
  
            }
        }
        // capture any leftovers
        for(int i = 0; i<UnSorted.Count; i++) {
            Commands.Add(UnSorted.Values[i].SB.ToString());
        }
        return Commands;
    }
    #endregion
    #region GenerateSQL - returns a list of insert commands as strings.
    /// <summary>
    /// Produces one statement per maker, in maker-key order, and drops makers that yield an empty
    /// string.
    /// </summary>
    public List<string> GenerateSQL() {
        List<string> Commands = new List<string>();
        if(Inserters.Count==0) {
            return Commands;
        }
        for ( int i=0; i<Inserters.Count; i++) {
            // Can throw ArgumentException for an update maker that has no WhereClause.
            string sCmd = Inserters.Values[i].GenerateSQL();
            if(sCmd.Length>0) {
                Commands.Add(sCmd);
            }
        }
        return Commands;
    }
    #endregion
    #endregion
}
#endregion TableInsertMakers

#region TableInsertMaker - single table insert maker
internal class TableInsertMaker {
    #region Message Data
    #region Message ID
    public string MessageID { get; set; } = "";
    #endregion
    #endregion

    #region Dat Members
    public string TableName;
    public int RowIndex;
    public List<DataTable> CommandTables = new List<DataTable>();
    public SortedList<string, ColumnValuePair> ColumnVPs = new SortedList<string, ColumnValuePair>();
    /// <summary>
    /// Appended verbatim after the SET list, so the text must carry the WHERE keyword itself.
    /// </summary>
    public string WhereClause { get; set; } = "";
    private SQLHL7Importer ParentImporter;
    #endregion

    #region IsInsert - Defines if this one is an insert command or an update  [default] is insert
    /// <summary>
    /// Defaults to insert; the UPDATE branch of GenerateSQL is taken only when this is false.
    /// </summary>
    public bool IsInsert = true;
    #endregion
    #region ctor
    public TableInsertMaker(SQLHL7Importer oParentImporter, string sTableName, int rwIndex) {
        ParentImporter = oParentImporter;
        TableName = sTableName;
        RowIndex = rwIndex;
    }
    #endregion
    #region Destructor 
    ~TableInsertMaker() {
        Clear();
    }
    #endregion
    #region Public Interface
    #region Clear
    public void Clear() {
        ColumnVPs.Clear();
        CommandTables.Clear();
    }
    #endregion
    #region HasUpdates
    public bool HasUpdates {
        get { 
            return ColumnVPs.Count>0;
        }
    }
    #endregion
    #region Add
    /// <summary>
    /// Column names are matched case-insensitively through an upper-cased key, and the first value
    /// added for a column wins. Because the list is sorted by that key, the column order follows
    /// the upper-cased names rather than the order of insertion.
    /// </summary>
    public void Add(string sColName, string sValue, bool blnIsAString) {
        if(ColumnVPs.IndexOfKey(sColName.ToUpper()) < 0) {
            if (blnIsAString) {
                // String values are passed through ParentImporter.oVB.SQuote for the SQL form,
                // while the raw value is kept as the third argument.
                ColumnVPs.Add(sColName.ToUpper(), new ColumnValuePair(sColName, ParentImporter.oVB.SQuote(sValue),sValue));
            } else {
                ColumnVPs.Add(sColName.ToUpper(), new ColumnValuePair(sColName, sValue,sValue));
            }
            
        }
    }
    #endregion
    #region Count
    public int Count {
        get {
            return ColumnVPs.Count;
        }
    }
    #endregion
    #region GenerateSQL
    public string GenerateSQL() {

        // This check precedes the empty-column check, so an update with no columns and no WHERE
        // clause still throws.
        if (!IsInsert && WhereClause.Length == 0) {
            throw new System.ArgumentException("Parameter cannot be null [WHERE]", "GenerateSQL()");
        }
        if (ColumnVPs.Count == 0) {
            return "";
        }
        StringBuilder sb = new StringBuilder("");
        if(IsInsert) {
            sb.Append("INSERT INTO " + TableName + " ");
            var sbc = new StringBuilder("(");           
            var sbV = new StringBuilder(Environment.NewLine + "VALUES (");        
            // Columns and values are emitted in key order. For example, adding b=2 and then a=1,
            // both as non-strings, gives "INSERT INTO T (a, b)", then a newline, then "VALUES (1,
            // 2);".
            for(int i = 0; i < ColumnVPs.Count; i ++) {
                ColumnValuePair CV = ColumnVPs.Values[i];
                if(i==0) {
                    sbc.Append(CV.ColumnName);
                    sbV.Append(CV.ColumnValue);
                } else {
                    sbc.Append(", " + CV.ColumnName);
                    sbV.Append(", " + CV.ColumnValue);
                }     
              
            }
            sbc.Append(")");
            sbV.Append(");");
            sb.Append(sbc.ToString());
            sb.Append(sbV.ToString());
            return sb.ToString();
        }



        // is an update
        sb.Append("UPDATE " + TableName + " SET ");
        for (int i = 0; i < ColumnVPs.Count; i++) {
            ColumnValuePair CV = ColumnVPs.Values[i];
            if (i == 0) {
                sb.Append(CV.ColumnName + " = " + CV.ColumnValue);
            } else {
                sb.Append(", " + Environment.NewLine +  CV.ColumnName + " = " + CV.ColumnValue);
            }
        }
        sb.Append(Environment.NewLine + WhereClause + ";");
        return sb.ToString();
    }
    #endregion
    #region Key
    public string TableKey {
        get {
            return TableName.ToUpper() + "." + RowIndex.ToString();
        }
    }
    #endregion
    #endregion
}
#endregion

#region ColumnValuePair = class to hold columnname and it's value
internal class ColumnValuePair {
    public string ColumnName;
    public string ColumnValue;
    public string ColumnValue2;
    public string ColumnKey {
        get {
            return ColumnName.ToUpper();
        }
    }
    public ColumnValuePair(string sColName, string sColValue, string sRealValue) {
        ColumnName = sColName;
        // A SQL form of exactly two single quotes is stored as Null, so that column is written as
        // a NULL literal instead of an empty string.
        if(sColValue=="''") {
            ColumnValue = "Null";
        } else {
            ColumnValue = sColValue;
        }
        ColumnValue2 = sRealValue;
    }
}
#endregion



/// <summary>
/// Accumulates one multi-row INSERT ... SELECT for a single table. The column list follows the
/// schema table's ordinal order.
/// </summary>
internal class CachedUnionAll {
    public string TableName;
    public  DataTable ActiveTable;
    public StringBuilder SB;
    public int RowCount;

    public CachedUnionAll(DataTable baseTable) {
        TableName = baseTable.TableName;
        ActiveTable = baseTable;
        SB = new StringBuilder("");
        SB.Append("INSERT INTO " + TableName + " (");
        for (int i = 0; i<ActiveTable.Columns.Count; i++) {
            if (i>0) {
                SB.Append(", ");
            }
            SB.Append("[" + ActiveTable.Columns[i].ColumnName + "]");
        }
        SB.Append(")" + Environment.NewLine);
    }

    /// <summary>
    /// Every column slot starts as Null and is filled by ordinal from the maker's SQL literals. For
    /// example, with columns A, B and C and only B set to 5, the row is "SELECT Null,5,Null".
    /// </summary>
    public void AddRow(TableInsertMaker OTI) {
        string[] sArray = DBNullArray();
        for (int i = 0; i<OTI.Count; i++) {
            string sVal = OTI.ColumnVPs.Values[i].ColumnValue;
            if (sVal.Length>0) {
                // The column collection returns null for an unknown name, so reading Ordinal
                // throws when the maker holds a column absent from the schema table.
                int iIndex = ActiveTable.Columns[OTI.ColumnVPs.Values[i].ColumnName].Ordinal;
                sArray[iIndex] = sVal;
            }
        }

        RowCount += 1;
        // Only the second and later rows are prefixed with UNION ALL, which keeps the first SELECT
        // directly after the column list.
        if (RowCount>1) {

            SB.Append("UNION ALL ");
        }
        string sRow = "SELECT " + string.Join(",", sArray) + " " + Environment.NewLine;
        SB.Append(sRow);

    }

    private string[] DBNullArray() {
        string[] n = new string[ActiveTable.Columns.Count];
        for (int i = 0; i<ActiveTable.Columns.Count; i++) {
            n[i] = "Null";
        }
        return n;
    }
}
internal class CachedDataTables {
    public string TableName;
    public DataTable ActiveTable;
    public DataTable BlankTable;

    public CachedDataTables(string tableName, DataTable baseTable) {
        TableName = tableName;
        ActiveTable = baseTable;
        // Keeps an untouched copy of the empty schema so that Reset can start a new batch with the
        // same columns.
        BlankTable = ActiveTable.Copy();    
    }
    /// <summary>
    /// Replaces the active table rather than clearing it. The batch already emitted by
    /// GenerateDataTables is a separate copy either way.
    /// </summary>
    public void Reset() {
        ActiveTable = BlankTable.Copy();
    }
    public int Rows {
        get {  
            if (ActiveTable==null) {
                return 0;
            }
            return ActiveTable.Rows.Count;
        }
    }
}
}
