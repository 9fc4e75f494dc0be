using System.Collections.Generic;
using System.Data;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Structure to hold details of a single UltraPort schema table.
    /// </summary>
    public class UPSTable
    {
        internal readonly UPSInfo ParentInfo;
        internal DataTable BlankDT;


        #region ================== PROPERTIES ==================

        /// <summary>
        /// Clears the LastError property.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// Indicates if the API is in an error mode.
        /// If TRUE, check LastError for error message details.
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set { }
        }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {//----------------------------------------------------------------------
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }


        /// <summary>
        /// The error message from the lat failed method call.
        /// <para></para>
        /// If an error occured, use this property to find the error message..
        /// By default, the internal message stack is emptied at the start of a call to any public method.
        /// This property is adored with this API to limit the error stack to errors caused during the most recent call.
        /// <para>If required, add an entry to the Key Parameters API parameter value to override this action.</para>
        /// </summary>
        public string LastError
        {
            get
            {
                return LastException.ExceptionMessage;
            }
        }
        #endregion
        // ------------------  End of PROPERTIES



        internal DataTable GetBlankDT()
        {//-------------
            if (BlankDT != null)
            {//------------
                // A copy is returned so callers can add rows without changing the stored blank
                // layout.
                return BlankDT.Copy();
            }

            return null;
        }

        /// <summary>
        /// Holds the number and text of the last Exception generated.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        /// <summary>
        /// Table Name of this table.
        /// </summary>
        public string TableName { get; internal set; } = "NA";

        /// <summary>
        /// Returns a segment name, if the table is a segment table.
        /// </summary>
        public string SegmentName { get; internal set; } = "";

        /// <summary>
        /// A sorted list of UPSColumn details for each column in the table. 
        /// <para></para>
        /// The Key for this list is the Table Name + "." + Column Name, or, "UPSCOLUMND.DSTATUSCODE" for example.
        /// The extra table name references avoid table column name clashes.
        /// <para>Each row contains a UPSColumn object.</para>
        /// <para>The object is meant for reference only.</para>
        /// </summary>
        public SortedList<string, UPSColumn> UPSColumns
        {//---------------------
            get; internal set;
        } = new SortedList<string, UPSColumn>();

        internal UPSTable(UPSInfo oParentInfo, string tableName)
        {//---------------------------------------
            ParentInfo = oParentInfo;
            TableName = tableName;
        }

        internal UPSTable()
        {//---------------------
            // blank
        }

        /// <summary>
        /// The finalizer only empties the column list. It releases nothing outside this object.
        /// </summary>
        ~UPSTable()
        {//--------------
            UPSColumns.Clear();
        }

        internal void Clear()
        {//----------------------
            UPSColumns.Clear();
        }

        /// <summary>
        /// A KEY for the table used internally
        /// </summary>
        public string Key
        {//--------------
            get
            {
                // The key is the upper case table name. It matches the upper case keys used for
                // AllSchemaTables and SegmentTables.
                return TableName.ToUpper();
            }
        }

        /// <summary>
        /// Is True if the table is deemed to be a segment data table. Is False otherwise.
        /// </summary>
        public bool IsSegmentDataTable { get; internal set; } = false;

        /// <summary>
        /// Indicates if the table exists in the schema.
        /// </summary>
        public bool Exists { get; internal set; } = false;

        /// <summary>
        /// Returns a duplicate copy of the current UPSTable class.
        /// </summary>
        /// <returns></returns>
        internal UPSTable Copy()
        {//----------------------
            // Columns are copied with the new table as their parent, so the copied columns point
            // to the copied table.
            var oTable = new UPSTable(ParentInfo, TableName);
            oTable.SegmentName = SegmentName;
            oTable.IsSegmentDataTable = IsSegmentDataTable;
            oTable.Exists = Exists;

            for (int I = 0; I < UPSColumns.Count; I++)
            {//----------------
                UPSColumn oColumn = UPSColumns.Values[I];
                oTable.UPSColumns.Add(oColumn.Key, oColumn.Copy(oTable));
            }

            return oTable;
        }
    }
}
