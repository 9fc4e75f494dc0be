/*
 * Pairs the A and B table descriptors of one segment type with the rows of one message, either a
 * single occurrence when SegmentIndex is at least 1 or every occurrence when built with index 0 by
 * FillManifestFull. The data-exists flags are computed once in the constructor from the row counts
 * of the tables passed in. ATableSQL and BTableSQL rebuild the query for one occurrence's rows,
 * and FieldValue reads one field component from the first row by column name.
 */
using System.Data;

namespace UltraPortMySQLOdbcObjects
{
    public class DBMessageSegmentTables : UPSHL7SegmentTables
    {
        /// <summary>
        /// Both data tables must be non-null because their row counts are read at once.
        /// TableDataExists follows the A table only, so FieldValue treats a segment without A rows
        /// as having no data, even when B rows exist.
        /// </summary>
        public DBMessageSegmentTables(UPSTable tableA, UPSTable tableB, string segmentName, int index, DataTable datatableA, DataTable datatableB, string messageID)
            : base(tableA, tableB, segmentName)
        {
            ATableData = datatableA;
            BTableData = datatableB;
            TableDataExists = ATableData.Rows.Count > 0;
            ATableDataExists = TableDataExists;
            BTableDataExists = BTableData.Rows.Count > 0;
            MessageID = messageID;
            SegmentIndex = index;
        }
        public int SegmentIndex { get; internal set; }
        public DataTable ATableData { get; internal set; }
        public DataTable BTableData { get; internal set; }
        public bool TableDataExists { get; internal set; }
        public bool ATableDataExists { get; internal set; }
        public bool BTableDataExists { get; internal set; }
        public string MessageID { get; internal set; }
        /// <summary>
        /// A column-less table is the empty placeholder used when the segment type has no A table,
        /// so no SQL is produced for it.
        /// </summary>
        public string ATableSQL
        {
            get
            {
                if (ATableData.Columns.Count <= 0) { return ""; }
                return "Select * From " + ATableData.TableName
                            + " WHERE MessageID = " + QuoteLiteral(MessageID) + " AND IDX = " + SegmentIndex.ToString() + ";";
            }
        }
        /// <summary>
        /// Backslashes are doubled before quotes, so O'Brien becomes 'O''Brien' and a backslash in
        /// the ID becomes two.
        /// </summary>
        private static string QuoteLiteral(string value)
        {
            return "'" + (value ?? "").Replace("\\", "\\\\").Replace("'", "''") + "'";
        }
        public string BTableSQL
        {
            get
            {
                if (BTableData.Columns.Count <= 0) { return ""; }
                return "Select * From " + BTableData.TableName
                            + " WHERE MessageID = " + QuoteLiteral(MessageID) + " AND IDX = " + SegmentIndex.ToString() + ";";
            }
        }

        /// <summary>
        /// Builds the column name SEG_Fn_Cm, so PID field 5 component 1 reads column PID_F5_C1.
        /// Fields 1 through 40 come from the A table and higher fields from the B table. A missing
        /// table, row or column, or any error, returns an empty string.
        /// </summary>
        public string FieldValue(int FieldNumber, int ComponentNumber)
        {
            try
            {
                if (TableDataExists == false) { return ""; }
                int fs = 1;
                // For MSH the first readable field is 3; fields 1 and 2 return an empty string.
                if (SegmentName.ToUpper() == "MSH") { fs = 3; }
                if (FieldNumber < fs) { return ""; }
                string wf = SegmentName.ToUpper() + "_F" + FieldNumber.ToString() + "_C" + ComponentNumber.ToString();
                if (FieldNumber <= 40)
                {
                    if (ATableData.Rows.Count == 0) { return ""; }
                    // OBX field 5 is stored in one column whatever component is asked for.
                    if (SegmentName == "OBX" && FieldNumber == 5) { wf = "OBX_RESULTDATA"; }
                    if (ATableData.Columns.Contains(wf) == false) { return ""; }
                    DataView dv = ATableData.DefaultView;
                    // Only the first row is read, which is the only row when the object holds a
                    // single occurrence.
                    try { return dv[0][wf].ToString(); }
                    catch { return ""; }
                }
                else
                {
                    if (BTableDataExists == false) { return ""; }
                    if (BTableData.Rows.Count == 0) { return ""; }
                    if (BTableData.Columns.Contains(wf) == false) { return ""; }
                    DataView dv = BTableData.DefaultView;
                    try { return dv[0][wf].ToString(); }
                    catch { return ""; }
                }
            }
            catch { return ""; }
        }
    }
}
