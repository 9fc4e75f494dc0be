using System;
using System.Diagnostics.CodeAnalysis;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Contains column definitions loaded from SQL
    /// </summary>
    public class UPSColumn
    {
        #region "private class members"
        internal SQLSchemaAPIKey MyKey;
        internal VBFunctions oVB;
        internal UPSTable ParentTable;
        #endregion

        #region "basic class interface methods and properties"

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



        #endregion

        #region "public properties"

        /// <summary>
        /// Contains the exception information if there is a problem accessing the properties of this object.
        /// </summary>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        public HTException LastException {get; private set; } = new HTException();

        /// <summary>
        /// String name of the Table in the Database. schema.tablename format
        /// </summary>
        public string TableName { get; internal set; } = "NA";

        /// <summary>
        /// String name of the Column.
        /// </summary>
        public string ColumnName { get; internal set; } = "NA";

        /// <summary>
        /// Read only. MSSQL Column definition data type.
        /// </summary>
        public string SQLDataType { get; set; } = "";
        /// <summary>
        /// Size of the column defintion.
        /// </summary>
        public int ColumnSize { get; set; } = 30;

        #endregion


        /// <summary>
        /// TableName is read from the parent at construction time. Renaming the parent later does
        /// not change the column's Key.
        /// </summary>
        internal UPSColumn( SQLSchemaAPIKey oKey, UPSTable oParent, string columnName)
        {
            MyKey = oKey;
            oVB = MyKey.oVB;
            ParentTable = oParent;
           TableName = oParent.TableName;
            ColumnName = columnName;
        }
        /// <summary>
        /// This copy keeps the same ParentTable reference, unlike Copy(UPSTable), which re-parents
        /// the column. LastException is not carried over.
        /// </summary>
        internal UPSColumn(UPSColumn oSource)
        {
            BaseDataType = oSource.BaseDataType;
            ColumnName = oSource.ColumnName;
            ColumnSize = oSource.ColumnSize;
            Exists = oSource.Exists;
            MyKey = oSource.MyKey;
            OrdinalPosition = oSource.OrdinalPosition;
            oVB = oSource.oVB;
            ParentTable = oSource.ParentTable;
            SQLDataType = oSource.SQLDataType;
            TableName = oSource.TableName;
        }

        /// <summary>
        /// KEY = TableName.ToUpper() + "." + ColumnName.ToUpper()
        /// </summary>
        public string Key
        {
            get
            {
                // Example: table "UP_Segment_PID_A" and column "PID_F3_C1" give
                // "UP_SEGMENT_PID_A.PID_F3_C1".
                return TableName.ToUpper() + "." + ColumnName.ToUpper();
            }
        }

        /// <summary>
        /// Returns true if the column exists in the schem.a
        /// </summary>
        public bool Exists { get; internal set; } = false;
        /// <summary>
        /// Read only. Short hand for the Ordinal Position of the column.
        /// </summary>
        public int OrdinalPosition { get; set; } = 0;

        /// <summary>
        /// Read only. Contains UltraPort Schema / Data interpretation definition.
        /// Separate from the raw SQL Definition.
        /// </summary>
        public DBBaseDataTypeEnum BaseDataType { get; set; }

        /// <summary>
        /// The copy points at the given parent table and takes that table's name into its Key.
        /// </summary>
        internal UPSColumn Copy(UPSTable oParent)
        {
            UPSColumn ret = new UPSColumn(MyKey, oParent, ColumnName);
            ret.Exists = Exists;
            ret.OrdinalPosition = OrdinalPosition;
            ret.SQLDataType = SQLDataType;
            ret.BaseDataType = BaseDataType;
            ret.ColumnSize = ColumnSize;
            return ret;
        }

    }

}
