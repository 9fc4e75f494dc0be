/*
 * Compares one parsed HL7 message against the loaded database schema to find which segment tables
 * and field or component columns the message would need. The trainer reloads the schema through
 * the base class and makes sure the message-errors table can hold long text. It then walks every
 * segment, field and component of the message. Each value is matched to a TABLE.COLUMN key in
 * MessageDataColumns, which is seeded from the columns the segment tables already have, and new or
 * too-short columns are recorded there. Segments without an A or B table are gathered in the two
 * missing lists, and TrainSchema wraps the outcome in a SchemaTrainingResults.
 */
using System;
using System.Collections.Generic;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Derives from UPSInfo to get the schema lists, connection and error state, and overrides
    /// Refresh and Clear to add the training pass on top of the schema load.
    /// </summary>
    internal class SchemaTrainer: UPSInfo
    {//--------------------
        public int PassNumber { get; set; } = 1;

        #region =============  Private Properties and Variables ===============

        /// <summary>
        /// Keyed by segment name and holding the A/B table pair fetched the first time a segment is
        /// seen, so the schema lookup and column seeding happen once per segment.
        /// </summary>
        internal SortedList<string, UPSHL7SegmentTables> BlankSegments = new SortedList<string, UPSHL7SegmentTables>();
        /// <summary>
        /// Keyed by upper-case TABLE.COLUMN, matching UPSColumn.Key. Holds existing columns from
        /// the segment tables seen so far plus columns the message needs; entries created with
        /// Exists false are the ones absent from the schema.
        /// </summary>
        internal SortedList<string, SchemaTrainerColumn> MessageDataColumns = new SortedList<string, SchemaTrainerColumn>();
        /// <summary>
        /// Keyed by upper-case segment name with the name as given as the value; a segment goes
        /// here when its A table is absent, and into MissingSegmentBTables when it has fields past
        /// 40 but no B table.
        /// </summary>
        internal SortedList<string, string> MissingSegmentTables = new SortedList<string, string>();
        internal SortedList<string, string> MissingSegmentBTables = new SortedList<string, string>();
        /// <summary>
        /// Both are overwritten by TrainSchema, so together they time a single training pass.
        /// </summary>
        internal DateTime TrainingStarted = DateTime.Now;
        internal DateTime TrainingEnded = DateTime.Now;
        #endregion
        #region ============================ Internal Properties ======================================
        public string RawHL7Message { get; internal set; }
        internal bool IgnoreMissingSegmentTables { get; set; } = false;
        internal bool IgnoreMissingDataColumns { get; set; } = false;
        internal bool IgnoreTruncationIssues { get; set; } = false;

        #endregion

        public HL7MessageEncoder PreferredEncoder { get; internal set; }


        internal HL7MessageEncoder MyEncoder { get; set; }

        /// <summary>
        /// Constuctor for trainer class.
        /// </summary>
        /// <param name="oKey"></param>
        /// <param name="fullyFormedHL7Message"></param>
        /// <param name="preferredEncoder"></param>
        internal SchemaTrainer(SQLSchemaAPIKey oKey, string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder) : base(oKey)
        {//-----------------------------------------
            PreferredEncoder = preferredEncoder;
            MyEncoder = preferredEncoder.Copy();
            RawHL7Message = fullyFormedHL7Message;
        }


        /// <summary>
        /// Runs one training pass: Refresh does the work, TrainingEnded is set on both paths, and
        /// the result object is built with true or false from Refresh's return.
        /// </summary>
        public SchemaTrainingResults TrainSchema()
        {//---------------------------------------------------
            TrainingStarted = DateTime.Now;
            SchemaTrainingResults oResults;
            if (!Refresh())
            {//--------------------
                TrainingEnded = DateTime.Now;
                oResults = new SchemaTrainingResults(this, false);
                return oResults;
            }

            TrainingEnded = DateTime.Now;
            oResults = new SchemaTrainingResults(this, true);
            return oResults;
        }

        internal override bool Refresh()
        {//------------------
            // Empties the trainer's own lists as well as the base lists; base.Refresh calls the
            // virtual Clear again, which lands here too.
            Clear();
            // Reloads tables and columns from INFORMATION_SCHEMA and returns the Validate result,
            // so a missing mandatory table stops training here.
            bool bResult = base.Refresh();
            if (!bResult)
            {//----
                return bResult;
            }

            if (!MyKey.IsRunnable)
            {//-------------------
                LastException.SetException(MyKey.LastException);
                return false;
            }

            if (!SchemaIsValid)
            {//-------------------
                return false;
            }

            var oMsg = new HTSQLHL7Message(MyKey, PreferredEncoder);
            if (!oMsg.LoadHL7MessageString(RawHL7Message))
            {//--------------------
                LastException.SetException(oMsg.LastException);
                return false;
            }
            int iPos;
            // Both the table key and the column key are built in upper case to match UPSTable.Key
            // and UPSColumn.Key (TABLE.COLUMN).
            string sTable = MyKey.SchemaPrefix + "_MessageErrors";
            iPos = AllSchemaTables.IndexOfKey(sTable.ToUpper());
            if (iPos < 0)
            {//----------
                LastException.SetException(sTable + " table not found. This is a fatal error", "TrainSchema()", 19443);
                return false;
            }

            UPSTable oTable = AllSchemaTables.Values[iPos];
            iPos = oTable.UPSColumns.IndexOfKey(sTable.ToUpper() + ".ERRORMESSAGE");
            if (iPos < 0)
            {//----------
                LastException.SetException(sTable + " table ErrorMessage column not found. This is a fatal error", "TrainSchema()", 19444);
                return false;
            }
            UPSColumn oColumn = oTable.UPSColumns.Values[iPos];
            // Column sizes are capped at Int32.MaxValue, and unlimited-length columns are loaded
            // with that value, so any smaller size gets widened: Varchar(MAX) on the SQL Server
            // platform, longtext otherwise.
            if (oColumn.ColumnSize < Int32.MaxValue)
            {//--------------------
                string sSQl = MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? "ALTER TABLE " + sTable + " ALTER COLUMN " + oColumn.ColumnName + " Varchar(MAX) Null;"
                    : "ALTER TABLE " + sTable + " MODIFY COLUMN " + oColumn.ColumnName + " longtext NULL;";
                conn.ExecuteSQL(sSQl);
            }


            // Segments and fields are numbered from 1; fields are read at Y - 1 because Fields is
            // zero-based.
            for (int X = 1; X <= oMsg.SegmentCount; X++)
            {//--------------------------
                HTSQLHL7Segment oSeg = oMsg.GetSegment(X);
                UPSHL7SegmentTables oSchemaSeg;

                // On first sight of a segment, its tables are copied from the schema and their
                // existing columns are added to MessageDataColumns, so later lookups find them as
                // existing columns.
                iPos = BlankSegments.IndexOfKey(oSeg.SegmentName.ToUpper());
                if (iPos < 0)
                {
                    oSchemaSeg = GetUPSHL7SegmentTables(oSeg.SegmentName);
                    BlankSegments.Add(oSeg.SegmentName, oSchemaSeg);
                    AddNewColumns(oSchemaSeg);
                }
                else
                {
                    oSchemaSeg = BlankSegments.Values[iPos];
                }

                // Exists reflects only the A table; without it the whole segment is skipped and
                // listed once.
                if (!oSchemaSeg.Exists)
                {//-------------------
                    iPos = MissingSegmentTables.IndexOfKey(oSeg.SegmentName.ToUpper());
                    if (iPos < 0)
                    {//--------------
                        MissingSegmentTables.Add(oSeg.SegmentName.ToUpper(), oSeg.SegmentName);
                    }
                    continue;
                }

                for (int Y = 1; Y <= oSeg.Fields.Count; Y++)
                {//----------------
                    // OBX field 5 is left out here; GetColumnName maps it to a single
                    // OBX_RESULTDATA column rather than to numbered ones.
                    if (oSeg.SegmentName == "OBX" && Y == 5)
                    {
                        continue;
                    }

                    HTSQLHL7Field oField = oSeg.Fields[Y - 1];

                    if (oField.Value.Length == 0)
                    {//---------------
                        continue;
                    }

                    // Component 0 names the column for the whole field, e.g. PID field 3 gives
                    // PID_F3_C0.
                    string sField = GetColumnName(oSeg.SegmentName, Y, 0);
                    string sTable0;
                    UPSTable oTable0 = null;
                    // Fields 1 to 40 belong to the A table and 41 onward to the B table; with no B
                    // table the segment is listed in MissingSegmentBTables and those fields are
                    // skipped through the empty table name.
                    if (Y <= 40)
                    {//-------------
                        sTable0 = oSchemaSeg.ATable.TableName;
                        oTable0 = oSchemaSeg.ATable;
                    }
                    else
                    {
                        if (oSchemaSeg.BTable.Exists)
                        {//----------------
                            sTable0 = oSchemaSeg.BTable.TableName;
                            oTable0 = oSchemaSeg.BTable;
                        }
                        else
                        {
                            sTable0 = "";
                            if (MissingSegmentBTables.IndexOfKey(oSchemaSeg.SegmentName.ToUpper()) < 0)
                            {//-------------
                                MissingSegmentBTables.Add(oSchemaSeg.SegmentName.ToUpper(), oSchemaSeg.SegmentName);
                            }
                        }
                    }

                    if (sTable0.Length == 0)
                    {//---------
                        continue;
                    }

                    string sKey = (sTable0 + "." + sField).ToUpper();
                    iPos = MessageDataColumns.IndexOfKey(sKey);
                    SchemaTrainerColumn oCol;
                    // Whole-field columns get no truncation check, and a new one is created with
                    // size Int32.MaxValue.
                    if (iPos >= 0)
                    {//--------------
                        oCol = MessageDataColumns.Values[iPos];
                        oCol.IsC0Column = true;
                    }
                    else
                    {
                        oCol = new SchemaTrainerColumn(new UPSColumn(MyKey, oTable0, sField));
                        oCol.Exists = false;
                        oCol.ColumnSize = Int32.MaxValue;
                        oCol.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                        oCol.SQLDataType = "Varchar";
                        oCol.IsC0Column = true;
                        MessageDataColumns.Add(oCol.Key, oCol);
                    }
                    oCol.Value = oField.Value;

                    //'''''''''''''' Train the components
                    int iComps = oField.ComponentCount(1);
                    // Each component gets its own column in the same A or B table as its field,
                    // named with Z, e.g. PID field 5 component 2 gives PID_F5_C2.
                    for (int Z = 1; Z <= iComps; Z++)
                    {//---------------------------
                        string sVal = oField.GetComponentValue(Z, 1, 1);

                        sField = GetColumnName(oSeg.SegmentName, Y, Z);
                        sKey = (sTable0 + "." + sField).ToUpper();
                        iPos = MessageDataColumns.IndexOfKey(sKey);
                        SchemaTrainerColumn oCol2;
                        if (iPos >= 0)
                        {//--------------
                            oCol2 = MessageDataColumns.Values[iPos];
                            oCol2.IsC0Column = false;
                            oCol2.Value = sVal;
                            // The offending value is replaced only when it is longer than both the
                            // column and the previous suggestion, so across repeated segments the
                            // longest value wins. Example: with size 20, a 25-character value
                            // suggests 25 plus the padding, and a later 22-character value leaves
                            // that alone.
                            if (oCol2.Value.Length > oCol2.ColumnSize &&
                                oCol2.Value.Length > oCol2.SuggestedSize)
                            {//-----------------
                                oCol2.OffendingValue = sVal;
                                oCol2.SuggestedSize = sVal.Length + UsefulStrings.TruncatedColumnPaddingSize;
                            }
                        }
                        else
                        {
                            oCol2 = new SchemaTrainerColumn(new UPSColumn(MyKey, oTable0, sField));
                            oCol2.Exists = false;
                            // New component columns default to 30 characters; a 45-character value
                            // is flagged, with SuggestedSize set to 45 plus
                            // TruncatedColumnPaddingSize.
                            oCol2.ColumnSize = 30;
                            oCol2.BaseDataType = DBBaseDataTypeEnum.BDT_String;
                            oCol2.SQLDataType = "Varchar";
                            oCol2.IsC0Column = false;
                            oCol2.Value = sVal;
                            if (sVal.Length > oCol2.ColumnSize)
                            {
                                oCol2.OffendingValue = sVal;
                                oCol2.SuggestedSize = sVal.Length + UsefulStrings.TruncatedColumnPaddingSize;
                            }
                            MessageDataColumns.Add(oCol2.Key, oCol2);
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Builds the column name from the upper-case segment, F plus the field number and C plus
        /// the component number, e.g. ("pid", 3, 1) gives PID_F3_C1. OBX field 5 always maps to
        /// OBX_RESULTDATA, whatever the component.
        /// </summary>
        string GetColumnName(string segmentName, int fieldNumber, int componentNumber)
        {//------------------------------------------------------
            if (segmentName.ToUpper() == "OBX" && fieldNumber == 5)
            {//--------------
                return "OBX_RESULTDATA";
            }
            return segmentName.ToUpper() + "_F" + fieldNumber.ToString() + "_C" + componentNumber.ToString() + "";
        }

        /// <summary>
        /// Copies every column of whichever A and B tables exist into MessageDataColumns, keeping
        /// any entry already there under the same key. Any exception is caught and ignored, which
        /// leaves the columns added up to that point.
        /// </summary>
        internal void AddNewColumns(UPSHL7SegmentTables tb)
        {//------------------------
            try
            {//-----
                if (tb.ATable.Exists)
                {//----------
                    for (int I = 0; I < tb.ATable.UPSColumns.Count; I++)
                    {//---------
                        UPSColumn oCol = tb.ATable.UPSColumns.Values[I];
                        var oNewCol = new SchemaTrainerColumn(oCol);

                        int iPos = MessageDataColumns.IndexOfKey(oNewCol.Key);
                        if (iPos < 0)
                        {
                            MessageDataColumns.Add(oNewCol.Key, oNewCol);
                        }
                    }
                }
                if (tb.BTable.Exists)
                {//-----------------
                    for (int I = 0; I < tb.BTable.UPSColumns.Count; I++)
                    {//-----------
                        UPSColumn oCol = tb.BTable.UPSColumns.Values[I];
                        var oNewCol = new SchemaTrainerColumn(oCol);

                        int iPos = MessageDataColumns.IndexOfKey(oNewCol.Key);
                        if (iPos < 0)
                        {
                            MessageDataColumns.Add(oNewCol.Key, oNewCol);
                        }
                    }
                }

            }
            catch
            {//---------
            }
        }



        /// <summary>
        /// Resets the base schema lists and error state and empties all four trainer lists, so each
        /// pass starts from nothing.
        /// </summary>
        internal override void Clear()
        {//----------
            base.Clear();
            BlankSegments.Clear();
            MessageDataColumns.Clear();
            MissingSegmentTables.Clear();
            MissingSegmentBTables.Clear();
        }
    }
}
