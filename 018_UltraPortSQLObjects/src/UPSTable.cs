using System;
using System.Data;
using System.Collections.Generic;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Contains column definitions loaded from SQL
    /// </summary>
    public class UPSTable
    {
        /// <summary>
        /// This reference is set only by the two-argument constructor. The parameterless
        /// constructor leaves it null.
        /// </summary>
        internal readonly UPSInfo ParentInfo;

        /// <summary>
        /// Clear existing errors
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// True if there is a current error
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
#pragma warning disable RCS1044 // Make field read-only.
#pragma warning disable IDE1006 // Naming Styles
#pragma warning disable 0169
            private set
            {
                //do not make read/write. For syntax completion only.
            }
#pragma warning restore 0169
#pragma warning restore IDE1006 // Naming Styles
#pragma warning restore RCS1044 // Make field read-only.
        }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }

        /// <summary>
        /// String version of LastException.ExceptionMessage.
        /// </summary>
        public string LastError
        {
            get
            {
                return LastException.ExceptionMessage;
            }
        }



        internal DataTable BlankDT;
        /// <summary>
        /// Returns a copy, so filling it with rows never changes the stored template. It returns
        /// null until Refresh has assigned BlankDT.
        /// </summary>
        internal DataTable GetBlankDT() {
            if(BlankDT == null)
            {
                return null;
            }
            else
            {
                return BlankDT.Copy();
            }
        }

        /// <summary>
        /// Contains the exception information if there is a problem accessing the properties of this object.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        /// <summary>
        /// String name of the Table in the Database. schema.tablename format
        /// </summary>
        public string TableName { get; internal set; } = "NA";
        /// <summary>
        /// Associated Segment name if any.
        /// </summary>
        public string SegmentName { get; internal set; } = "";
        /// <summary>
        /// Sorted List of Key( string) / UPSColumn value pairs.
        /// </summary>
        public SortedList<string, UPSColumn> UPSColumns { get; internal set; } = new SortedList<string, UPSColumn>();


        internal UPSTable(UPSInfo oParentInfo, string tableName)
        {
            ParentInfo = oParentInfo;
            TableName = tableName;
        }
        internal UPSTable()
        { }

        /// <summary>
        /// Clears the table definitions.
        /// </summary>
        internal void Clear()
        {
            UPSColumns.Clear();
        }

        /// <summary>
        /// KEY = TableName.ToUpper()
        /// </summary>
        public string Key
        {
            get
            {
                // The key is the uppercase table name, so lookups ignore case.
                return TableName.ToUpper();
            }
        }

        /// <summary>
        /// Returns true if the segment table is a "SegmentDataTable"
        /// </summary>
        public bool IsSegmentDataTable { get; internal set; } = false;

        /// <summary>
        /// Returns true if the table exists in the schem.
        /// </summary>
        public bool Exists { get; internal set; } = false;

        /// <summary>
        /// Columns are copied with the new table as their parent. The copy does not get BlankDT.
        /// </summary>
        internal UPSTable Copy()
        {
            var cp = new UPSTable(ParentInfo, TableName);
            cp.SegmentName = SegmentName;
            cp.IsSegmentDataTable = IsSegmentDataTable;
            cp.Exists = Exists;
            for (var i = 0; i < this.UPSColumns.Count; i++)
            {
                var col = UPSColumns.Values[i];
                cp.UPSColumns.Add(col.Key, col.Copy(cp));
            }

            return cp;
        }
    }

}
