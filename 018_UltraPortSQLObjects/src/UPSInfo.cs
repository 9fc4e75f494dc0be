using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Text;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// UPSInfo - Raw UltraPort schema information
    /// </summary>
    public class UPSInfo
    {
        #region "PrivateClassMembers"
        internal SQLSchemaAPIKey MyKey;
        internal VBFunctions oVB;
        internal string SchemaPrefix;

        #endregion

        #region "basic class interface properties and methods"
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
        /// Read Only. SqlServerConnector object to the UltraPort database. Accessed through SQLSchemaAPIKey
        /// </summary>
        internal SqlServerConnector conn { get; set; } = null;
        /// <summary>
        /// Contains the exception information if there is a problem accessing the properties of this object.
        /// </summary>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        public HTException LastException { get; private set; } = new HTException();

        /// <summary>
        /// Sorted List of key(string) / Value (UPSTable) pairs for the complete database schema supporting this soluti
        /// </summary>
        public SortedList<string, UPSTable> AllSchemaTables { get; internal set; } = new SortedList<string, UPSTable>();

        /// <summary>
        /// Sorted List of key(string) / Value (UPSTable) pairs for the segments defined in the current schema. Only includes the _A tables.
        /// </summary>
        public SortedList<string, UPSTable> SegmentTables { get; internal set; } = new SortedList<string, UPSTable>();

        /// <summary>
        /// DateTime this object was last updated from the DB. Read only.
        /// </summary>
        public DateTime LastUpdated { get; internal set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// DateTime the last refresh operation started.
        /// </summary>
        public DateTime LastOperationStarted { get; internal set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// DateTime the last refresh operation ended.
        /// </summary>
        public DateTime LastOperationEnded { get; internal set; } = DateTime.Now.AddYears(-1);

        #endregion

        /// <summary>
        /// Creates the schema information object and loads the schema from the database.
        /// </summary>
        /// <param name="oKey">Constructed SQLSchemaAPIKey that points to the right database.</param>
        public UPSInfo(SQLSchemaAPIKey oKey)
        {
            // The key supplies the connector, helper functions and table-name prefix. The
            // constructor calls Refresh, so building this object always queries the database.
            MyKey = oKey;
            oVB = MyKey.oVB;
            SchemaPrefix = MyKey.SchemaPrefix;

            conn = MyKey.NewSchemaConnector();
            // Connector activity is re-raised through this object's TransactionRunning event, so
            // callers only need to subscribe here.
            conn.TransactionRunning += this.Conn_OnTransactionRunning;
            Refresh();
        }

        /// <summary>
        /// Event triggered when a SQL operation is running on the persistence layer.
        /// </summary>
        public event EventDelegate TransactionRunning;

        private void Conn_OnTransactionRunning(object sender, EventArgs e)
        {
            // The null check stops a NullReferenceException when nobody has subscribed.
            if (TransactionRunning != null)
            {
                TransactionRunning(sender, e);
            }
        }

        /// <summary>
        /// True once the schema has been loaded from the persistence layer.
        /// </summary>
        public bool SchemaIsLoaded { get; internal set; } = false;

        /// <summary>
        /// True once information has been validated.
        /// </summary>
        /// <returns>True if validation is ok.</returns>
        public bool SchemaIsValid { get; internal set; } = false;

        /// <summary>
        /// Clears the AllSchemaTables information and clears any error/exception information.
        /// </summary>
        internal virtual void Clear()
        {
             // Both lists are emptied, so SegmentTables never keeps entries that are gone from
             // AllSchemaTables.
             AllSchemaTables.Clear();
             SegmentTables.Clear();
            SchemaIsLoaded = false;
            SchemaIsValid = false;
            ClearErrors();
        }

        /// <summary>
        /// The new instance comes from the constructor, which runs its own Refresh against the
        /// database before the values below are copied in.
        /// </summary>
        internal UPSInfo Copy()
        {
            UPSInfo cp = new UPSInfo(MyKey);
            cp.LastException.SetException(this.LastException);
            cp.SchemaIsLoaded = this.SchemaIsLoaded;
            cp.SchemaPrefix = this.SchemaPrefix;
            cp.AllSchemaTables.Clear();
            cp.SegmentTables.Clear();
            for (var i = 0; i < AllSchemaTables.Count; i++)
            {
                var source = AllSchemaTables.Values[i];
                var newtable = source.Copy();
                cp.AllSchemaTables.Add(newtable.Key, newtable);
                if(source.IsSegmentDataTable  ){
                    cp.SegmentTables.Add(newtable.Key, newtable);
                }
            }

            return cp;
        }

        /// <summary>
        /// Takes the third underscore-separated piece, for example "UP_SEGMENT_PID_A" gives "PID".
        /// A prefix that contains an underscore moves the pieces along. A name with fewer than
        /// three pieces throws IndexOutOfRangeException.
        /// </summary>
        private string ParseOutSegmentNameFromTblName(string sColumnName)
        {
            string sKey = "_";
            return sColumnName.Split(sKey.ToCharArray())[2];
        }

        /// <summary>
        /// Duration of the last refresh operation.
        /// </summary>
        public TimeSpan LastOperationTS
        {
            get
            {
                // Before any refresh, both times hold the same one-year-back default, so the
                // duration is only meaningful after Refresh has run.
                return LastOperationEnded - LastOperationStarted;
            }
        }

        /// <summary>
        /// Attempts to refresh the information in the schema table UPSInfo.Refresh()
        /// </summary>
        /// <returns></returns>
        internal virtual bool Refresh()
        {
            ClearErrors();
            LastUpdated = DateTime.Now;
            LastOperationStarted = DateTime.Now;

            // Clear sets SchemaIsLoaded to false, so every early return below leaves the schema
            // marked as not loaded. In SchemaTrainer this Clear is the override, which also
            // empties the trainer lists.
            Clear();
            // The key's own error is copied so callers see why the key cannot run.
            if (!MyKey.IsRunnable)
            {
                LastException.SetException(MyKey.LastException.Copy());
                LastOperationEnded = DateTime.Now;
                return false;
            }

            try
            {
                if (!conn.OpenConnection())
                {
                    LastException.SetException(conn.LastException.Copy());
                    conn.CloseConnection();
                    LastOperationEnded = DateTime.Now;
                    return false;
                }

                //Get something and set it to a variable to make sure the schema prefix is valid
                string sSQL = "Select * From " + SchemaPrefix + "_SchemaMaster" + " Where 1 > 2";

                // "Where 1 > 2" returns no rows. The query only proves that the prefixed
                // SchemaMaster table can be read.
                DataSet ds = conn.OpenSQLQuery(sSQL, SchemaPrefix + "_SchemaMaster", false);
                if (ds.Tables.Count == 0)
                {
                    //error
                    LastException.SetException(conn.LastException.Copy());
                    conn.CloseConnection();
                    LastOperationEnded = DateTime.Now;
                    return false;
                }

                // In LIKE, "_" matches any single character, so this picks up the prefix followed
                // by any character. The ORDER BY keeps each table's columns together and in
                // ordinal order, and the loop below depends on that grouping.
                sSQL = "Select* From INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" + SchemaPrefix.Replace("'", "''") + "_%'  Order By Table_Name, Ordinal_Position;";
                ds.Clear();
                ds = conn.OpenSQLQuery(sSQL, "INFORMATION_SCHEMA", false);

                if (ds.Tables.Count == 0)
                {
                    //error
                    LastException.SetException(conn.LastException.Copy());
                    conn.CloseConnection();
                    LastOperationEnded = DateTime.Now;
                    return false;
                }
                                
                DataView dv = ds.Tables["INFORMATION_SCHEMA"].DefaultView;
                //Identifier to simulate ties between DataRow matches. "xxyyxxn.... ?$";
                string lastTable = "XXYYXXN.... ? $";

                // Segment tables are recognised by the uppercase prefix plus "_SEGMENT_", for
                // example "UP_SEGMENT_PID_A".
                string segKey = SchemaPrefix.ToUpper() + "_SEGMENT_";
                int i;
                UPSTable oTable = null;
                
                for (i = 0; i < dv.Count; i++)
                {
                    string tableName = oVB.StringFromDB(dv[i]["TABLE_NAME"]);
                    string tableKey = tableName.ToUpper();
                    // A new UPSTable is created only when the table name changes. This works only
                    // because the rows are sorted by table name.
                    if (tableKey != lastTable)
                    {
                        lastTable = tableKey;
                        oTable = new UPSTable(this, tableName);
                        oTable.Exists = true;

                        //Load the "empty" DataTable Schema for future reference.
                        string tableSQL = "Select Top 0 * From " + oTable.TableName + ";";
                        // "Top 0" returns the column structure with no data. It is kept in BlankDT
                        // as a template.
                        DataTable dt = conn.OpenSQLDataTable(tableSQL, oTable.TableName, false);
                        // A table that returns no columns is treated as a failure, and the whole
                        // refresh stops.
                        if (dt.Columns.Count == 0)
                        {
                            //error
                            LastException.SetException(conn.LastException.Copy());
                            conn.CloseConnection();
                            LastOperationEnded = DateTime.Now;
                            return false;
                        }
                        oTable.BlankDT = dt;

                        AllSchemaTables.Add(oTable.Key, oTable);
                        // IndexOf == 0 means the key starts with segKey. Both strings are
                        // uppercase.
                        if (tableKey.IndexOf(segKey) == 0)
                        {
                            oTable.IsSegmentDataTable = true;
                            oTable.SegmentName = ParseOutSegmentNameFromTblName(tableKey);
                            SegmentTables.Add(oTable.Key, oTable);
                        }
                    }
                    string colName = oVB.StringFromDB(dv[i]["COLUMN_NAME"]);
                    UPSColumn oCol = new UPSColumn(MyKey, oTable, colName);

                    oCol.Exists = true;
                    oCol.SQLDataType = oVB.StringFromDB(dv[i]["DATA_TYPE"]);
                    // ORDINAL_POSITION is parsed with int.Parse, so a non-numeric value throws and
                    // lands in the catch below.
                    oCol.OrdinalPosition = int.Parse(oVB.StringFromDB(dv[i]["ORDINAL_POSITION"]));

                    //Handle the BDT / UltraPort Base data types

                    switch (oCol.SQLDataType.ToUpper()) {

                        case "VARCHAR":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                            // SQL Server reports -1 for (MAX) columns, so any negative length
                            // becomes Int32.MaxValue, meaning unlimited.
                            oCol.ColumnSize = int.Parse(conn.DBString(dv[i]["CHARACTER_MAXIMUM_LENGTH"]));
                            if (oCol.ColumnSize < 0) oCol.ColumnSize = Int32.MaxValue;
                            break;
                        case "NVARCHAR":
                            //Untested* Consider not supporting because UltraPort Tools does not know how to padd this STRING and it is very unlikely we will be implimenting UNICODE support - 6/2017
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                            oCol.ColumnSize = int.Parse(conn.DBString(dv[i]["CHARACTER_MAXIMUM_LENGTH"]));
                            if (oCol.ColumnSize < 0) oCol.ColumnSize = Int32.MaxValue;
                            break;
                        case "TEXT":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                            oCol.ColumnSize = int.Parse(conn.DBString(dv[i]["CHARACTER_MAXIMUM_LENGTH"]));
                            if (oCol.ColumnSize < 0) oCol.ColumnSize = Int32.MaxValue;
                            break;
                        case "IMAGE":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                            oCol.ColumnSize = int.MaxValue;
                            break;
                        case "BINARY":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                            //SqlDbType.Binary obviously has no AcutalSize
                            oCol.ColumnSize = Int32.MaxValue;
                            break;
                        case "INT":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Numeric;
                            // Numeric and date columns get a nominal size of 50. Their values are
                            // not measured against a length.
                            oCol.ColumnSize = 50;
                            break;
                        case "NUMERIC":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Numeric;
                            oCol.ColumnSize = 50;
                            break;
                        case "DATE":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Date;
                            oCol.ColumnSize = 50;
                            break;
                        case "DATETIME":
                            oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Date;
                            oCol.ColumnSize = 50;
                            break;
                        // For unknown types the checks run in a fixed order: a character length
                        // makes it a string, then a numeric precision makes it numeric, then a
                        // datetime precision makes it a date. With none of them it becomes an
                        // unlimited string.
                        default:
                            /* Probably an exception - Exists to audit change control for new SQL datatypes. Treat as STRING */
                            var test = conn.DBString(dv[i]["CHARACTER_MAXIMUM_LENGTH"]);
                            if (test.Length == 0)
                            {
                                test = conn.DBString(dv[i]["NUMERIC_PRECISION"]);
                                if (test.Length == 0)
                                {
                                    test = conn.DBString(dv[i]["DATETIME_PRECISION"]);
                                    if (test.Length == 0)
                                    {
                                        oCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                        oCol.ColumnSize = Int32.MaxValue;
                                    }
                                    else
                                    {
                                        oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Date;
                                        oCol.ColumnSize = 50;
                                    }

                                }
                                else
                                {
                                    oCol.BaseDataType = DBBaseDataTypeEnum.BDT_Numeric;
                                    oCol.ColumnSize = 50;
                                }

                            }
                            else
                            {
                                oCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                oCol.ColumnSize = int.Parse(test);
                                if (oCol.ColumnSize < 0) oCol.ColumnSize = Int32.MaxValue;
                            }
                            break;
                    }
                    // The column key is "TABLE.COLUMN" in uppercase. A duplicate key would throw
                    // ArgumentException and abort the refresh.
                    oTable.UPSColumns.Add(oCol.Key, oCol);
                }

                conn.CloseConnection();
                // This flag must be set before Validate, because Validate fails whenever
                // SchemaIsLoaded is false.
                SchemaIsLoaded = true;

                bool myisvalid = Validate();
                LastOperationEnded = DateTime.Now;
                return myisvalid;

            }
            catch (System.Exception ex)
            {
                // Any exception closes the connection and reports error 431209. AllSchemaTables
                // may then hold only part of the schema.
                conn.CloseConnection();
                LastException.SetException(ex.Message, "SchemaInfo.Refresh()", 431209);
                LastOperationEnded = DateTime.Now;
                return false;
            }
        }


        /// <summary>
        /// Checks for the mandatory tables. Keys are compared in uppercase because table keys are
        /// stored that way. Every missing table is collected into one message before failing, and a
        /// schema with no segment tables fails at once.
        /// </summary>
        public bool Validate() {
            SchemaIsValid = false;
            StringBuilder failures = new StringBuilder("");
            if (!SchemaIsLoaded || SegmentTables.Count == 0)
            {
                SetException("Schema Information Not Loaded", "UPSInfo.IsValid~", 3245);
                return false;
            }
            string key = SchemaPrefix + "_SchemaMaster";
            if(AllSchemaTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }

            key = SchemaPrefix + "_MessageManifest";
            if (AllSchemaTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }
            key = SchemaPrefix + "_MessageErrors";
            if (AllSchemaTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }
            key = SchemaPrefix + "_HL7Data";
            if (AllSchemaTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }
            // The MSH and PID _A tables are looked up in SegmentTables, so they must also match
            // the segment naming pattern.
            key = SchemaPrefix + "_Segment_MSH_A";
            if (SegmentTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }
            key = SchemaPrefix + "_Segment_PID_A";
            if (SegmentTables.IndexOfKey(key.ToUpper()) < 0)
            {
                failures.Append("Missing Mandatory Table [" + key + "]" + Environment.NewLine);
            }

            if(failures.ToString().Length > 0)
            {
                //Catchall exception.
                SetException(failures.ToString(), "IsValid~", 320054);
                return false;
            }

            SchemaIsValid = true;
            return SchemaIsValid;

        }

        /// <summary>
        /// Returns a list of booleans corresponding to an input list of segment names indercating whether or not the segment exists in the current database.
        /// </summary>
        /// <param name="segmentsToCheck">List of segment names to search for.</param>
        /// <returns>True if the segment table exists.</returns>
        public List<bool> SegmentsExistInSchema(List<string> segmentsToCheck) {
            // The result always has one entry per input name, in the same order. When the schema
            // is not loaded, every entry is false.
            List<bool> exists = new List<bool>();
            if (!SchemaIsLoaded)
            {
                for (int i = 0; i < segmentsToCheck.Count; i++)
                {
                    exists.Add(false);
                }
                SetException("Schema Not Loaded. Try Refresh()", "SegmentExistsInSchema()", 340912);
                return exists;
            }
            for (int i = 0; i < segmentsToCheck.Count; i++)
            {
                var segName = segmentsToCheck[i];
                exists.Add(SegmentExistsInSchema(segName));
            }
            // Errors are cleared on success, so any error left by an individual lookup is dropped.
            ClearErrors();
            return exists;
        }
        /// <summary>
        /// Determintes whether or not a segment exists in the currently defined schema.
        /// </summary>
        /// <param name="segmentName">Segment name to search</param>
        /// <returns>True if the segment table exists.</returns>
        public bool SegmentExistsInSchema(string segmentName) {
            if (!SchemaIsLoaded)
            {
                SetException("Schema Not Loaded. Try Refresh()", "SegmentExistsInSchema()", 340912);
                return false;
            }
            ClearErrors();

            // Only the _A table is checked. A segment whose only table is _B counts as missing.
            string testSegName = SchemaPrefix.ToUpper() + "_SEGMENT_" + segmentName.ToUpper() + "_A";
            
            if(SegmentTables.IndexOfKey(testSegName) < 0)
            {
                //table does not exist
                return false;
            }
            return true; //Table does exist.
        }
        /// <summary>
        /// Returns an empty, generic table if the table is missing or exists.
        /// </summary>
        /// <param name="tableName">Full table name. Case insensitive.</param>
        /// <returns>UPS Table not Exists if there isn't such a table defined.</returns>
        public UPSTable GetSchemaTable(string tableName)
        {
            // When the name is not found, a fresh UPSTable with Exists false is returned, and it
            // is not added to AllSchemaTables.
            int idx = AllSchemaTables.IndexOfKey(tableName.ToUpper());
            if(idx < 0)
            {
                //Not Found
                return new UPSTable(this, tableName);
            }
            return AllSchemaTables.Values[idx];
        }

        /// <summary>
        /// Returns a UPSHL7SegmentTable with Exists set to false if type is not an HL7 Segment defined in the schema.
        /// </summary>
        /// <param name="segmentName">Will automatically uppercase this.</param>
        /// <returns>UPSHL7SegmentTable</returns>
        public UPSHL7SegmentTables GetUPSHL7SegmentTables(string segmentName)
        {
            // If the _A table is missing, both tables come back as empty placeholders, even when
            // the _B table exists.
            string ATableName = MyKey.SchemaPrefix + "_SEGMENT_" + segmentName.ToUpper() + "_A";
            string BTableName = MyKey.SchemaPrefix + "_SEGMENT_" + segmentName.ToUpper() + "_B";
            UPSTable tb;
           
            int idx = SegmentTables.IndexOfKey(ATableName.ToUpper());
            if(idx < 0)
            {
                UPSTable tbA = new UPSTable(this, ATableName);
                tb = new UPSTable(this, BTableName);
                return new UPSHL7SegmentTables(tbA, tb, segmentName.ToUpper());
            }

            int idxb = SegmentTables.IndexOfKey(BTableName.ToUpper());
            // Copies are returned so callers can change columns without altering the cached
            // schema.
            UPSTable tba = SegmentTables.Values[idx].Copy();
            if(idxb < 0)
            {
                tb = new UPSTable(this, BTableName);
            }
            else
            {
                tb = SegmentTables.Values[idxb].Copy();
            }
            return new UPSHL7SegmentTables(tba, tb, segmentName.ToUpper());

        }

    }
}
