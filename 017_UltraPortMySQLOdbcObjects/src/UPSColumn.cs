using System;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Structure to hold details of a single UltraPort schema table column.
    /// </summary>
    public class UPSColumn
    {
        internal SQLSchemaAPIKey MyKey;
        internal VBFunctions oVB;
        internal UPSTable ParentTable;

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

        /// <summary>
        /// Holds the number and text of the last Exception generated.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();


        /// <summary>
        /// Table name from the schema
        /// </summary>
        public string TableName { get; internal set; } = "NA";

        /// <summary>
        /// Column name from the schema
        /// </summary>
        public string ColumnName { get; internal set; } = "NA";

        /// <summary>
        /// The SQL data type for the column
        /// </summary>
        public string SQLDataType { get; set; } = "";

        /// <summary>
        /// New columns start with a size of 30 until the schema or the caller sets one.
        /// </summary>
        private long _ColumnSize = 30;

        internal UPSColumn(SQLSchemaAPIKey oKey, UPSTable oParent, string columnName)
        {//------------------------------------------
            MyKey = oKey;
            oVB = MyKey.oVB;
            ParentTable = oParent;
            TableName = oParent.TableName;
            ColumnName = columnName;
        }
        
        /// <summary>
        /// This constructor keeps the same parent table as the source and does not copy errors.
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
        /// Key of the column for internal matching use.
        /// </summary>
        public string Key
        {//--------------------
            get
            {//--------------
                // The key joins the upper case table and column names with a dot, for example
                // UPS_SEGMENT_PID_A.PID_F3_C0.
                return TableName.ToUpper() + "." + ColumnName.ToUpper();
            }
        }

        /// <summary>
        /// Indicates whether the column exists or not.
        /// </summary>
        public bool Exists { get; internal set; } = false;

        /// <summary>
        /// The ordinal position of the column in the table.
        /// </summary>
        public int OrdinalPosition { get; set; } = 0;

        /// <summary>
        /// The corresponding base data type we use internally.
        /// </summary>
        public DBBaseDataTypeEnum BaseDataType { get; set; }

        /// <summary>
        /// The size of the column. If set to 0 or negative, then if the column exists, the maximum size will be used for the column.
        /// <para></para>
        /// NOTE: If you override the size of an existing column to smaller than the existing size, nothing will happen. If you attempt to insert data that is longer than the corresponding column, the API will truncate the data to fit the existing table.
        /// </summary>
        public long ColumnSize
        {//-------------
            get
            {
                return _ColumnSize;
            }
            set
            {//------
                // Sizes above Int32.MaxValue are limited to Int32.MaxValue, so that value is both
                // the largest size and the marker for unlimited.
                if (value > Int32.MaxValue)
                {//---------------
                    _ColumnSize = Int32.MaxValue;
                    return;
                }
                _ColumnSize = value;
            }
        }



        /// <summary>
        /// Returns a duplicate copy of the current UPSColumn class.
        /// </summary>
        /// <returns></returns>
        internal UPSColumn Copy(UPSTable oParent)
        {//---------------------
            // The copy is attached to the given parent table instead of the source column's
            // parent.
            var oNew = new UPSColumn(MyKey, oParent, ColumnName);
            oNew.Exists = Exists;
            oNew.OrdinalPosition = OrdinalPosition;
            oNew.SQLDataType = SQLDataType;
            oNew.BaseDataType = BaseDataType;
            oNew.ColumnSize = ColumnSize;

            return oNew;
        }
    }
}
