using System;
using System.Collections.Generic;
using System.Data;
#pragma warning disable CS1587

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Structure to hold UltraPort Schema details.
    /// <para></para>
    /// </summary>
    public class UPSInfo
    {
        internal SQLSchemaAPIKey MyKey;
        internal VBFunctions oVB;
        internal string SchemaPrefix;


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

        //============= Properties =============

        /// <summary>
        /// Internal ODBC SQL Server Connector
        /// </summary>
        internal SqlServerConnector conn { get; set; }

        /// <summary>
        /// Holds the number and text of the last Exception generated.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        /// <summary>
        /// A sorted list of all the tables that MIGHT contain segment information.
        /// <para></para>
        /// </summary>
        public SortedList<string, UPSTable> AllSchemaTables { get; internal set; } = new SortedList<string, UPSTable>();

        /// <summary>
        /// A sorted list of all UltraPort Schema segment tables.
        /// <para></para>
        /// The object definition for a table is <see cref="UPSTable"/>.
        /// <para></para>
        /// </summary>
        public SortedList<string, UPSTable> SegmentTables { get; internal set; } = new SortedList<string, UPSTable>();

        /// <summary>
        /// The time the schema information was last refreshed.
        /// </summary>
        public DateTime LastUpdated { get; internal set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// The time the last schema load operation was STARTED.
        /// </summary>
        public DateTime LastOperationStarted { get; internal set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// The time the last schema load operation was ENDED.
        /// </summary>
        public DateTime LastOperationEnded { get; internal set; } = DateTime.Now.AddYears(-1);

        #endregion
        //======================== End of Properties for Class UPSInfo ============================

        #region ================== CONSTRUCTORS AND INITIALIZATION ==================

        /// <summary>
        /// Default Constuctor for the API
        /// </summary>
        public UPSInfo(SQLSchemaAPIKey oKey)
        {//-------------------------------------------
            // The constructor runs Refresh at once, so a new instance has already tried to load
            // and validate the schema and may hold an error in LastException.
            this.MyKey = oKey;
            oVB = MyKey.oVB;
            SchemaPrefix = MyKey.SchemaPrefix;
            conn = MyKey.NewSchemaConnector();
            conn.TransactionRunning += Conn_OnTransactionRunning;
            Refresh();
        }

        /// <summary>
        /// Fires when the schema connector reports a running transaction.
        /// </summary>
        public event EventDelegate TransactionRunning;

        #endregion

        private void Conn_OnTransactionRunning(object sender, EventArgs e)
        {//---------------------------------------------------
            TransactionRunning?.Invoke(sender, e);
        }


        #region ================== PUBLIC PROPERTIES ==================

        /// <summary>
        /// Is True if the schema has been loaded. Otherwise False;
        /// </summary>
        public bool SchemaIsLoaded { get; internal set; } = false;

        /// <summary>
        /// Is True if the SchemaIsLoaded is True, and all necessary tables exist.
        /// Is False otherwise;
        /// </summary>
        public bool SchemaIsValid { get; internal set; } = false;

        internal virtual void Clear()
        {//-------------------------------
            AllSchemaTables.Clear();
            SegmentTables.Clear();
            SchemaIsLoaded = false;
            SchemaIsValid = false;
            ClearErrors();
        }


        /// <summary>
        /// Returns a duplicate copy of the current UPSInfo class.
        /// </summary>
        /// <returns></returns>
        internal UPSInfo Copy()
        {//--------------------
            // Building the copy goes through the constructor, so it opens a connection and reloads
            // the schema before the lists below are filled in.
            var oNew = new UPSInfo(MyKey);
            oNew.AllSchemaTables.Clear();
            oNew.SegmentTables.Clear();
            oNew.LastException.SetException(LastException);
            oNew.SchemaIsLoaded = SchemaIsLoaded;
            oNew.SchemaPrefix = SchemaPrefix;

            // Tables are read by index from AllSchemaTables, and the count comes from the same
            // list.
            for (int I = 0; I < AllSchemaTables.Count; I++)
            {//---------------------
                UPSTable oTable = AllSchemaTables.Values[I];
                UPSTable oTableNew = oTable.Copy();
                oNew.AllSchemaTables.Add(oTableNew.Key, oTableNew);
                if (oTable.IsSegmentDataTable)
                {
                    oNew.SegmentTables.Add(oTableNew.Key, oTableNew);
                }
            }

            return oNew;
        }





        #endregion



        #region ================== PRIVATE PROPERTIES ==================

        /// <summary>
        /// Grabs the segment name from a table name.
        /// </summary>
        /// <param name="sColumnName"></param>
        /// <returns></returns>
        string ParseOutSegmentNameFromTblName(string sColumnName)
        {//-------------------------------------------------------
            string sCharacter = "_";
            return sColumnName.Split(sCharacter[0])[2];
        }

        /// <summary>
        /// Escapes a value for use inside a quoted SQL string literal.
        /// </summary>
        /// <param name="sValue"></param>
        /// <returns></returns>
        private static string SqlLiteral(string sValue)
        {//-------------------------------------------------------
            return (sValue ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }


        #endregion

        #region ==================  PUBLIC METHODS ==================


        /// <summary>
        /// Calculates the time it took to load the schema tables.
        /// </summary>
        public TimeSpan LastOperationTS
        {//-------------------------------
            get
            {
                return (LastOperationEnded - LastOperationStarted);
            }
        }


        /// <summary>
        /// This method will clear all lists and tables, and re-load the all schema information.
        /// </summary>
        internal virtual bool Refresh()
        {
            // Each refresh starts from empty lists and cleared errors, so a failed reload leaves
            // no tables from an earlier load.
            ClearErrors();
            LastUpdated = DateTime.Now;
            LastOperationStarted = DateTime.Now;
            Clear();
            
            // A key that is not runnable stops the load before any connection is opened, and its
            // error is copied here.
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
                

                var oDTList = new SortedList<string, DataTable>();

                //============ get blank tables ===============
                string sTableName = SchemaPrefix + "_SchemaMaster";
                // The condition 1 > 2 is never true, so the query returns only the column layout
                // of the master table with no rows.
                string sSQL = "Select * From " + sTableName + " Where 1 > 2";
                DataTable oBlankDT = conn.OpenSQLDataTable(sSQL, sTableName, false);
                // A result with no columns is treated as a failed query, because the connector
                // gives back an empty table instead of throwing.
                if (oBlankDT.Columns.Count == 0)
                {
                    LastException.SetException(conn.LastException.Copy());
                    conn.CloseConnection();
                    LastOperationEnded = DateTime.Now;
                    return false;
                }
                // Keys are upper case so that later lookups match whatever case the database uses
                // for table names.
                oDTList.Add(sTableName.ToUpper(), oBlankDT.Copy());


                //============  get blank segment tables ==============
                sSQL = "Select TABLE_NAME, COLUMN_NAME From INFORMATION_SCHEMA.COLUMNS " +
                             "WHERE TABLE_SCHEMA = '" +
                             SqlLiteral(MyKey.Catalog) +
                             "' AND COLUMN_NAME = 'MessageID' AND TABLE_NAME LIKE '" +
                             SqlLiteral(SchemaPrefix) + "_%' ORDER BY TABLE_NAME;";
                oBlankDT = conn.OpenSQLDataTable(sSQL, "INFORMATION_SCHEMA", false);
                DataView oView = oBlankDT.DefaultView;
                for (int I = 0; I < oView.Count; I++)
                {//-----------------------------------
                    string sKey = oVB.StringFromDB(oView[I]["TABLE_NAME"]);
                    // Limit 0 (Top 0 on SQL Server, which 015 reaches through this engine) returns the
                    // columns without rows. The table name is joined in directly and is not quoted.
                    if (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC)
                        sSQL = "Select Top 0 * From " + sKey + ";";
                    else
                        sSQL = "Select * From " + sKey + " Order By MessageID Limit 0;";
                    DataTable oDT = conn.OpenSQLDataTable(sSQL, sKey, false);
                    if (oDT.Columns.Count > 0)
                    {
                        oDTList.Add(sKey.ToUpper(), oDT.Copy());
                    }
                }



                // The rows are ordered by table and then by ordinal position, so all columns of
                // one table come together and the table change test below starts each table only
                // once.
                sSQL = "Select * From INFORMATION_SCHEMA.COLUMNS" +
                             " WHERE TABLE_SCHEMA = '" +
                             SqlLiteral(MyKey.Catalog) + "' AND TABLE_NAME LIKE '" +
                             SqlLiteral(SchemaPrefix) +
                             "_%' " +
                             " Order By Table_Name, Ordinal_Position;";
                var oDS = conn.OpenSQLQuery(sSQL, "INFORMATION_SCHEMA", false);
                if (oDS.Tables.Count == 0)
                {
                    LastException.SetException(conn.LastException.Copy());
                    conn.CloseConnection();
                    LastOperationEnded = DateTime.Now;
                    return false;
                }

                oView = oDS.Tables["INFORMATION_SCHEMA"].DefaultView;


                // This is a start marker that no upper case table key can equal, so the first row
                // always starts a new table.
                string sLastTableName = "XXYYXXN.... ? $";
                // For example, a prefix of ups gives UPS_SEGMENT_, so a table UPS_SEGMENT_PID_A
                // counts as a segment table with the name PID.
                string ksSegmentTableIdentifier = SchemaPrefix.ToUpper() + "_SEGMENT_";
                UPSTable oTable = null;
                for (int I = 0; I < oView.Count; I++)
                {//---------------------
                    int iPos;
                    string sTableName2 = oVB.StringFromDB(oView[I]["TABLE_NAME"]);
                    string sTableKey = sTableName2.ToUpper();

                    iPos = oDTList.IndexOfKey(sTableKey);
                    // Columns that belong to tables without a blank layout are skipped completely.
                    if (iPos >= 0)
                    {//----------------------------------------
                        string sColumnName = "";
                        UPSColumn oColumn;
                        if (sTableKey != sLastTableName)
                        {//---------------------------
                            sLastTableName = sTableKey;
                            oTable = new UPSTable(this, sTableName2);
                            oTable.Exists = true;
                            DataTable oDTRow = oDTList.Values[iPos];
                            if (oDTRow.Columns.Count == 0)
                            {
                                LastException.SetException(conn.LastException.Copy());
                                conn.CloseConnection();
                                LastOperationEnded = DateTime.Now;
                                return false;
                            }
                            oTable.BlankDT = oDTRow;
                            AllSchemaTables.Add(oTable.Key, oTable);
                            // The match must be at position 0, so the identifier has to start the
                            // table key.
                            if (sTableKey.IndexOf(ksSegmentTableIdentifier) == 0)
                            {
                                oTable.IsSegmentDataTable = true;
                                // The segment name is the third part after splitting on
                                // underscores. A prefix that itself contains an underscore moves
                                // that part.
                                oTable.SegmentName = ParseOutSegmentNameFromTblName(sTableKey);
                                SegmentTables.Add(oTable.Key, oTable);
                            }
                        }

                        sColumnName = oVB.StringFromDB(oView[I]["COLUMN_NAME"]);
                        oColumn = new UPSColumn(MyKey, oTable, sColumnName);
                        oColumn.Exists = true; // Setting it in case the user copies the class.
                        oColumn.SQLDataType = oVB.StringFromDB(oView[I]["DATA_TYPE"]);
                        // Int32.Parse throws on an empty or non numeric value, and the catch below
                        // turns that into a failed refresh.
                        oColumn.OrdinalPosition = Int32.Parse(oVB.StringFromDB(oView[I]["ORDINAL_POSITION"]));
                        switch (oColumn.SQLDataType.ToUpper())
                        {//--------------------
                            case "VARCHAR":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                oColumn.ColumnSize = Int64.Parse(conn.DBString(oView[I]["CHARACTER_MAXIMUM_LENGTH"]));
                                // A negative maximum length is stored as Int32.MaxValue, which is
                                // treated here as an unlimited size.
                                if (oColumn.ColumnSize < 0)
                                {
                                    oColumn.ColumnSize = Int32.MaxValue;
                                }

                                break;
                            case "NVARCHAR":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                oColumn.ColumnSize = Int64.Parse(conn.DBString(oView[I]["CHARACTER_MAXIMUM_LENGTH"]));
                                if (oColumn.ColumnSize < 0)
                                {
                                    oColumn.ColumnSize = Int32.MaxValue;
                                }

                                break;
                            case "TEXT":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                                oColumn.ColumnSize = Int64.Parse(conn.DBString(oView[I]["CHARACTER_MAXIMUM_LENGTH"]));
                                if (oColumn.ColumnSize < 0)
                                {
                                    oColumn.ColumnSize = Int32.MaxValue;
                                }

                                break;
                            case "LONGTEXT":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                                oColumn.ColumnSize = Int64.Parse(conn.DBString(oView[I]["CHARACTER_MAXIMUM_LENGTH"]));
                                if (oColumn.ColumnSize < 0)
                                {
                                    oColumn.ColumnSize = Int32.MaxValue;
                                }

                                break;
                            case "IMAGE":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                                oColumn.ColumnSize = Int32.MaxValue;
                                break;
                            case "BINARY":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_BlobText;
                                oColumn.ColumnSize = Int32.MaxValue;
                                break;
                            case "INT":
                            case "NUMERIC":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_Numeric;
                                // Numeric and date columns get a fixed size of 50, since character
                                // lengths do not apply to them.
                                oColumn.ColumnSize = 50;
                                break;
                            case "DATE":
                            case "DATETIME":
                                oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_Date;
                                oColumn.ColumnSize = 50;
                                break;
                            // For unknown types, the first column that has a value decides the
                            // kind: a character length means string, a numeric precision means
                            // numeric, a datetime precision means date. If none has a value, the
                            // column is a string of unlimited size.
                            default:
                                //------------- nothing matched above. try a few things --------------
                                string sSize = conn.DBString(oView[I]["CHARACTER_MAXIMUM_LENGTH"]);
                                if (sSize.Length == 0)
                                {
                                    sSize = conn.DBString(oView[I]["NUMERIC_PRECISION"]);
                                    if (sSize.Length == 0)
                                    {
                                        sSize = conn.DBString(oView[I]["DATETIME_PRECISION"]);
                                        if (sSize.Length == 0)
                                        {
                                            oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                            oColumn.ColumnSize = Int32.MaxValue;
                                        }
                                        else
                                        {
                                            oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_Date;
                                            oColumn.ColumnSize = 50;
                                        }
                                    }
                                    else
                                    {
                                        oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_Numeric;
                                        oColumn.ColumnSize = 50;
                                    }
                                }
                                else
                                {
                                    oColumn.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                    oColumn.ColumnSize = Int64.Parse(sSize);
                                    if (oColumn.ColumnSize < 0)
                                    {
                                        oColumn.ColumnSize = Int32.MaxValue;
                                    }

                                }

                                break;
                        }

                        oTable.UPSColumns.Add(oColumn.Key, oColumn);
                    }
                }
                // The connection is closed before Validate, because validation only reads the
                // loaded lists.
                conn.CloseConnection();
                SchemaIsLoaded = true;
                bool bIsValid = Validate();
                LastOperationEnded = DateTime.Now;

                return bIsValid;
            }
            catch (Exception e)
            {
                conn.CloseConnection();
                // Any exception during the load closes the connection and makes Refresh return
                // false. Tables added before the failure stay in the lists.
                LastException.SetException(e.Message, "SchemaInfo.Refresh()", 431209);
                LastOperationEnded = DateTime.Now;
            }


            return false;
        }


        /// <summary>
        /// Indicates if the loaded schema is usable for use with the UltraPortHL7 API.
        /// </summary>
        /// <returns></returns>
        public bool Validate()
        {//------------------------------
            SchemaIsValid = false;
            var sbMsg = new System.Text.StringBuilder("");
            // Validation fails if no segment tables were found, even when the schema loaded.
            if (!SchemaIsLoaded || SegmentTables.Count == 0)
            {//---------------------
                SetException("Schema Information Not Loaded", "UPSInfo.IsValid~", 3245);
                return false;
            }

            // The master, manifest, error and HL7 data tables are looked up in AllSchemaTables.
            // MSH and PID are looked up in SegmentTables, so they must also pass the segment
            // prefix test.
            string sKey = SchemaPrefix + "_SchemaMaster";
            if (AllSchemaTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            sKey = SchemaPrefix + "_MessageManifest";
            if (AllSchemaTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            sKey = SchemaPrefix + "_MessageErrors";
            if (AllSchemaTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            sKey = SchemaPrefix + "_HL7Data";
            if (AllSchemaTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            sKey = SchemaPrefix + "_Segment_MSH_A";
            if (SegmentTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            sKey = SchemaPrefix + "_Segment_PID_A";
            if (SegmentTables.IndexOfKey(sKey.ToUpper()) < 0)
            {//--------------
                sbMsg.Append("Missing Mandatory Table [" + sKey + "]" + Environment.NewLine);
            }
            // All missing tables are gathered into one message so a single call reports every gap.
            if (sbMsg.ToString().Length > 0)
            {//--------------
                LastException.SetException(sbMsg.ToString(), "IsValid~", 320054);
                return false;
            }

            SchemaIsValid = true;
            return SchemaIsValid;
        }

        /// <summary>
        /// Method returns a list containing True for segment tables which exist in the schema, and False for those which do not exist.<br></br>
        /// Matches are made on the HL7 segment name supplied.
        /// <para></para>
        /// The return is always a list. So it won't be NULL.
        /// </summary>
        /// <param name="segmentsToCheck"></param>
        /// <returns></returns>
        public List<bool> SegmentsExistInSchema(List<string> segmentsToCheck)
        {//----------------------------------------------------------
            var oResult = new List<bool>();

            if (!SchemaIsLoaded)
            {//-----------------
                // When the schema is not loaded, the result still has one false entry for each
                // name, so it lines up with the input.
                for (int I = 0; I < segmentsToCheck.Count; I++)
                {//--------------------------
                    oResult.Add(false);
                }
                SetException("Schema Not Loaded. Try Refresh()", "SegmentExistsInSchema()", 340912);
                return oResult;
            }

            for (int I = 0; I < segmentsToCheck.Count; I++)
            {//--------------------------
                string sKey = segmentsToCheck[I];
                oResult.Add(SegmentExistsInSchema(sKey));
            }

            // Errors are cleared only on success, which also drops any error left from earlier
            // calls.
            ClearErrors();
            return oResult;
        }

        /// <summary>
        /// Checks if a segment (such as OBX, or PID) exists in the schema.
        /// </summary>
        /// <param name="segmentName"></param>
        /// <returns></returns>
        public bool SegmentExistsInSchema(string segmentName)
        {//----------------------------------------------------------
            if (!SchemaIsLoaded)
            {//-----------------
                SetException("Schema Not Loaded. Try Refresh()", "SegmentExistsInSchema()", 340912);
                return false;
            }

            // Only the A table is checked. For example, PID with prefix ups looks up
            // UPS_SEGMENT_PID_A.
            string sKey = SchemaPrefix.ToUpper() + "_SEGMENT_" + segmentName.ToUpper() + "_A";
            ClearErrors();
            if (SegmentTables.IndexOfKey(sKey) < 0)
            {//-------------------------------
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns a UPSTable class for the specified table.
        /// <para></para>
        /// If the specified table does not exist in the schema, the class will instanciatet but with Exists = false; and IsLoaded = false.
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public UPSTable GetSchemaTable(string tableName)
        {//-------------------------------------------
            int iPos = AllSchemaTables.IndexOfKey(tableName.ToUpper());
            if (iPos < 0)
            {//------------
                // An unknown table gives a new object with Exists false and no columns. It is not
                // added to the lists.
                return new UPSTable(this, tableName);
            }
            return AllSchemaTables.Values[iPos];
        }

        /// <summary>
        /// Returns a UPSHL7SegmentTables class for the specified table. 
        /// <para></para>
        /// You can check the individual table objects to see if a table exists.
        /// </summary>
        /// <param name="segmentName"></param>
        /// <returns></returns>
        public UPSHL7SegmentTables GetUPSHL7SegmentTables(string segmentName)
        {//--------------------------------------------------
            // These keys use the upper case prefix, since SegmentTables keys are upper case.
            string sKeyA = MyKey.SchemaPrefix.ToUpper() + "_SEGMENT_" + segmentName.ToUpper() + "_A";
            string sKeyB = MyKey.SchemaPrefix.ToUpper() + "_SEGMENT_" + segmentName.ToUpper() + "_B";


            int iPos = SegmentTables.IndexOfKey(sKeyA);
            if (iPos < 0)
            {//-------------------
                var oTableA = new UPSTable(this, sKeyA);
                var oTableB = new UPSTable(this, sKeyB);
                return new UPSHL7SegmentTables(oTableA, oTableB, segmentName.ToUpper());
            }

            int iPosB = SegmentTables.IndexOfKey(sKeyB); // it's ok if this is < 0; 
            // Tables that are found are returned as copies, so callers can change them without
            // touching the loaded schema.
            UPSTable oTableA1 = SegmentTables.Values[iPos].Copy();
            UPSTable oTableB1;
            if (iPosB < 0)
            {
                oTableB1 = new UPSTable(this, sKeyB);
            }
            else
            {
                oTableB1 = SegmentTables.Values[iPosB].Copy();
            }

            return new UPSHL7SegmentTables(oTableA1, oTableB1, segmentName.ToUpper());
        }


        #endregion
    }
}
