/*
 * Turns the state a SchemaTrainer holds after a training pass into a result object. The
 * constructor copies the trainer's settings, timing and exception, then BuildLists converts its
 * missing segments and columns into ready-to-run SQL text held in four suggestion lists. GetReport
 * renders those lists as a plain-text report, or renders the exception when training failed, with
 * a header showing server, database, pass number and timing. ExecuteAllSuggestions is allowed only
 * when AllowAPIToAlterSchema is set; it runs each list as its own transaction, logs every
 * statement into the prefix's _MessageErrors table, and empties the lists only after all of them
 * succeed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.SqlClient;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Only code in this assembly can create an instance, through the internal constructor, from a
    /// finished SchemaTrainer; callers then read its flags, lists and report, and may apply the
    /// suggestions.
    /// </summary>
    public class SchemaTrainingResults
    {

        /// <summary>
        /// Resets the shared LastException so IsError turns false; both ExecuteAllSuggestions
        /// overloads call this first, so a failure from an earlier call is not reported again.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
            return;
        }

        /// <summary>
        /// True while LastException holds an exception, whether it was copied from the trainer in
        /// the constructor or set by a failed ExecuteAllSuggestions.
        /// </summary>
        public bool IsError
        {
            get { return LastException.HasException(); }
            private set
            {
                return;
            }
        }

        /// <summary>
        /// Records a failure from this class's own steps; ExecuteAllSuggestions uses number 910233
        /// for every failed transaction group.
        /// </summary>
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
            return;
        }

        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }

        /// <summary>
        /// The single exception holder behind IsError, LastError and the error report; the
        /// constructor seeds it from the trainer.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        /// <summary>
        /// Copied from the trainer and printed in the report header as the training pass.
        /// </summary>
        public int PassNumber { get; internal set; } = 1;
        
        /// <summary>
        /// Gates the column widening in the constructor and both ExecuteAllSuggestions overloads,
        /// which throw when it is false.
        /// </summary>
        private bool AllowAPIToAlterSchema = false;
        /// <summary>
        /// When set, BuildLists produces no segment messages and no segment table SQL, and
        /// MakeFullReport omits that section.
        /// </summary>
        private bool IgnoreMissingSegmentTables = false;
        /// <summary>
        /// When set, MakeFullReport omits the truncation section; BuildLists checks the trainer's
        /// copy of this flag, which holds the same value the constructor copied here.
        /// </summary>
        private bool IgnoreTruncationIssues = false;
        /// <summary>
        /// Works like IgnoreTruncationIssues, but for the missing-column section and
        /// AddColumnSuggestions.
        /// </summary>
        private bool IgnoreMissingDataColumns = false;
        private string nl = Environment.NewLine;
        /// <summary>
        /// These values come from the trainer's key and fill the report header; SchemaPrefix also
        /// names the error log table.
        /// </summary>
        private string SchemaEngineVersion = "";
        private string ServerName = "";
        private string DatabaseName = "";
        private string SchemaPrefix = "";
        private string VendorDisplayName = "";

        /// <summary>
        /// Text built by MakeFullReport or MakeErrorReport; GetReport rebuilds it on every call, so
        /// it reflects the lists as they stand at that moment.
        /// </summary>
        private string Report { get; set; } = "";
        /// <summary>
        /// Holds readable messages, one per missing-segment entry, for the report; they are not
        /// SQL, and ExecuteAllSuggestions neither runs nor clears them.
        /// </summary>
        public List<string> HL7SegmentsWithMissingTables { get; internal set; } = new List<string>();
        /// <summary>
        /// SQL for segments missing their A table, four statements per segment in this order:
        /// create the A table, its unique index, create the B table, its unique index.
        /// </summary>
        public List<string> AddSegmentSuggestions { get; internal set; } = new List<string>();
        /// <summary>
        /// SQL for segments that have an A table but lack the B table, two statements per segment:
        /// the create and its index.
        /// </summary>
        public List<string> AddSegmentBSuggestions { get; internal set; } = new List<string>();
        /// <summary>
        /// Holds the statements returned by each trainer column's AddColumnSQL;
        /// AlterColumnSuggestions below holds AlterTableSQL results for columns that already exist.
        /// </summary>
        public List<string> AddColumnSuggestions { get; internal set; } = new List<string>();
        public List<string> AlterColumnSuggestions { get; internal set; } = new List<string>();

        /// <summary>
        /// Character size of the log table's ErrorMessage column; 1048 is kept when the table or
        /// column is not found or the lookup throws. ExecuteAllSuggestions logs at most this size
        /// minus 50 characters of each statement, so the default logs up to 998.
        /// </summary>
        private int ErrorMessageColumnSize = 1048;

        /// <summary>
        /// The success flag is stored as TrainingWasSuccessful and decides which report GetReport
        /// builds. The flags and key values must be copied before BuildLists runs, because it reads
        /// IgnoreMissingSegmentTables and VendorDisplayName from this object.
        /// </summary>
        internal SchemaTrainingResults(SchemaTrainer oParent, bool success)
        {
            // result is that of verification step

            this.TrainingStarted = oParent.TrainingStarted;
            this.TrainingEnded = oParent.TrainingEnded;
            this.IgnoreMissingSegmentTables = oParent.IgnoreMissingSegmentTables;
            this.IgnoreTruncationIssues = oParent.IgnoreTruncationIssues;
            this.IgnoreMissingDataColumns = oParent.IgnoreMissingDataColumns;
            this.SchemaEngineVersion = oParent.MyKey.SchemaEngineVersion;
                     
            this.TrainingWasSuccessful = success;
            
            // Takes over the trainer's exception so IsError, LastError and the error report
            // describe the session's failure.
            this.LastException.SetException(oParent.LastException);


            this.VendorDisplayName = oParent.MyKey.VendorDisplayName;
            this.PassNumber = oParent.PassNumber;
            this.ServerName = oParent.MyKey.ServerName;
            this.AllowAPIToAlterSchema = oParent.MyKey.AllowAPIToAlterSchema;
            this.DatabaseName = oParent.MyKey.DatabaseName;
            this.SchemaPrefix = oParent.MyKey.SchemaPrefix;

            // Fills the four suggestion lists, the segment messages and TotalSQLSuggestions from
            // the trainer's findings.
            BuildLists(oParent);

            // Any exception in the widening step is swallowed, so a lookup or ALTER problem never
            // stops the result object from being built.
            try
            {
                if (AllowAPIToAlterSchema == true)
                {
                    // Table and column keys are looked up upper-cased: with prefix 'ht' the table
                    // key is 'HT_MESSAGEERRORS' and the column key is
                    // 'HT_MESSAGEERRORS.ERRORMESSAGE'.
                    string ERRORTABLE = (SchemaPrefix + "_MessageErrors").ToUpper();
                    if (oParent.AllSchemaTables.IndexOfKey(ERRORTABLE) >= 0)
                    {
                        UPSTable T = oParent.AllSchemaTables[ERRORTABLE.ToUpper()];

                        string COL = ERRORTABLE + ".ERRORMESSAGE";
                        if (T.UPSColumns.IndexOfKey(COL) >= 0)
                        {
                            UPSColumn C = T.UPSColumns[COL];
                            ErrorMessageColumnSize = C.ColumnSize;
                            // Only a positive size under 5000 is widened; a larger or non-positive
                            // size is kept as read.
                            if (ErrorMessageColumnSize > 0 && ErrorMessageColumnSize < 5000)
                            {
                                // max size for this column as it is not indexed...
                                string sql = "ALTER TABLE " + SchemaPrefix + "_MessageErrors ALTER COLUMN " + C.ColumnName + " Varchar(max) NULL;";
                                // On success the size becomes int.MaxValue, so later logging
                                // passes int.MaxValue - 50 as the length and keeps the whole
                                // statement; if ExecuteSQL returns false, the size read from the
                                // column stays in effect.
                                if (oParent.conn.ExecuteSQL(sql) == true)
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

            return;
        }

        ~SchemaTrainingResults()
        {
            HL7SegmentsWithMissingTables.Clear();
            AddSegmentSuggestions.Clear();
            AddColumnSuggestions.Clear();
            AlterColumnSuggestions.Clear();
            return;
        }


        public DateTime TrainingEnded { get; internal set; }

        public DateTime TrainingStarted { get; internal set; }
        /// <summary>
        /// The difference of the two timestamps copied from the trainer; the header prints its
        /// TotalSeconds.
        /// </summary>
        public TimeSpan TrainingTook
        {
            get
            {
                return this.TrainingEnded - this.TrainingStarted;
            }
        }

        public bool TrainingWasSuccessful { get; private set; }


        /// <summary>
        /// Picks the same builder GetReport picks, based on TrainingWasSuccessful.
        /// </summary>
        private void MakeReport()
        {
            if (this.TrainingWasSuccessful == false)
            {
                this.MakeErrorReport();
            }
            else
            {
                this.MakeFullReport();
            }
            return;
        }

        /// <summary>
        /// Derives a table count by halving each segment SQL list's count. A segment missing only
        /// its B table adds two statements, so one such segment counts as 1. A result of 0 selects
        /// the 'no missing tables' line in MakeFullReport.
        /// </summary>
        private int missingTables
        {
            get
            {
                int t1 = AddSegmentSuggestions.Count > 0 ? AddSegmentSuggestions.Count / 2 : 0; // add a column is split between 2 trans
                int t2 = AddSegmentBSuggestions.Count > 0 ? AddSegmentBSuggestions.Count / 2 : 0; // add a column is split between 2 trans
                return t1 + t2;
            }
        }

        /// <summary>
        /// BuildLists sets this to the combined size of the four SQL lists. ExecuteAllSuggestions
        /// resets TotalSuggestionsFixed to 0, then adds each list's size once that group's
        /// transaction succeeds.
        /// </summary>
        public int TotalSQLSuggestions { get; internal set; } = 0;
        public int TotalSuggestionsFixed { get; internal set; } = 0;


        /// <summary>
        /// Writes the header, then up to three sections, each skipped entirely when its Ignore flag
        /// is set and each closed by a dashed rule. The missing-table section takes its count from
        /// missingTables but prints every message in HL7SegmentsWithMissingTables; the column and
        /// truncation sections print the raw SQL statements.
        /// </summary>
        private void MakeFullReport()
        {
            StringBuilder oSB = new StringBuilder("");
            oSB.Append(this.ReportHeader());

            if (this.IgnoreMissingSegmentTables == false)
            {
                if (this.missingTables == 0)
                {
                    oSB.Append("There were no missing segment data tables detected." + nl);
                }
                else
                {
                    oSB.Append(missingTables.ToString() + " missing segment data table[s] detected." + nl);
                    for (int i = 0; i < this.HL7SegmentsWithMissingTables.Count; i++)
                    {
                        oSB.Append(this.HL7SegmentsWithMissingTables[i]);
                    }
                }
                oSB.AppendLine("-----------------------------------------------------------------");
            }

            if (this.IgnoreMissingDataColumns == false)
            {
                if (this.AddColumnSuggestions.Count == 0)
                {
                    oSB.Append("There were no missing segment data columns detected." + nl);
                }
                else
                {
                    oSB.Append(this.AddColumnSuggestions.Count.ToString() + " missing segment data column[s] detected." + nl);
                    for (int i = 0; i < this.AddColumnSuggestions.Count; i++)
                    {
                        oSB.Append(this.AddColumnSuggestions[i]);
                    }
                }
                oSB.AppendLine("-----------------------------------------------------------------");
            }

            if (this.IgnoreTruncationIssues == false)
            {
                if (this.AlterColumnSuggestions.Count == 0)
                {
                    oSB.Append("There were no truncation issues detected." + nl);
                }
                else
                {
                    oSB.Append(this.AlterColumnSuggestions.Count.ToString() + " truncation issue[s] detected. See suggestion[s] below." + nl);
                    for (int i = 0; i < this.AlterColumnSuggestions.Count; i++)
                    {
                        oSB.Append(this.AlterColumnSuggestions[i]);
                    }
                }
                oSB.AppendLine("-----------------------------------------------------------------");
            }
            string x = oSB.ToString();
            if (x.Length > 0)
            {
                oSB.Clear();
                oSB.Append(x);
            }

            this.Report = oSB.ToString();
            return;
        }

        /// <summary>
        /// Used when training failed: writes the header, then the number, method and message of
        /// LastException, which the constructor took from the trainer.
        /// </summary>
        private void MakeErrorReport()
        {
            StringBuilder oSB = new StringBuilder("");
            oSB.Append(this.ReportHeader());
            string sErr = "An exception occurred during the training session. Details are below. " + nl + nl +
                          "Exception Number: " + this.LastException.ExceptionNumber.ToString() + nl;
            oSB.Append(sErr);
            oSB.AppendLine("In Method: " + this.LastException.ExceptionMethod);
            oSB.AppendLine("Exception Message: " + this.LastException.ExceptionMessage);

            this.Report = oSB.ToString();
            return;
        }


        /// <summary>
        /// Header shared by both reports. The fix totals appear only on success and only when
        /// TotalSQLSuggestions is above zero, so a run with nothing to fix shows no totals lines.
        /// TrainingStarted is printed as a long time string, without its date.
        /// </summary>
        private string ReportHeader()
        {
            StringBuilder oSB = new StringBuilder("");
            oSB.Append("SQL Schema Engine API Training Results" + nl);
            oSB.AppendLine("SQL Schema Version: " + this.SchemaEngineVersion);
            oSB.AppendLine("SQL Server: " + this.ServerName);
            oSB.AppendLine("Schema Prefix [" + this.SchemaPrefix + "] Database [" + this.DatabaseName + "]");
            oSB.AppendLine("Training Pass #: " + this.PassNumber.ToString());

            oSB.AppendLine("Session started at " + this.TrainingStarted.ToLongTimeString() +
              " and took " + this.TrainingTook.TotalSeconds.ToString() + " seconds");

            if (this.TrainingWasSuccessful == true)
            {
                oSB.AppendLine("Result: Successful!");
                if (this.TotalSQLSuggestions > 0)
                {
                    oSB.AppendLine("Total Suggested SQL Fixes: " + this.TotalSQLSuggestions.ToString());
                    oSB.AppendLine("Total Fixes Applied: " + this.TotalSuggestionsFixed.ToString());
                }
            }
            else
            {
                oSB.AppendLine("Result: Training Session Failed");
            }
            oSB.Append(nl);

            return oSB.ToString();
        }

        /// <summary>
        /// Clears every list before filling it, so a second call gives the same contents rather
        /// than duplicates. Missing segment names are collected in two sorted lists keyed by
        /// upper-cased name: one for segments lacking their A table, one for those lacking only B.
        /// Each list then becomes CREATE TABLE and CREATE UNIQUE INDEX text, and the trainer's
        /// columns yield add and alter statements.
        /// </summary>
        private void BuildLists(SchemaTrainer U)
        {
            // build the lists for this 'Result' 
            TotalSQLSuggestions = 0;
            TotalSuggestionsFixed = 0;
            HL7SegmentsWithMissingTables.Clear();
            int t;
            SortedList<string, string> MissingAtables = new SortedList<string, string>();
            SortedList<string, string> MissingBtables = new SortedList<string, string>();
            VBFunctions oVB;
            string TAB;

            if (IgnoreMissingSegmentTables == false)
            {
                for (t = 0; t < U.MissingSegmentTables.Count; t++)
                {
                    string seg = U.MissingSegmentTables.Values[t];
                    string sugg = "The message contained HL7 Segment [" + seg + "] for which there are no segment data tables." + nl;
                    sugg = sugg + "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + this.VendorDisplayName + " ), add this segment definition and rebuild or repair your SQL Schema Tables.";
                    sugg = sugg + nl;
                    HL7SegmentsWithMissingTables.Add(sugg);
                    // The report message is added for every entry, but the table list is keyed by
                    // upper-cased name, so names that differ only in case produce one set of DDL.
                    if (MissingAtables.IndexOfKey(seg.ToUpper()) < 0)
                    {
                        MissingAtables.Add(seg.ToUpper(), seg);
                    }
                }

                for (t = 0; t < U.MissingSegmentBTables.Count; t++)
                {
                    string seg = U.MissingSegmentBTables.Values[t];
                    string sugg = "The message contained HL7 Segment [" + seg + "] for which there is an 'A' data table defined, however there is no 'B' table and the session indicated that it was needed." + nl;
                    sugg = sugg + "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + this.VendorDisplayName + " ), add this segment definition and rebuild or repair your SQL Schema Tables.";
                    sugg = sugg + nl;
                    HL7SegmentsWithMissingTables.Add(sugg);
                    if (MissingBtables.IndexOfKey(seg.ToUpper()) < 0)
                    {
                        MissingBtables.Add(seg.ToUpper(), seg);
                    }
                }
            }

            AddSegmentSuggestions.Clear();
            AddSegmentBSuggestions.Clear();
            AddColumnSuggestions.Clear();
            AlterColumnSuggestions.Clear();

            oVB = U.oVB;
            TAB = "   ";

            // Keys are upper-cased, so a segment given as 'pid' with prefix 'HT' yields table
            // HT_Segment_PID_A with columns PID_F1_C0 through PID_F40_C1.
            for (t = 0; t < MissingAtables.Count; t++)
            {
                StringBuilder newCT = new StringBuilder("");
                string sSegment = MissingAtables.Keys[t];
                string sCMD;
                string sTable = U.SchemaPrefix + "_Segment_" + sSegment + "_A";

                sCMD = "CREATE TABLE " + sTable + " (" + oVB.VBCrLf;
                newCT.Append(sCMD);
                sCMD = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                newCT.Append(TAB + sCMD);
                sCMD = "IDX Int NOT NULL, ";
                newCT.Append(TAB + sCMD);

                // Each field f gets two columns, _C0 Varchar(max) and _C1 Varchar(25). Only the
                // last field, 40 here and 60 for B tables, ends without a comma, so the closing
                // parenthesis completes a valid column list.
                for (int f = 1; f <= 40; f++)
                {
                    sCMD = sSegment + "_F" + f.ToString() + "_C0 Varchar(max) NULL, " + oVB.VBCrLf;
                    newCT.Append(TAB + sCMD);
                    sCMD = sSegment + "_F" + f.ToString() + "_C1 Varchar(25) NULL";
                    if(f<40)
                    {
                        sCMD = sCMD + ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        sCMD = sCMD + " " + oVB.VBCrLf;
                    }
                    newCT.Append(TAB + sCMD);
                }
                newCT.Append(");");
                AddSegmentSuggestions.Add(newCT.ToString());
                newCT.Clear();

                // Index names carry 1 for the A table and 2 for the B table, so the two indexes of
                // one segment get distinct names; the B-only loop below reuses the 2 name with the
                // B table it creates.
                sCMD = "Create UNIQUE Index EH_" + sSegment + "1_MSGIDX on " + sTable + "(MessageID, IDX);";
                AddSegmentSuggestions.Add(sCMD);

                // The B table holds fields 41 to 60 with the same MessageID and IDX key columns,
                // so a missing A table always brings its B table along.
                sTable = U.SchemaPrefix + "_Segment_" + sSegment + "_B";
                sCMD = "CREATE TABLE " + sTable + " (" + oVB.VBCrLf;
                newCT.Append(sCMD);
                sCMD = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                newCT.Append(TAB + sCMD);
                sCMD = "IDX Int NOT NULL, ";
                newCT.Append(TAB + sCMD);
                for (int f = 41; f <= 60; f++)
                {
                    sCMD = sSegment + "_F" + f.ToString() + "_C0 Varchar(max) NULL, " + oVB.VBCrLf;
                    newCT.Append(TAB + sCMD);
                    sCMD = sSegment + "_F" + f.ToString() + "_C1 Varchar(25) NULL";
                    if (f < 60)
                    {
                        sCMD = sCMD + ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        sCMD = sCMD + " " + oVB.VBCrLf;
                    }
                    newCT.Append(TAB + sCMD);
                }
                newCT.Append(");");
                AddSegmentSuggestions.Add(newCT.ToString());
                newCT.Clear();

                sCMD = "Create UNIQUE Index EH_" + sSegment + "2_MSGIDX on " + sTable + "(MessageID, IDX);";
                AddSegmentSuggestions.Add(sCMD);
            }

            // This loop reads MissingBtables, which stays empty when IgnoreMissingSegmentTables is
            // set. It uses the upper-cased key as the segment name, where the report text above
            // uses the value.
            for (t = 0; t < MissingBtables.Count; t++)
            {
                StringBuilder newCT = new StringBuilder("");
                string sSegment = MissingBtables.Keys[t];
                string sCMD;
                string sTable = U.SchemaPrefix + "_Segment_" + sSegment + "_B";
                sCMD = "CREATE TABLE " + sTable + " (" + oVB.VBCrLf;
                newCT.Append(sCMD);
                sCMD = "MessageID Varchar(50) NOT NULL," + oVB.VBCrLf;
                newCT.Append(TAB + sCMD);
                sCMD = "IDX Int NOT NULL, ";
                newCT.Append(TAB + sCMD);
                for (int f = 41; f <= 60; f++)
                {
                    sCMD = sSegment + "_F" + f.ToString() + "_C0 Varchar(max) NULL, " + oVB.VBCrLf;
                    newCT.Append(TAB + sCMD);
                    sCMD = sSegment + "_F" + f.ToString() + "_C1 Varchar(25) NULL";
                    if (f < 60)
                    {
                        sCMD = sCMD + ", " + oVB.VBCrLf;
                    }
                    else
                    {
                        sCMD = sCMD + " " + oVB.VBCrLf;
                    }
                    newCT.Append(TAB + sCMD);
                }
                newCT.Append(");");
                AddSegmentBSuggestions.Add(newCT.ToString());
                newCT.Clear();

                sCMD = "Create UNIQUE Index EH_" + sSegment + "2_MSGIDX on " + sTable + "(MessageID, IDX);";
                AddSegmentBSuggestions.Add(sCMD);
            }

            // Each trainer column may give an add statement, an alter statement or both; an
            // exception from either builder counts as no statement, so one failing column does not
            // stop the rest.
            for (t = 0; t < U.MessageDataColumns.Count; t++)
            {
                string sCMD = "";
                SchemaTrainerColumn c = U.MessageDataColumns.Values[t];

                try
                {
                    sCMD = c.AddColumnSQL();
                }
                catch
                {
                    sCMD = "";
                }
                if (sCMD.Length > 0)
                {
                    if (U.IgnoreMissingDataColumns == false)
                    {
                        this.AddColumnSuggestions.Add(sCMD);
                    }
                }

                // Alter SQL is requested only for columns marked as existing; for the others, only
                // the add statement above is considered.
                if (c.Exists == true)
                {
                    try
                    {
                        sCMD = c.AlterTableSQL();
                    }
                    catch
                    {
                        sCMD = "";
                    }
                    if (sCMD.Length > 0)
                    {
                        if (U.IgnoreTruncationIssues == false)
                        {
                            this.AlterColumnSuggestions.Add(sCMD);
                        }
                    }
                }
            }

            // HL7SegmentsWithMissingTables is not counted because it holds messages, not SQL.
            this.TotalSQLSuggestions = this.AddSegmentSuggestions.Count + this.AddSegmentBSuggestions.Count +
                                       this.AlterColumnSuggestions.Count + this.AddColumnSuggestions.Count;

            return;
        }
        public bool HasTruncationIssues
        {
            get
            {
                if (this.AlterColumnSuggestions.Count > 0)
                {
                    return true;
                }
                return false;
            }
        }
        public bool HasMissingColumns
        {
            get
            {
                if (this.AddColumnSuggestions.Count > 0)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// True when any of the four SQL lists holds a statement, meaning ExecuteAllSuggestions
        /// would run at least one transaction; the readable segment messages alone do not count.
        /// </summary>
        public bool HasAddressableIssues
        {
            get
            {
                if (this.AlterColumnSuggestions.Count > 0)
                {
                    return true;
                }
                if (this.AddColumnSuggestions.Count > 0)
                {
                    return true;
                }
                if (this.AddSegmentSuggestions.Count > 0)
                {
                    return true;
                }
                if (this.AddSegmentBSuggestions.Count > 0)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the report on each call. After a successful ExecuteAllSuggestions, the cleared
        /// lists make every section read as having no issues, while the header still shows the
        /// totals.
        /// </summary>
        public string GetReport()
        {
            if (this.TrainingWasSuccessful == true)
            {
                MakeFullReport();
                return this.Report;
            }
            else
            {
                MakeErrorReport();
                return this.Report;
            }
        }
     
        /// <summary>
        /// Throws an exception, rather than returning false, when schema changes are not allowed;
        /// otherwise opens a connector from the caller's key and passes it to the internal
        /// overload.
        /// </summary>
        public bool ExecuteAllSuggestions(SQLSchemaAPIKey MyKey)
        {
            this.ClearErrors();
            if (this.AllowAPIToAlterSchema == false)
            {
                throw new Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'");
            }

            SqlServerConnector oConn = MyKey.NewSchemaConnector();
            return this.ExecuteAllSuggestions(oConn);
        }

        // after success, clear lists
        internal bool ExecuteAllSuggestions(SqlServerConnector conn)
        {
            // Runs the four lists as four separate transactions in a fixed order: A-table
            // segments, B-only segments, added columns, altered columns. A failing group stops the
            // run with number 910233 and returns false. Groups before it have already added to
            // TotalSuggestionsFixed, and no list is cleared, so a repeat call resubmits every
            // group.
            this.ClearErrors();
            List<string> TransactionList = new List<string>(); //STRING LIST
            string tableName = SchemaPrefix + "_MessageErrors";
            TotalSuggestionsFixed = 0;
            if (this.AllowAPIToAlterSchema == false)
            {
                throw new Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'");
            }

            // When the connection fails verification, its exception is passed on and the run ends
            // before any SQL is sent.
            if (conn.VerifyConnection() == false)
            {
                this.LastException.SetException(conn.LastException);
                conn.CloseConnection();
                return false;
            }

            string sErr = "";

            if (this.AddSegmentSuggestions.Count > 0)
            {
                TransactionList.Clear();
                for (int i = 0; i < this.AddSegmentSuggestions.Count; i++)
                {
                    // Each statement is followed, in the same transaction, by an insert that logs
                    // its text under MessageID 'SchemaTraining()'. The text is taken from position
                    // 1 with length ErrorMessageColumnSize - 50, so the transaction list
                    // alternates statement and log insert.
                    string emsg = conn.oVB.SQuote(conn.oVB.Mid(this.AddSegmentSuggestions[i], 1, this.ErrorMessageColumnSize - 50));
                    string sBuild = "Insert Into " + tableName + " (MessageID,ErrorMessage) VALUES ('SchemaTraining()', " + emsg + ");";

                    TransactionList.Add(this.AddSegmentSuggestions[i]);
                    TransactionList.Add(sBuild);
                }
                if (conn.RunTransaction(TransactionList, -1) == false)
                {
                    sErr = "Error Executing AddMissingSegments  " + conn.LastError;
                    SetException(sErr, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                this.TotalSuggestionsFixed += this.AddSegmentSuggestions.Count;
            }

            if (this.AddSegmentBSuggestions.Count > 0)
            {
                TransactionList.Clear();
                for (int i = 0; i < this.AddSegmentBSuggestions.Count; i++)
                {
                    string emsg = conn.oVB.SQuote(conn.oVB.Mid(this.AddSegmentBSuggestions[i], 1, this.ErrorMessageColumnSize - 50));
                    string sBuild = "Insert Into " + tableName + " (MessageID,ErrorMessage) VALUES ('SchemaTraining()', " + emsg + ");";

                    TransactionList.Add(this.AddSegmentBSuggestions[i]);
                    TransactionList.Add(sBuild);
                }

                if (conn.RunTransaction(TransactionList, -1) == false)
                {
                    sErr = "Error Executing AddMissingSegments  " + conn.LastError;
                    SetException(sErr, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                this.TotalSuggestionsFixed += this.AddSegmentBSuggestions.Count;
            }

            if (this.AddColumnSuggestions.Count > 0)
            {
                TransactionList.Clear();
                for (int i = 0; i < this.AddColumnSuggestions.Count; i++)
                {
                    string emsg = conn.oVB.SQuote(conn.oVB.Mid(this.AddColumnSuggestions[i], 1, this.ErrorMessageColumnSize - 50));
                    string sBuild = "Insert Into " + tableName + " (MessageID,ErrorMessage) VALUES ('SchemaTraining()', " + emsg + ");";

                    TransactionList.Add(this.AddColumnSuggestions[i]);
                    TransactionList.Add(sBuild);
                }

                if (conn.RunTransaction(TransactionList, -1) == false)
                {
                    sErr = "Error Executing AddMissingColumns  " + conn.LastError;
                    SetException(sErr, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                this.TotalSuggestionsFixed += this.AddColumnSuggestions.Count;
            }

            if (this.AlterColumnSuggestions.Count > 0)
            {
                TransactionList.Clear();
                for (int i = 0; i < this.AlterColumnSuggestions.Count; i++)
                {
                    string emsg = conn.oVB.SQuote(conn.oVB.Mid(this.AlterColumnSuggestions[i], 1, this.ErrorMessageColumnSize - 50));
                    string sBuild = "Insert Into " + tableName + " (MessageID,ErrorMessage) VALUES ('SchemaTraining()', " + emsg + ");";

                    TransactionList.Add(this.AlterColumnSuggestions[i]);
                    TransactionList.Add(sBuild);
                }

                if (conn.RunTransaction(TransactionList, -1) == false)
                {
                    sErr = "Error Executing AddMissingColumns  " + conn.LastError;
                    SetException(sErr, "ExecuteAllSuggestions()", 910233);
                    conn.CloseConnection();
                    return false;
                }
                this.TotalSuggestionsFixed += this.AlterColumnSuggestions.Count;
            }
            
            // The connection is closed on every return after the permission check, whether the run
            // succeeded or failed.
            conn.CloseConnection();

            // clear these lists... it is successful
            this.AlterColumnSuggestions.Clear();
            this.AddColumnSuggestions.Clear();
            this.AddSegmentSuggestions.Clear();
            this.AddSegmentBSuggestions.Clear();

            return true;
        }



    }
}
