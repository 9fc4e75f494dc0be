/*
 * Collects the outcome of a schema training pass from a SchemaTrainer. The constructor copies
 * settings and timings, turns the trainer's missing segment tables and column findings into lists
 * of SQL statements, and may widen the error-log column. GetReport renders those lists as a
 * plain-text report, or the copied exception when training failed. ExecuteAllSuggestions runs the
 * lists in four transactional groups, logging each statement into the prefix's _MessageErrors
 * table, and clears the lists once every group succeeds. The Ignore flags read at construction
 * decide which findings become suggestions and which report sections appear.
 */
namespace UltraPortMySQLOdbcObjects
{
    public class SchemaTrainingResults
    {
        /// <summary>
        /// Copied from the key in the constructor. When false, both ExecuteAllSuggestions overloads
        /// throw and the constructor skips widening the error-message column.
        /// </summary>
        private bool AllowAPIToAlterSchema;

        /// <summary>
        /// When set, each generated CREATE TABLE ends with ENGINE=MyISAM instead of a bare closing
        /// bracket.
        /// </summary>
        private bool ForceMyISAM;

        /// <summary>
        /// When set, BuildLists produces no segment table text or SQL, and MakeFullReport omits the
        /// missing-table section.
        /// </summary>
        private bool IgnoreMissingSegmentTables;

        /// <summary>
        /// When set, MakeFullReport omits the truncation section; BuildLists gates
        /// AlterColumnSuggestions on the trainer's own flag instead.
        /// </summary>
        private bool IgnoreTruncationIssues;

        /// <summary>
        /// When set, MakeFullReport omits the missing-column section; BuildLists checks the
        /// trainer's flag directly when filling AddColumnSuggestions.
        /// </summary>
        private bool IgnoreMissingDataColumns;

        private string VendorDisplayName;

        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError
        {
            get{ return LastException.HasException();}
            private set { }
        }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }

        public string LastError
        {
            get{ return LastException.ExceptionMessage;}
        }

        /// <summary>
        /// The initializer runs before the constructor body, so the constructor can copy the
        /// trainer's exception into it; GetReport's error branch reads it back.
        /// </summary>
        public HTException LastException {get; private set;} = new HTException();


        /// <summary>
        /// Defaults to 1, but the constructor overwrites it with the trainer's pass number.
        /// </summary>
        public int PassNumber
        {
            get;
            internal set;
        } = 1;

        /// <summary>
        /// Platform newline used in report text; generated SQL uses oVB.VBCrLf instead.
        /// </summary>
        string nl = System.Environment.NewLine;


        string SchemaEngineVersion = "";

        string ServerName = "";

        string DatabaseName = "";

        string SchemaPrefix = "";

        /// <summary>
        /// Width of the ErrorMessage column in the _MessageErrors table. ExecuteAllSuggestions
        /// passes this minus 50 as the length to oVB.Mid for each logged statement, which is 998 at
        /// the default. After a successful widening it becomes int.MaxValue.
        /// </summary>
        long ErrorMessageColumnSize = 1048;

        string Report
        {
            get;
            set;
        } = "";

        /// <summary>
        /// Text entries, each ending in a newline, for segments missing an A table or only a B
        /// table; filled only when IgnoreMissingSegmentTables is false.
        /// </summary>
        public System.Collections.Generic.List<string> HL7SegmentsWithMissingTables
        {
            get;
            internal set;
        } = new System.Collections.Generic.List<string>();

        /// <summary>
        /// CREATE TABLE and CREATE UNIQUE INDEX statements for segments lacking both tables, four
        /// entries per segment.
        /// </summary>
        public System.Collections.Generic.List<string> AddSegmentSuggestions
        {
            get;
            internal set;
        } = new System.Collections.Generic.List<string>();

        /// <summary>
        /// Two entries, table then index, per segment that has an A table but lacks the B table.
        /// </summary>
        public System.Collections.Generic.List<string> AddSegmentBSuggestions
        {
            get;
            internal set;
        } = new System.Collections.Generic.List<string>();

        public System.Collections.Generic.List<string> AddColumnSuggestions
        {
            get;
            internal set;
        } = new System.Collections.Generic.List<string>();

        public System.Collections.Generic.List<string> AlterColumnSuggestions
        {
            get;
            internal set;
        } = new System.Collections.Generic.List<string>();

        /// <summary>
        /// The field assignments come first because BuildLists reads the Ignore flags, ForceMyISAM
        /// and VendorDisplayName from this object; building the lists earlier would see default
        /// values.
        /// </summary>
        internal SchemaTrainingResults(SchemaTrainer oParent, bool success)
        {
            ForceMyISAM = oParent.MyKey.ForceISAMStorage;
            TrainingStarted = oParent.TrainingStarted;
            TrainingEnded = oParent.TrainingEnded;
            IgnoreMissingSegmentTables = oParent.IgnoreMissingSegmentTables;
            IgnoreTruncationIssues = oParent.IgnoreTruncationIssues;
            IgnoreMissingDataColumns = oParent.IgnoreMissingDataColumns;
            SchemaEngineVersion = oParent.MyKey.SchemaEngineVersion;
            TrainingWasSuccessful = success;
            LastException.SetException(oParent.LastException);
            VendorDisplayName = oParent.MyKey.VendorDisplayName;
            PassNumber = oParent.PassNumber;
            ServerName = oParent.MyKey.ServerName;
            AllowAPIToAlterSchema = oParent.MyKey.AllowAPIToAlterSchema;
            DatabaseName = oParent.MyKey.DatabaseName;
            SchemaPrefix = oParent.MyKey.SchemaPrefix;


            BuildLists(oParent);

            // Any exception from the lookup or the ALTER is swallowed, leaving
            // ErrorMessageColumnSize at its last value and the object still usable.
            try
            {
                if (AllowAPIToAlterSchema)
                {
                    // The lookup uses the upper-cased name: a prefix of hl7 gives
                    // HL7_MESSAGEERRORS, and the column key below becomes
                    // HL7_MESSAGEERRORS.ERRORMESSAGE.
                    string key = (SchemaPrefix + "_MessageErrors").ToUpper();
                    if (oParent.AllSchemaTables.IndexOfKey(key) >= 0)
                    {
                        UPSTable t = oParent.AllSchemaTables[key.ToUpper()];
                        string ckey = key + ".ERRORMESSAGE";
                        if (t.UPSColumns.IndexOfKey(ckey) >= 0)
                        {
                            UPSColumn c = t.UPSColumns[ckey];
                            ErrorMessageColumnSize = c.ColumnSize;
                            // Only a known width from 1 to 4999 is widened. The statement is
                            // Varchar(max) on the SQL Server ODBC platform and longtext otherwise.
                            if (ErrorMessageColumnSize > 0 && ErrorMessageColumnSize < 5000)
                            {
                                string sql = oParent.MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "ALTER TABLE " + SchemaPrefix + "_MessageErrors ALTER COLUMN " + c.ColumnName + " Varchar(max) NULL;"
                                    : "ALTER TABLE " + SchemaPrefix + "_MessageErrors MODIFY COLUMN " + c.ColumnName + " longtext NULL;";
                                // ExecuteSQL's boolean result decides the size: on failure the
                                // original width stays in use for ExecuteAllSuggestions.
                                if (oParent.conn.ExecuteSQL(sql))
                                {
                                    ErrorMessageColumnSize = int.MaxValue;
                                }
                            }
                        }
                    }

                }
            }
            catch
            {
            }
        }




        public System.DateTime TrainingEnded
        {
            get;
            internal set;
        }

        public System.DateTime TrainingStarted
        {
            get;
            internal set;
        }

        /// <summary>
        /// Derived on each read from the two copied timestamps; ReportHeader prints its
        /// TotalSeconds.
        /// </summary>
        public System.TimeSpan TrainingTook
        {
            get { return TrainingEnded - TrainingStarted; }
        }

        public bool TrainingWasSuccessful
        {
            get;
            private set;

        }

        private void MakeReport()
        {
            if(!TrainingWasSuccessful)
            {
                MakeErrorReport();
                return;
            }
            MakeFullReport();
        }

        /// <summary>
        /// BuildLists adds four statements per segment missing both tables (A create, A index, B
        /// create, B index) and two per B-only segment, so halving each list counts tables. For
        /// example, one full segment and one B-only segment give 4/2 + 2/2 = 3.
        /// </summary>
        private int missingTables
        {
            get {
                int i;
                if (AddSegmentSuggestions.Count > 0)
                {
                    i = AddSegmentSuggestions.Count / 2;
                }
                else
                {
                    i = 0;
                }
                int i2;
                if (AddSegmentBSuggestions.Count > 0)
                {
                    i2 = AddSegmentBSuggestions.Count / 2;
                }
                else
                {
                    i2 = 0;
                }
                return i + i2;
            }
        }


        /// <summary>
        /// Set by BuildLists to the combined size of all four suggestion lists, e.g. 4 + 2 + 3 + 0
        /// = 9 for one full segment, one B-only segment and three missing columns. It is not reset
        /// when the lists are cleared after execution.
        /// </summary>
        public int TotalSQLSuggestions
        {
            get;
            internal set;
        }

        /// <summary>
        /// Reset to zero at the start of ExecuteAllSuggestions and raised by each group's statement
        /// count only after that group's transaction succeeds.
        /// </summary>
        public int TotalSuggestionsFixed
        {
            get;
            internal set;
        }
     
        /// <summary>
        /// Each section is skipped entirely when its Ignore flag is set. Otherwise it prints either
        /// a none-found line or a count followed by the entries appended as they are, and closes
        /// with a dashed rule.
        /// </summary>
        private void MakeFullReport()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder("");
            sb.Append(ReportHeader());

            int i;
            if (!IgnoreMissingSegmentTables)
            {
                if (missingTables == 0)
                {
                    sb.Append("There were no missing segment data tables detected." + nl);
                }
                else
                {
                    sb.Append(missingTables.ToString() + " missing segment data table[s] detected." + nl);
                    // Lists the human-readable text with one entry per occurrence, including
                    // B-only segments and case variants. The count above comes from the
                    // deduplicated SQL lists, so the count and the number of entries can differ.
                    for (i = 0; i < HL7SegmentsWithMissingTables.Count; i++)
                    {
                        sb.Append(HL7SegmentsWithMissingTables[i]);
                    }
                }
                sb.AppendLine("-----------------------------------------------------------------");
            }

            if (!IgnoreMissingDataColumns)
            {
                if (AddColumnSuggestions.Count == 0)
                {
                    sb.Append("There were no missing segment data columns detected." + nl);
                }
                else
                {
                    sb.Append(AddColumnSuggestions.Count.ToString() + " missing segment data column[s] detected." + nl);
                    for (i = 0; i < AddColumnSuggestions.Count; i++)
                    {
                        sb.Append(AddColumnSuggestions[i]);
                    }
                }
                sb.AppendLine("-----------------------------------------------------------------"); 
            }


            if (!IgnoreTruncationIssues)
            {
                if (AlterColumnSuggestions.Count == 0)
                {
                    sb.Append("There were no truncation issues detected." + nl);
                }
                else
                {
                    sb.Append(AlterColumnSuggestions.Count.ToString() + " truncation issue[s] detected. See suggestion[s] below." + nl);
                    for (i = 0; i < AlterColumnSuggestions.Count; i++)
                    {
                        sb.Append(AlterColumnSuggestions[i]);
                    }
                }
                sb.AppendLine("-----------------------------------------------------------------"); 
            }

            string tmpStr = sb.ToString();
            if(tmpStr.Length > 0)
            {
                sb.Clear();
                sb.Append(tmpStr);
            }
            Report = sb.ToString();
        }


        /// <summary>
        /// Reports the exception copied from the trainer in the constructor, or whatever a later
        /// ExecuteAllSuggestions set, under the common header.
        /// </summary>
        private void MakeErrorReport()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder("");
            sb.Append(ReportHeader());
            string tmpStr = "An exception occurred during the training session. Details are below. " + nl + nl +
                            "Exception Number: " + LastException.ExceptionNumber.ToString() + nl;

            sb.Append(tmpStr);
            sb.AppendLine("In Method: " + LastException.ExceptionMethod);
            sb.AppendLine("Exception Message: " + LastException.ExceptionMessage);

            Report = sb.ToString();
        }

        /// <summary>
        /// The fix counts appear only for a successful pass with at least one suggestion; the
        /// trailing newline separates the header from the sections that follow.
        /// </summary>
        private string ReportHeader()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder("");
            sb.Append("SQL Schema Engine API Training Results" + nl);
            sb.AppendLine("SQL Schema Version: " + SchemaEngineVersion);
            sb.AppendLine("SQL Server: " + ServerName);
            sb.AppendLine("Schema Prefix [" + SchemaPrefix + "] Database [" + DatabaseName + "]");
            sb.AppendLine("Training Pass #: " + PassNumber.ToString());
            sb.AppendLine("Session started at " + TrainingStarted.ToLongTimeString() + " and took " + TrainingTook.TotalSeconds.ToString() + " seconds");
            if (TrainingWasSuccessful)
            {
                sb.AppendLine("Result: Successful!");
                if (TotalSQLSuggestions > 0)
                {
                    sb.AppendLine("Total Suggested SQL Fixes: " + TotalSQLSuggestions.ToString());
                    sb.AppendLine("Total Fixes Applied: " + TotalSuggestionsFixed.ToString());
                }
            }
            else
            {
                sb.AppendLine("Result: Training Session Failed");
            }
            sb.Append(nl);
            return sb.ToString();
        }

        /// <summary>
        /// Rebuilds every list from the trainer in stages. It collects distinct missing segments,
        /// generates CREATE TABLE and index SQL for them, asks each message data column for add or
        /// alter SQL, and finally totals the suggestions.
        /// </summary>
        private void BuildLists(SchemaTrainer U)
        {
            TotalSQLSuggestions = 0;
            TotalSuggestionsFixed = 0;

            HL7SegmentsWithMissingTables.Clear();

            int i;

            System.Collections.Generic.SortedList<string, string> tmpSegmentsList = new System.Collections.Generic.SortedList<string, string>();
            System.Collections.Generic.SortedList<string, string> tmpSegmentsListB = new System.Collections.Generic.SortedList<string, string>();

            if (!IgnoreMissingSegmentTables)
            {
                // Each occurrence adds a text entry, but the SortedList keyed on the upper-cased
                // name keeps one SQL entry per segment, so PID and pid yield two texts and one set
                // of tables. The sorted keys also fix the order of the SQL.
                for (i = 0; i < U.MissingSegmentTables.Count; i++)
                {
                    string aSegment = U.MissingSegmentTables.Values[i];

                    string tmpItem = "The message contained HL7 Segment [" + aSegment + "] for which there are no segment data tables." + nl;
                    tmpItem += "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + VendorDisplayName + " ), add this segment definition and rebuild or repair your SQL Schema Tables." + nl;
                    HL7SegmentsWithMissingTables.Add(tmpItem);
                    if (tmpSegmentsList.IndexOfKey(aSegment.ToUpper()) < 0)
                    {
                        tmpSegmentsList.Add(aSegment.ToUpper(), aSegment);
                    }
                }
                for (i = 0; i < U.MissingSegmentBTables.Count; i++)
                {
                    string aSegment = U.MissingSegmentBTables.Values[i];

                    string tmpItem = "The message contained HL7 Segment [" + aSegment + "] for which there is an 'A' data table defined, however there is no 'B' table and the session indicated that it was needed." + nl;
                    tmpItem += "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + VendorDisplayName + " ), add this segment definition and rebuild or repair your SQL Schema Tables." + nl;
                    HL7SegmentsWithMissingTables.Add(tmpItem);
                    if (tmpSegmentsListB.IndexOfKey(aSegment.ToUpper()) < 0)
                    {
                        tmpSegmentsListB.Add(aSegment.ToUpper(), aSegment);
                    }
                }
            }

            AddSegmentSuggestions.Clear();
            AddSegmentBSuggestions.Clear();
            AddColumnSuggestions.Clear();
            AlterColumnSuggestions.Clear();

            System.Text.StringBuilder sb = new System.Text.StringBuilder("");

            var oVB = U.oVB;

            string pad = "   ";

            string TableName;

            // Per segment the list receives A table, A index, B table, B index in that order, and
            // ExecuteAllSuggestions keeps that order, so each index runs after its table. Names
            // use the upper-cased key: a trainer prefix of hl7 and segment pid give
            // hl7_Segment_PID_A.
            for (i = 0; i < tmpSegmentsList.Count; i++)
            {
                sb.Clear();
                string aSegment = tmpSegmentsList.Keys[i];
                string vResponse;
                TableName = U.SchemaPrefix + "_Segment_" + aSegment + "_A";
                vResponse = "CREATE TABLE " + TableName + " (" + oVB.VBCrLf;
                sb.Append(vResponse);
                vResponse = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                sb.Append(pad + vResponse);
                vResponse = "IDX Int NOT NULL, ";
                sb.Append(pad + vResponse);
                // The A table holds fields 1 to 40, each as a _C0 text column (Varchar(max) on the
                // SQL Server ODBC platform, longtext otherwise) and a _C1 Varchar(25) column. Only
                // the last field omits the trailing comma, so the column list closes cleanly.
                for (int i2 = 1; i2 <= 40; i2++)
                {
                    vResponse = aSegment + "_F" + i2.ToString() + (U.MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "_C0 Varchar(max) NULL, " : "_C0 longtext NULL, ") + oVB.VBCrLf;
                    sb.Append(pad + vResponse);
                    vResponse = aSegment + "_F" + i2.ToString() + "_C1 Varchar(25) NULL";
                    if (i2 < 40)
                    {
                        vResponse += ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        vResponse += " " + oVB.VBCrLf;
                    }
                    sb.Append(pad + vResponse);
                }

                // The closing bracket and optional MyISAM engine clause end the statement; the
                // index goes in as a separate list entry.
                if (ForceMyISAM)
                {
                    sb.Append(") ENGINE=MyISAM;");
                }
                else
                {
                    sb.Append(");");
                }
                AddSegmentSuggestions.Add(sb.ToString());
                sb.Clear();
                vResponse = "Create UNIQUE Index EH_" + aSegment + "1_MSGIDX on " + TableName + "(MessageID, IDX);";
                AddSegmentSuggestions.Add(vResponse);

                sb.Clear();
                TableName = U.SchemaPrefix + "_Segment_" + aSegment + "_B";
                vResponse = "CREATE TABLE " + TableName + " (" + oVB.VBCrLf;
                sb.Append(vResponse);
                vResponse = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                sb.Append(pad + vResponse);
                vResponse = "IDX Int NOT NULL, ";
                sb.Append(pad + vResponse);
                // The B table continues with fields 41 to 60, and its index uses suffix 2, keeping
                // index names distinct from the A table's suffix 1.
                for (int i2 = 41; i2 <= 60; i2++)
                {
                    vResponse = aSegment + "_F" + i2.ToString() + (U.MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "_C0 Varchar(max) NULL, " : "_C0 longtext NULL, ") + oVB.VBCrLf;
                    sb.Append(pad + vResponse);
                    vResponse = aSegment + "_F" + i2.ToString() + "_C1 Varchar(25) NULL";
                    if (i2 < 60)
                    {
                        vResponse += ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        vResponse += " " + oVB.VBCrLf;
                    }

                    sb.Append(pad + vResponse);
                }

                if (ForceMyISAM)
                {
                    sb.Append(") ENGINE=MyISAM;");
                }
                else
                {
                    sb.Append(");");
                }
                AddSegmentSuggestions.Add(sb.ToString());
                sb.Clear();

                vResponse = "Create UNIQUE Index EH_" + aSegment + "2_MSGIDX on " + TableName + "(MessageID, IDX);";
                AddSegmentSuggestions.Add(vResponse);

            }
            // Segments that already have an A table get only the B table and its index. The name
            // comes from the upper-cased list key.
            for (i = 0; i < tmpSegmentsListB.Count; i++)
            {
                sb.Clear();
                string aSegment = tmpSegmentsListB.Keys[i];
                string vResponse;
                TableName = U.SchemaPrefix + "_Segment_" + aSegment + "_B";
                vResponse = "CREATE TABLE " + TableName + " (" + oVB.VBCrLf;
                sb.Append(vResponse);
                vResponse = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                sb.Append(pad + vResponse);
                vResponse = "IDX Int NOT NULL, ";
                sb.Append(pad + vResponse);
                for (int i2 = 41; i2 <= 60; i2++)
                {
                    vResponse = aSegment + "_F" + i2.ToString() + (U.MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "_C0 Varchar(max) NULL, " : "_C0 longtext NULL, ") + oVB.VBCrLf;
                    sb.Append(pad + vResponse);
                    vResponse = aSegment + "_F" + i2.ToString() + "_C1 Varchar(25) NULL";
                    if (i2 < 60)
                    {
                        vResponse += ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        vResponse += " " + oVB.VBCrLf;
                    }
                    sb.Append(pad + vResponse);
                }

                if (ForceMyISAM)
                {
                    sb.Append(") ENGINE=MyISAM;");
                }
                else
                {
                    sb.Append(");");
                }
                AddSegmentBSuggestions.Add(sb.ToString());

                sb.Clear();

                vResponse = "Create UNIQUE Index EH_" + aSegment + "2_MSGIDX on " + TableName + "(MessageID, IDX);";
                AddSegmentBSuggestions.Add(vResponse);
            }

            // A column whose AddColumnSQL throws or returns empty adds nothing. AlterTableSQL is
            // asked only for columns that already exist, and the trainer's Ignore flags are read
            // directly here to gate both lists.
            for (i = 0; i < U.MessageDataColumns.Count; i++)
            {
                string s = "";

                var col = U.MessageDataColumns.Values[i];
                try
                {
                    s = col.AddColumnSQL();
                }
                catch
                {
                    s = "";
                }
                if ((s.Length > 0) & (!U.IgnoreMissingDataColumns))
                {
                    AddColumnSuggestions.Add(s);
                }

                if (col.Exists)
                {
                    {
                        try
                        {
                            s = col.AlterTableSQL();
                        }
                        catch
                        {
                            s = "";
                        }
                        if ((s.Length > 0) & (!U.IgnoreTruncationIssues))
                        {
                            AlterColumnSuggestions.Add(s);
                        }
                    }
                }
            }

            TotalSQLSuggestions = AddSegmentSuggestions.Count + AddSegmentBSuggestions.Count + AlterColumnSuggestions.Count + AddColumnSuggestions.Count;
        }

        public bool HasTruncationIssues
        {
            get{if(AlterColumnSuggestions.Count > 0){return true;}return false;}
        }
        
        public bool HasMissingColumns
        {
            get{if(AddColumnSuggestions.Count > 0){return true;}return false;}
        }
        
        /// <summary>
        /// True when any of the four lists holds a statement. After a fully successful
        /// ExecuteAllSuggestions all lists are cleared, so it turns false.
        /// </summary>
        public bool HasAddressableIssues
        {
            get
            {
                if(AlterColumnSuggestions.Count > 0){ return true;}
                if(AddColumnSuggestions.Count > 0){ return true;}
                if(AddSegmentSuggestions.Count > 0){ return true;}
                if(AddSegmentBSuggestions.Count > 0){ return true;}
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the report on every call, so it reflects the current lists and fix count. After
        /// the suggestions have run successfully, the sections show nothing detected while the
        /// header still shows the totals.
        /// </summary>
        public string GetReport()
        {
            if (TrainingWasSuccessful)
            {
                MakeFullReport();
                return Report;
            }
            MakeErrorReport();
            return Report;
        }

        /// <summary>
        /// Throws, rather than returning false, when the profile forbids schema changes; otherwise
        /// it opens a fresh connector from the key and delegates to the internal overload.
        /// </summary>
        public bool ExecuteAllSuggestions(SQLSchemaAPIKey MyKey)
        {
            ClearErrors();
            if(!AllowAPIToAlterSchema)
            {
                throw new System.Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'");
            }
            var conn = MyKey.NewSchemaConnector();
            return ExecuteAllSuggestions(conn);
        }

        internal bool ExecuteAllSuggestions(SqlServerConnector conn)
        {
            ClearErrors();
            System.Collections.Generic.List<string> tmpSQLList = new System.Collections.Generic.List<string>();
            string ERROR_MessageTable = SchemaPrefix + "_MessageErrors";
            // SQL Server (015 compiles this engine too) has no Now().
            string sqlNow = conn.myKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "GetDate()" : "Now()";
            TotalSuggestionsFixed = 0;
            // Checked again here since, being internal, this overload can be called directly
            // without passing through the public check.
            if (!AllowAPIToAlterSchema)
            {
                throw new System.Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'");
            }
            // A failed connection check copies the connector's exception into LastException and
            // returns false before any statement runs.
            if (!conn.VerifyConnection())
            {
                LastException.SetException(conn.LastException);
                conn.CloseConnection();
                return false;
            }
            string ErrorMessage = "";

            if (AddSegmentSuggestions.Count > 0)
            {
                tmpSQLList.Clear();
                // Each suggestion is followed in the same batch by an insert into the prefix's
                // _MessageErrors table that records it under a new GUID with MessageID
                // 'SchemaTraining()'. The logged text goes through oVB.Mid with a length of
                // ErrorMessageColumnSize minus 50, then through oVB.SQuote.
                for (int i = 0; i < AddSegmentSuggestions.Count; i++)
                {
                    string actualErrorMessage = conn.oVB.SQuote(conn.oVB.Mid(AddSegmentSuggestions[i], 1, (int)(ErrorMessageColumnSize - 50)));
                    string insertSQL = "Insert Into " + ERROR_MessageTable + " (Error_ID,DateLoaded,MessageID,ErrorMessage) VALUES (" + conn.oVB.SQuote(System.Guid.NewGuid().ToString()) + "," + sqlNow + ", 'SchemaTraining()', " + actualErrorMessage + ");";
                    tmpSQLList.Add(AddSegmentSuggestions[i]);
                    tmpSQLList.Add(insertSQL);
                }
                // Each group is one RunTransaction call. A failure sets error 910233 with the
                // connector's message, closes the connection and returns false; groups run by
                // earlier calls are not undone here, and TotalSuggestionsFixed counts only those.
                if (!conn.RunTransaction(tmpSQLList, -1))
                {
                    ErrorMessage = "Error Executing AddMissingSegments  " + conn.LastError;
                    SetException(ErrorMessage, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                TotalSuggestionsFixed += AddSegmentSuggestions.Count;
            }

            // Groups run in a fixed order: full segments, B-only tables, added columns, altered
            // columns.
            if (AddSegmentBSuggestions.Count > 0)
            {
                tmpSQLList.Clear();
                for (int i = 0; i < AddSegmentBSuggestions.Count; i++)
                {
                    string actualErrorMessage = conn.oVB.SQuote(conn.oVB.Mid(AddSegmentBSuggestions[i], 1, (int)(ErrorMessageColumnSize - 50)));
                    string insertSQL = "Insert Into " + ERROR_MessageTable + " (Error_ID,DateLoaded,MessageID,ErrorMessage) VALUES (" + conn.oVB.SQuote(System.Guid.NewGuid().ToString()) + "," + sqlNow + ", 'SchemaTraining()', " + actualErrorMessage + ");";
                    tmpSQLList.Add(AddSegmentBSuggestions[i]);
                    tmpSQLList.Add(insertSQL);
                }
                if (!conn.RunTransaction(tmpSQLList, -1))
                {
                    ErrorMessage = "Error Executing AddMissingSegments  " + conn.LastError;
                    SetException(ErrorMessage, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                TotalSuggestionsFixed += AddSegmentBSuggestions.Count;
            }

            if (AddColumnSuggestions.Count > 0)
            {
                tmpSQLList.Clear();
                for (int i = 0; i < AddColumnSuggestions.Count; i++)
                {
                    string actualErrorMessage = conn.oVB.SQuote(conn.oVB.Mid(AddColumnSuggestions[i], 1, (int)(ErrorMessageColumnSize - 50)));
                    string insertSQL = "Insert Into " + ERROR_MessageTable + " (Error_ID,DateLoaded,MessageID,ErrorMessage) VALUES (" + conn.oVB.SQuote(System.Guid.NewGuid().ToString()) + "," + sqlNow + ", 'SchemaTraining()', " + actualErrorMessage + ");";
                    tmpSQLList.Add(AddColumnSuggestions[i]);
                    tmpSQLList.Add(insertSQL);
                }
                if (!conn.RunTransaction(tmpSQLList, -1))
                {
                    ErrorMessage = "Error Executing AddMissingColumns  " + conn.LastError;
                    SetException(ErrorMessage, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                TotalSuggestionsFixed += AddColumnSuggestions.Count;
            }

            if (AlterColumnSuggestions.Count > 0)
            {
                tmpSQLList.Clear();
                for (int i = 0; i < AlterColumnSuggestions.Count; i++)
                {
                    string actualErrorMessage = conn.oVB.SQuote(conn.oVB.Mid(AlterColumnSuggestions[i], 1, (int)(ErrorMessageColumnSize - 50)));
                    string insertSQL = "Insert Into " + ERROR_MessageTable + " (Error_ID,DateLoaded,MessageID,ErrorMessage) VALUES (" + conn.oVB.SQuote(System.Guid.NewGuid().ToString()) + "," + sqlNow + ", 'SchemaTraining()', " + actualErrorMessage + ");";
                    tmpSQLList.Add(AlterColumnSuggestions[i]);
                    tmpSQLList.Add(insertSQL);
                }
                if (!conn.RunTransaction(tmpSQLList, -1))
                {
                    ErrorMessage = "Error Executing AddMissingColumns  " + conn.LastError;
                    SetException(ErrorMessage, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                TotalSuggestionsFixed += AlterColumnSuggestions.Count;
            }
            // The lists are cleared only after every group has succeeded, so a failed run leaves
            // all of them intact, including groups already run, and a rerun submits those again.
            conn.CloseConnection();
            AlterColumnSuggestions.Clear();
            AddColumnSuggestions.Clear();
            AddSegmentSuggestions.Clear();
            AddSegmentBSuggestions.Clear();
            return true;

        }

    }
}
