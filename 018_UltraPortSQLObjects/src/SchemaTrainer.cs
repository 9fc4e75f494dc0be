/*
 * Trains the database schema against one HL7 message by recording, for every field and component
 * that has a value, which table and column it would land in and whether that column exists and is
 * large enough. SchemaTrainer extends UPSInfo. Its Refresh reloads the schema through
 * base.Refresh, checks the key and schema validity, and widens the MessageErrors ErrorMessage
 * column to Varchar(MAX). It then parses the message and walks every segment and field. The first
 * time a segment name is seen, AddNewColumns seeds MessageDataColumns with the real columns of
 * that segment's A and B tables, so later lookups find their actual sizes. Columns the message
 * needs but the schema lacks are added with Exists false. SchemaTrainerColumn turns each entry
 * into script text: ADD COLUMN for missing columns, and ALTER COLUMN for existing ones whose
 * SuggestedSize has grown past ColumnSize.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Object capable of training UltraPort from a completed HL7 message. UltraPort will attempt to load an existing table from the database using the schema definition
    /// </summary>
    internal class SchemaTrainer : UPSInfo
    {
        /// <summary>
        /// Indicates which pass of the data mapping is being tabulated
        /// </summary>
        public int PassNumber { get; set; } = 1;

        /// <summary>
        /// Caches the A/B table pair per segment name, so each segment's existing columns are
        /// seeded into MessageDataColumns only once per training run.
        /// </summary>
        internal SortedList<string, UPSHL7SegmentTables> BlankSegments = new SortedList<string, UPSHL7SegmentTables>();
        /// <summary>
        /// Keyed by the upper-case "TABLE.COLUMN" key of UPSColumn. Entries copied from the schema
        /// have Exists true; entries created from message data have Exists false.
        /// </summary>
        internal SortedList<string, SchemaTrainerColumn> MessageDataColumns = new SortedList<string, SchemaTrainerColumn>();
        /// <summary>
        /// Segments whose A table is absent, keyed by upper-case name with the name as seen as the
        /// value; each is recorded once and its fields are skipped.
        /// </summary>
        internal SortedList<string, string> MissingSegmentTables = new SortedList<string, string>();
        /// <summary>
        /// Segments with data in fields above 40 whose B table is absent; that data is skipped.
        /// </summary>
        internal SortedList<string, string> MissingSegmentBTables = new SortedList<string, string>();
        internal DateTime TrainingStarted = DateTime.Now;
        internal DateTime TrainingEnded = DateTime.Now;
        /// <summary>
        /// Creates a schema trainer for the given HL7 message from the SQLSchemaAPI key provided.
        /// </summary>
        /// <param name="oKey"></param>
        /// <param name="fullyFormedHL7Message"></param>
        /// <param name="preferredEncoder"></param>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        internal SchemaTrainer(SQLSchemaAPIKey oKey, string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder) : base(oKey)
        {
            PreferredEncoder = preferredEncoder;
            // The encoder passed in is the one used to parse the message in Refresh; MyEncoder
            // holds a separate copy made from it.
            MyEncoder = preferredEncoder.Copy();
            RawHL7Message = fullyFormedHL7Message;
        }
        /// <summary>
        /// Fully-formed HL7 message string for extraction
        /// </summary>
        public string RawHL7Message { get; internal set; }

        
        internal bool IgnoreMissingSegmentTables { get; set; } = false;
        internal bool IgnoreMissingDataColumns { get; set; } = false;
        internal bool IgnoreTruncationIssues { get; set; } = false;

        /// <summary>
        /// Encoding strategy that should be applied
        /// </summary>
        public HL7MessageEncoder PreferredEncoder { get; internal set; }
        
        internal HL7MessageEncoder MyEncoder { get; set; }


        /// <summary>
        /// Trains schema using the current message definition.
        /// </summary>
        /// <returns>ExecutionResults</returns>
        public SchemaTrainingResults TrainSchema( )
        {
            // The start time is reset on every call. TrainingEnded is stamped on both the failure
            // and success paths before the result object is built from this trainer.
            TrainingStarted = DateTime.Now;

            if (!Refresh())
            {
                TrainingEnded = DateTime.Now;
                return new SchemaTrainingResults(this,false);
            }
            TrainingEnded = DateTime.Now;
            return new SchemaTrainingResults(this, true);
        }
        internal override bool Refresh( )
        {
            // Empties the trainer's lists so results from an earlier run are not mixed in;
            // base.Refresh then reloads AllSchemaTables and SegmentTables, which every lookup
            // below depends on.
            Clear();
            bool baseRefresh = base.Refresh();
            if (!baseRefresh)
            {
                return (baseRefresh);
            }

            // The key's own error is copied so the caller sees why the key cannot run.
            if (!MyKey.IsRunnable)
            {
                LastException.SetException(MyKey.LastException);
                return false;
            }

            // SchemaIsValid is set by Validate at the end of base.Refresh and is false when any
            // mandatory table is missing.
            if (!SchemaIsValid)
            {
                return false;
            }

            HTSQLHL7Message msg = new HTSQLHL7Message(MyKey, PreferredEncoder);
            // A parse failure copies the message object's error and stops before any column is
            // touched.
            if (!msg.LoadHL7MessageString(  RawHL7Message))
            {
                LastException.SetException(msg.LastException);
                return false;
            }

            int i;
            //'Pre-clean message segments set.
            //' Cleanup after a change. The message errors has to have a string. If it's 255
            //' then it's still an integer.
            string messageErrors = MyKey.SchemaPrefix + "_MessageErrors";
            // AllSchemaTables keys are upper-case table names, so the lookup name is upper-cased;
            // error numbers 19443 and 19444 mark the two fatal misses.
            int meIdx = AllSchemaTables.IndexOfKey(messageErrors.ToUpper());
            if(meIdx  < 0)
            {
                LastException.SetException(messageErrors + " table not found. This is a fatal error", "TrainSchema()", 19443);
                return false;
            }
            UPSTable meTable = AllSchemaTables.Values[meIdx];

            // Column keys are "TABLE.COLUMN" in upper case, for example
            // "X_MESSAGEERRORS.ERRORMESSAGE" for prefix X.
            meIdx = meTable.UPSColumns.IndexOfKey(messageErrors.ToUpper() + ".ERRORMESSAGE");
            if(meIdx < 0)
            {
                LastException.SetException(messageErrors + " table ErrorMessage column not found. This is a fatal error", "TrainSchema()", 19444);
                return false;
            }

            UPSColumn meCol = meTable.UPSColumns.Values[meIdx];
            // base.Refresh stores a Varchar(MAX) column as Int32.MaxValue (a negative length maps
            // to it), so any real limit, such as 255, triggers the widening to Varchar(MAX).
            if (meCol.ColumnSize < Int32.MaxValue)
            {
                string SQL = "ALTER TABLE " + messageErrors + " ALTER COLUMN " + meCol.ColumnName + " Varchar(MAX) Null;";
                conn.ExecuteSQL(SQL);
            }
            ////Now analyze the message


            for (i = 1; i <= msg.SegmentCount; i++)
            {
                // Segments are numbered from 1 through SegmentCount.
                HTSQLHL7Segment seg = msg.GetSegment(i);
                UPSHL7SegmentTables segTables;
                //Generate all blank segments at time of loading data - only if no column data segment exists to support them. 
                int idx = BlankSegments.IndexOfKey(seg.SegmentName.ToUpper());
                // On the first occurrence of a segment name, its table pair is fetched and its
                // existing columns are seeded; repeated segments, such as several OBX, reuse the
                // cached pair.
                if (idx < 0)
                {
                    segTables = GetUPSHL7SegmentTables(seg.SegmentName);
                    BlankSegments.Add(seg.SegmentName, segTables);
                    AddNewColumns(segTables);
                }
                else
                {
                    segTables = BlankSegments.Values[idx];
                }

                //'Won't be found ever in the BlankSegments if the table doesn't exist, but we want to
                // log it somewhere.
                if (!( segTables.Exists))
                {
                    // Exists reflects only the A table. A missing A table means none of this
                    // segment's fields are examined.
                    idx = MissingSegmentTables.IndexOfKey(seg.SegmentName.ToUpper());
                    if(idx  < 0)
                    {
                        MissingSegmentTables.Add(seg.SegmentName.ToUpper(), seg.SegmentName);
                    }
                    
                }
                else
                {
                    // Field numbers start at 1, while the Fields list is zero-based, hence ii-1.
                    for (int ii = 1; ii <= seg.Fields.Count; ii++)
                    {
                        // OBX field 5 is never examined here, whatever its content.
                        if ((seg.SegmentName != "OBX" )||(ii != 5))
                        { 
                            //'Logic:
                            //'Fetch Field/Component Value
                            //'If value = "" then don't store to the DB or in the 
                            HTSQLHL7Field field = seg.Fields[ii-1];
                            //Doesn't exist if the value is blank. We don't WANT blank data flowing down to SQL Server.
                            if ( field.Value.Length > 0)
                            {
                                //See if we've dealt with this issue before.
       
                                string colName = GetColumnName(seg.SegmentName, ii,0);
                                string sTableName = "";
                                UPSTable oTable = null;
                   
                                // Fields 1 to 40 map to the A table and fields 41 and up map to
                                // the B table. For example, field 45 of a segment without a B
                                // table leaves sTableName empty and only logs the segment.
                                if (ii <= 40)
                                {
                                    sTableName = segTables.ATable.TableName;
                                    oTable = segTables.ATable;
                                }
                                else
                                {
                                    if (segTables.BTable.Exists)
                                    {
                                        sTableName = segTables.BTable.TableName;
                                        oTable = segTables.BTable;
                                    }
                                    else
                                    {
                                        if(MissingSegmentBTables.IndexOfKey(segTables.SegmentName.ToUpper()) < 0)
                                        {
                                            MissingSegmentBTables.Add(segTables.SegmentName.ToUpper(), segTables.SegmentName);
                                        }
                                    }
                                }
                                // An empty table name means there is no target table, so the field
                                // is dropped.
                                if(sTableName.Length > 0)
                                {
                                    // The whole-field column is component 0. For example, PID
                                    // field 3 in table X_SEGMENT_PID_A gives the key
                                    // "X_SEGMENT_PID_A.PID_F3_C0".
                                    string key = (sTableName + "." + colName).ToUpper();
                                    idx = MessageDataColumns.IndexOfKey(key);
                                    SchemaTrainerColumn mCol;
                                    if (idx >= 0)
                                    {
                                        mCol = MessageDataColumns.Values[idx];
                                        // Whole-field values are not size-checked here. Only the
                                        // TruncatedValue getter raises SuggestedSize for them.
                                        mCol.IsC0Column = true;
                                    }
                                    else
                                    {
                                        // A missing whole-field column is given an Int32.MaxValue
                                        // size, so AddColumnSQL picks max(SuggestedSize,
                                        // ColumnSize) and emits Varchar(MAX).
                                        mCol = new SchemaTrainerColumn(new UPSColumn(MyKey, oTable, colName));
                                        mCol.Exists = false;
                                        mCol.ColumnSize = Int32.MaxValue;
                                        mCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                        mCol.SQLDataType = "Varchar";
                                        mCol.IsC0Column = true;
                                        MessageDataColumns.Add(mCol.Key, mCol);
                                    }
                                    // Repeated segments overwrite Value, so the last occurrence in
                                    // the message is the one kept.
                                    mCol.Value = field.Value;

                                    // Each component j gets its own column "_Cj", for example PID
                                    // field 5 component 2 becomes PID_F5_C2.
                                    for (int j = 1; j <= field.ComponentCount(1); j++)
                                    {
                                        string sVal = field.GetComponentValue(j, 1, 1);
                                        colName = GetColumnName(seg.SegmentName, ii, j);
                                        key = (sTableName + "." + colName).ToUpper();
                                        idx = MessageDataColumns.IndexOfKey(key);
                                        if (idx >= 0)
                                        {
                                            mCol = MessageDataColumns.Values[idx];
                                            mCol.IsC0Column = false;
                                            mCol.Value = sVal;
                                            // The value is recorded only when it beats the current
                                            // suggestion. For example, with ColumnSize 30, a
                                            // 45-character value sets SuggestedSize to 45 plus the
                                            // padding, and a later 40-character value leaves it
                                            // unchanged.
                                            if(mCol.Value.Length > mCol.ColumnSize)
                                            {
                                                if(mCol.Value.Length > mCol.SuggestedSize)
                                                {
                                                    mCol.OffendingValue = sVal;
                                                    mCol.SuggestedSize = sVal.Length + UsefulStrings.TruncatedColumnPaddingSize;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // A component column not in the schema is assumed to
                                            // be Varchar(30). Its SuggestedSize starts at 30 from
                                            // the constructor.
                                            mCol = new SchemaTrainerColumn( new UPSColumn(MyKey, oTable, colName));
                                            mCol.Exists = false;
                                            mCol.ColumnSize = 30;
                                            mCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                                            mCol.SQLDataType = "Varchar";
                                            mCol.IsC0Column = false;
                                            mCol.Value = sVal;
                                            // A value longer than 30 characters raises the
                                            // suggestion, so AddColumnSQL sizes the new column to
                                            // fit it.
                                            if (sVal.Length > mCol.ColumnSize)
                                            {
                                                mCol.OffendingValue = sVal;
                                                mCol.SuggestedSize = sVal.Length + UsefulStrings.TruncatedColumnPaddingSize;
                                            }
                                            MessageDataColumns.Add(mCol.Key, mCol);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            
            // Success means only that the message was analysed. Missing tables and columns and
            // truncation are reported through the lists and column entries, not through this flag.
            return true;
        }

        /// <summary>
        /// For example, ("pid", 3, 1) gives "PID_F3_C1". For OBX field 5, every component number
        /// collapses to the single name OBX_RESULTDATA.
        /// </summary>
        private string GetColumnName(string segmentName, int fieldNumber, int componentNumber)
        {
            if (segmentName.ToUpper() == "OBX" && fieldNumber == 5)
            {
                return "OBX_RESULTDATA";
            }
            return segmentName.ToUpper() + "_F" + fieldNumber.ToString() + "_C" + componentNumber.ToString();
        }

        /// <summary>
        /// Each existing column is copied into a SchemaTrainerColumn, keeping Exists and
        /// ColumnSize, with SuggestedSize equal to ColumnSize. Keys already present are left
        /// untouched.
        /// </summary>
        internal void AddNewColumns(UPSHL7SegmentTables tb)
        {
            try
            {
                if (tb.ATable.Exists)
                {
                    for (var i = 0; i < tb.ATable.UPSColumns.Count; i++)
                    {
                        SchemaTrainerColumn c = new SchemaTrainerColumn(tb.ATable.UPSColumns.Values[i]);
                        if (MessageDataColumns.IndexOfKey(c.Key) < 0)
                        {
                            MessageDataColumns.Add(c.Key, c);
                        }
                    }
                }
                if (tb.BTable.Exists)
                {
                    for (var i = 0; i < tb.BTable.UPSColumns.Count; i++)
                    {
                        SchemaTrainerColumn c = new SchemaTrainerColumn(tb.BTable.UPSColumns.Values[i]);
                        if (MessageDataColumns.IndexOfKey(c.Key) < 0)
                        {
                            MessageDataColumns.Add(c.Key, c);
                        }
                    }
                }
            }
            catch
            {
                //ignore...leaving the behavior in as before, but I don't see why we need to do this now that we are using SortedLists.
            }
        }

        /// <summary>
        /// Runs twice per Refresh: once directly and once through base.Refresh, because Clear is
        /// virtual. The base part also resets schema flags and errors.
        /// </summary>
        internal override void Clear()
        {
            base.Clear();
            BlankSegments.Clear();
            MessageDataColumns.Clear();
            MissingSegmentTables.Clear();
            MissingSegmentBTables.Clear();
        }

    }
    
    /// <summary>
    /// Adds to a schema column the value seen in the message and the size that value would need. It
    /// also builds the script that adds or widens the column.
    /// </summary>
    internal class SchemaTrainerColumn : UPSColumn
    {
        /// <summary>
        /// String Value of the field
        /// </summary>
        public string Value { get; internal set; } = "";
        /// <summary>
        /// The value that last raised SuggestedSize; AlterTableSQL shows it in its comment block.
        /// </summary>
        internal string OffendingValue { get; set; } = "";
        internal SchemaTrainerColumn(SQLSchemaAPIKey oKey,  UPSTable oParent, string columnName) : base(oKey, oParent, columnName)
        {
            // Starting SuggestedSize at ColumnSize means no truncation is reported until a longer
            // value raises it.
            SuggestedSize = ColumnSize;
        }
        internal SchemaTrainerColumn(UPSColumn oSource) : base(oSource)
        {
            SuggestedSize = ColumnSize;
        }
        /// <summary>
        /// Defaults to column size: Can be changed if the value exceeds ColumnSize.
        /// </summary>
        public int SuggestedSize { get; internal set; }

        /// <summary>
        /// True if the column holds the whole field value (component 0).
        /// </summary>
        internal bool IsC0Column { get; set; }

        /// <summary>
        /// Value cut to the column size. Raises SuggestedSize when the value does not fit.
        /// </summary>
        public string TruncatedValue
        {
            get
            {
                // The getter has a side effect. For example, with ColumnSize 20, SuggestedSize 20
                // and a 25-character value, SuggestedSize becomes 25 plus the padding and the
                // first 20 characters are returned.
                if (string.IsNullOrEmpty(Value))
                {
                    return "";
                }
                if (Value.Length > ColumnSize)
                {
                    if (Value.Length > SuggestedSize)
                    {
                        SuggestedSize = Value.Length + UsefulStrings.TruncatedColumnPaddingSize;
                    }
                    return Value.Substring(0, ColumnSize);
                }
                return Value;
            }
        }

        /// <summary>
        /// Determines if there are truncation ssues.
        /// </summary>
        /// <returns></returns>
        public bool HasTruncationIssues()
        {
            // Missing columns never report truncation; their sizing is handled by AddColumnSQL
            // instead.
            if (!Exists)
            {
                return false;
            }
            if (SuggestedSize > ColumnSize)

            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Syntax to add a new column.
        /// </summary>
        /// <returns></returns>
        internal string AddColumnSQL()
        {
            try
            {
                if (Exists)
                {
                    return "";
                }
                // The size is the largest of SuggestedSize, ColumnSize and 30. For example,
                // SuggestedSize 100 with ColumnSize 30 gives Varchar(100), while anything over 512
                // gives Varchar(MAX).
                int suggestedSize = SuggestedSize;
                if (SuggestedSize < ColumnSize)
                {
                    suggestedSize = ColumnSize;
                }
                if(suggestedSize < 30) {
                    suggestedSize = 30;
                }
                // The output is a block comment explaining the issue, followed by the statement
                // and blank lines, so successive results can be concatenated into one script.
                StringBuilder sbComments = new StringBuilder("");
                string vbCrlf = Environment.NewLine;
                string alterTableSQL;
                if (suggestedSize > 512)
                {
                    alterTableSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + " Varchar(MAX) Null;";
                }
                else
                {
                    alterTableSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + " Varchar(" + suggestedSize.ToString() + ") Null;";
                }
                //Comments matched DB Execution
                sbComments.Append("/*" + vbCrlf);
                sbComments.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] is missing." + vbCrlf);
                sbComments.Append("-" + vbCrlf);
                sbComments.Append("---------------Suggested Fix------------------" + vbCrlf);
                sbComments.Append("*/" + vbCrlf + vbCrlf);
                sbComments.Append(alterTableSQL + vbCrlf + vbCrlf);
                return sbComments.ToString();
            }
            catch(Exception exe){
                // An exception is returned as SQL comment text, so a script built from these
                // strings stays runnable.
                return "/* Error: " + exe.Message + "*/";
            }
        }
        internal string AlterTableSQL( )
        {
            try
            {
                // Only existing columns are altered; missing ones go through AddColumnSQL.
                if (!Exists)
                {
                    //This should not happen, but in case it does... this ensures data integrity
                    //Because we can have complicated logic in this method part of the error handling logic has been moved here.
                    return "";
                }
                // Once these checks pass, SuggestedSize is strictly greater than ColumnSize.
                bool _hti = HasTruncationIssues();
                if (!_hti)
                {
                    return "";
                }
                // No statement is produced when the suggested size fits in the column.
                if (ColumnSize >= SuggestedSize)
                {
                    return "";
                }
                int suggestedSize = SuggestedSize;
                if (SuggestedSize < ColumnSize)
                {
                    return "";
                }
                StringBuilder sbComments = new StringBuilder("");
                string vbCrlf = Environment.NewLine;

                string alterTableSQL = "ALTER TABLE " + TableName + " ALTER COLUMN " + ColumnName;
                if (suggestedSize > 512)
                {
                    alterTableSQL = alterTableSQL + " Varchar(MAX) NULL;";
                }
                else
                {
                    alterTableSQL = alterTableSQL + " Varchar(" + suggestedSize.ToString() + ") NULL;";
                }
                //Comments matched exec uses
                sbComments.Append("/*" + vbCrlf);
                // Reading TruncatedValue can itself raise SuggestedSize when Value is longer than
                // both ColumnSize and the current suggestion.
                string dispVal = TruncatedValue;
                string dispTruncValue = OffendingValue ;
                // Long values are cut for display. For example, an 80-character value is passed to
                // oVB.TruncateTo with 50 and followed by "...[+30 more characters]".
                if (dispTruncValue.Length > 50)
                {
                    dispTruncValue = oVB.TruncateTo(OffendingValue, 50) + "...[+" + (OffendingValue.Length - 50).ToString() + " more characters]";
                }
                dispTruncValue = dispTruncValue.Replace("*/", "* /");

                sbComments.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] a truncation issue was detected." + vbCrlf);
                sbComments.Append("-Value Detected: " + dispTruncValue + vbCrlf);
                sbComments.Append("-Value Size: " + SuggestedSize.ToString() + " characters." + vbCrlf);
                sbComments.Append("-Would be Truncated to " + ColumnSize.ToString() + " characters." + vbCrlf);
                sbComments.Append("---------------Suggested Fix------------------" + vbCrlf);
                sbComments.Append("*/" + vbCrlf + vbCrlf);
                sbComments.Append(alterTableSQL + vbCrlf + vbCrlf);
                return sbComments.ToString();

            }
            catch (Exception exe)
            {
                // As in AddColumnSQL, a failure becomes a SQL comment rather than a statement.
                return "/* Error: " + exe.Message + "*/";
            }
        }
    }

}
