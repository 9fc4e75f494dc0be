/*
 * Imports one parsed HL7 message into the schema tables of an API key and runs all of its SQL as
 * one transaction. The SQL covers an A and B table row per segment, a manifest row per segment,
 * warning-table rows and a header row. ImportHL7Message drives the work: it refreshes the schema
 * when needed, builds BlankSegments once, and has AddNewColumns create per-segment column entries.
 * It then checks for an earlier load of the same message, and has FillMessageDataColumns fill
 * UpdateTransaction and the missing and truncation lists. BuildErrorLogTransactions turns those
 * lists into ErrorLogTransaction rows, and BuildDeleteTransaction prepares the statements that
 * clear an earlier load. The per-message lists are instance fields cleared at the start of each
 * import, so calls on one instance must not overlap.
 */
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.Data;

using UltraPortMySQLOdbcObjects;


namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Keeps per-message working state in its fields, so the lists and counters describe only the
    /// most recent ImportHL7Message call.
    /// </summary>
    internal class SQLHL7Importer : UPSInfo
    {
        /// <summary>
        /// Segment tables keyed by upper-case segment name, built by AddAllBlankSegments from
        /// tables whose names end in _A; it is rebuilt only when empty, so it persists across
        /// imports until Clear empties it.
        /// </summary>
        internal SortedList<string, UPSHL7SegmentTables> BlankSegments = new SortedList<string, UPSHL7SegmentTables>();
        /// <summary>
        /// One entry per schema column per segment occurrence, filled by AddNewColumns;
        /// FillMessageDataColumns looks entries up by keys of the form index.table.column in upper
        /// case.
        /// </summary>
        internal SortedList<string, HL7ImporterColumn> MessageDataColumns = new SortedList<string, HL7ImporterColumn>();
        /// <summary>
        /// Segment names with no tables in BlankSegments, keyed in upper case so each name is
        /// recorded once per message.
        /// </summary>
        internal SortedList<string, string> MissingSegmentTables = new SortedList<string, string>();
        /// <summary>
        /// Columns whose component values were truncated; filled only when the key logs truncation
        /// to errors.
        /// </summary>
        internal List<HL7ImporterColumn> TruncationLogTransactions = new List<HL7ImporterColumn>();
        /// <summary>
        /// Placeholder columns for components that had no schema column, added when the key's level
        /// is AddToWarningTable.
        /// </summary>
        internal List<HL7ImporterColumn> MissingComponentLogTransactions= new List<HL7ImporterColumn>();
        /// <summary>
        /// Fields that have no _C0 column, keyed in upper case so each table and field pair appears
        /// once.
        /// </summary>
        internal SortedList<string, string> MissingFieldLogTransactions = new SortedList<string, string>();
        /// <summary>
        /// Statements that clear an earlier load; they are placed ahead of the import SQL before
        /// the transaction runs.
        /// </summary>
        internal List<string> DeleteTransaction = new List<string>();
        /// <summary>
        /// Empty until the import either reuses the stored MessageID of a duplicate or generates a
        /// new GUID.
        /// </summary>
        internal string MessageID = "";
        public bool CheckForDuplicateMessages { get; internal set;} = true;
        /// <summary>
        /// Collects the manifest rows and the A and B table rows for one message.
        /// </summary>
        internal TableInsertMakers UpdateTransaction;
        /// <summary>
        /// Collects warning-table rows; their SQL follows the segment SQL and comes before the
        /// header row.
        /// </summary>
        internal TableInsertMakers ErrorLogTransaction;
        internal List<string> ImportMessageSQL = new List<string>();
        /// <summary>
        /// The stored LoadCount of a reloaded message plus one, or 1 for a new message.
        /// </summary>
        internal int LoadCount;
        /// <summary>
        /// Warning rows actually queued, capped by MaximumErrorTableEntries; written to the header
        /// row's Warnings column.
        /// </summary>
        internal int WarningsLogged;
        /// <summary>
        /// When true, the next ImportHL7Message refreshes the schema before doing anything else.
        /// </summary>
        internal bool RefreshYourBase;
        /// <summary>
        /// Errors gathered while filling data columns; the first one becomes LastException and ends
        /// the import.
        /// </summary>
        internal List<HTException> FatalProcessingErrors = new List<HTException>();
         public DateTime OperationStarted { get; internal set;} = DateTime.Now;
        public DateTime OperationEnded { get; internal set;} = DateTime.Now; 
        /// <summary>
        /// One cap shared by all four kinds of warning rows for a message; a negative value is
        /// raised to 0 at import start, and 0 means no warning rows are written.
        /// </summary>
        public int MaximumErrorTableEntries { get;  set;} = 15;
        /// <summary>
        /// Counts every warning, including those past the cap that were not written.
        /// </summary>
        internal int WarningCount;
        public string TestSQL = "";
        /// <summary>
        /// The current time in the key's SQL dialect (SQL Server has no Now()).
        /// </summary>
        string SqlNow
        {
            get
            {
                return (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MicrosoftSQLServer || MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC) ? "GetDate()" : "Now()";
            }
        }

        /// <summary>
        /// Uses the given encoder as PreferredEncoder, or a new one from the key when it is null,
        /// and keeps a copy of it in MyEncoder; both TableInsertMakers are bound to this importer.
        /// </summary>
        internal SQLHL7Importer(SQLSchemaAPIKey oKey, HL7MessageEncoder preferredEncoder) :base(oKey)
        {
            if (preferredEncoder == null)
                PreferredEncoder = MyKey.NewEncoder();
            if (preferredEncoder != null)
                PreferredEncoder = preferredEncoder;
            MyEncoder = PreferredEncoder.Copy();
            this.RawHL7Message = "";
            UpdateTransaction = new TableInsertMakers(this);
            ErrorLogTransaction = new TableInsertMakers(this);
        }

        internal string RawHL7Message { get; set; }
        public HL7MessageEncoder PreferredEncoder { get; internal set; }

        /// <summary>
        /// Copy of PreferredEncoder made in the constructor.
        /// </summary>
        internal HL7MessageEncoder MyEncoder { get; set; }

        /// <summary>
        /// Set from the message during import; 0 after the reset at import start.
        /// </summary>
        internal int SegmentCount { get; set; }

        /// <summary>
        /// Takes the third underscore-separated part of each segment table name ending in _A as the
        /// segment name; for example, a name that upper-cases to AA_BB_CC_A yields CC. A name with
        /// fewer than three parts throws inside the try, so the method records 40120 and returns
        /// false. The same happens when one segment name is produced twice, because SortedList.Add
        /// rejects a duplicate key. Only segments whose GetUPSHL7SegmentTables result Exists are
        /// kept.
        /// </summary>
        private bool AddAllBlankSegments()
        {
            try
            {
                BlankSegments.Clear();
                string sKeyA = "_";
                for (int xTbl = 0; xTbl < SegmentTables.Count; xTbl++)
                {
                    UPSTable oTable = SegmentTables.Values[xTbl];
                    // VBRight compares the last two characters of the upper-cased name.
                    if (oVB.VBRight(oTable.TableName.ToUpper(), 2) == "_A")
                    {
                        string sSegment = oTable.TableName.ToUpper().Split(sKeyA[0])[2];
                        UPSHL7SegmentTables xSeg = GetUPSHL7SegmentTables(sSegment);
                        if (xSeg.Exists)
                        {
                            BlankSegments.Add(sSegment.ToUpper(), xSeg); 
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "AddBlankSegments()", 40120);
                return false;
            }
        }

        /// <summary>
        /// Clears RefreshYourBase only when the refresh succeeds, so a failed refresh leaves the
        /// flag as it was.
        /// </summary>
        internal bool DoBaseRefresh()
        {
            if (!Refresh())
                return false;
            RefreshYourBase = false;
            return true;
        }

        /// <summary>
        /// Returns an HL7ImportResults built with false on any failure, with the reason in
        /// LastException, and with true only after the transaction ran. The only writes go through
        /// RunTransaction near the end, so every earlier return leaves the database as it was.
        /// </summary>
        public HL7ImportResults ImportHL7Message(HTSQLHL7Message myMessage)
        {
            // The key's setting overrides the property on every call.
            CheckForDuplicateMessages = MyKey.CheckForDuplicateMessages;
             if (MaximumErrorTableEntries < 0)
                MaximumErrorTableEntries = 0;
            // Every per-message list and counter is reset here, because the instance keeps them
            // between calls.
            WarningsLogged = 0;
            ImportMessageSQL.Clear();
            MissingSegmentTables.Clear();
            TruncationLogTransactions.Clear();
            MessageDataColumns.Clear();
            FatalProcessingErrors.Clear();
            MissingComponentLogTransactions.Clear();
            MissingFieldLogTransactions.Clear();
            DeleteTransaction.Clear();
            UpdateTransaction.Clear();
            ErrorLogTransaction.Clear();
            WarningCount = 0;
            SegmentCount = 0;
            OperationStarted = DateTime.Now;
            // A schema that is not loaded, not valid, or flagged by an earlier failure is
            // refreshed first; a refresh that succeeds but still leaves the schema unusable also
            // ends the import.
            if (!SchemaIsLoaded || !SchemaIsValid || RefreshYourBase)
            {
                bool bSuccess = this.Refresh();
                if (!bSuccess)
                {
                    OperationEnded = DateTime.Now;
                    return new HL7ImportResults(this, false);

                }

                if (!SchemaIsLoaded || !SchemaIsValid)
                {
                     return new HL7ImportResults(this, false);

                }
            }

            RefreshYourBase = false;
            // BlankSegments is built once and then reused; Clear empties it so the next import
            // rebuilds it.
            if (BlankSegments.Count == 0)
            {
                if (!AddAllBlankSegments())
                {
                    RefreshYourBase = true;
                    OperationEnded = DateTime.Now;
                    return new HL7ImportResults(this, false);
                }
            }
            if (!myMessage.IsLoaded)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException(myMessage.LastException);
                return new HL7ImportResults(this, false);
            }

            // MSH 10.1 is required, because the duplicate check and the header row both use it.
            if (myMessage.MessageControlID.Length == 0)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException("Invalid HL7 Message (No Message Control ID MSH 10.1", "ImportHL7Message()",492022 );
                return new HL7ImportResults(this, false);

            }

            ClearErrors();
            RawHL7Message = myMessage.HL7RawValue;
            SegmentCount = myMessage.SegmentCount;
            // AddNewColumns also sets each segment's Index to its 1-based position, which
            // FillMessageDataColumns uses in its lookup keys, so this call must come first.
            if (!AddNewColumns(myMessage) )
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException(myMessage.LastException);
                return new HL7ImportResults(this, false);
            }

            bool bReLoad = false;

            MessageID = "";
            // A message counts as a duplicate when a header row has the same PartnerApp and
            // MsgControl; the first matching row supplies the MessageID and LoadCount to reuse.
            if (this.CheckForDuplicateMessages)
            {
                // Both values are wrapped by oVB.SQuote before they are joined into the query
                // text.
                string sSQL = "Select MessageID, LoadCount From " + MyKey.HL7DataTableName + " WHERE PartnerApp = " + oVB.SQuote(myMessage.PartnerAPP) + " AND MsgControl = " + oVB.SQuote(myMessage.MessageControlID);
                DataSet oMyData = conn.OpenSQLQuery(sSQL, "HL7Data" , false);
                // A DataSet with no tables is taken as a failed query, not as no match.
                if (oMyData.Tables.Count == 0)
                { 
                    RefreshYourBase = true;
                    OperationEnded = DateTime.Now;
                    LastException.SetException(conn.LastException);
                    return new HL7ImportResults(this, false);

                }
                DataView oV = oMyData.Tables[0].DefaultView;
                if (oV.Count > 0)
                {
                    // A reload also flags a schema refresh for the next import.
                    RefreshYourBase = true;
                    bReLoad = true;
                    MessageID = oVB.StringFromDB(oV[0]["MessageID"]);
                    LoadCount = int.Parse(oVB.StringFromDB(oV[0]["LoadCount"]));
                    // Delete statements are built now, while the manifest still lists the segments
                    // of the earlier load.
                    if (!BuildDeleteTransaction())
                    {
                        OperationEnded = DateTime.Now;
                        return new HL7ImportResults(this, false);
                    }
                }
            }
            // A new message, or any message when duplicate checking is off, gets a fresh GUID.
            if (MessageID.Length == 0)
                MessageID = Guid.NewGuid().ToString();
            // The id is set on the message before FillMessageDataColumns, which writes
            // msg.MessageID into each A and B table row.
            myMessage.MessageID = MessageID;
            if (!FillMessageDataColumns(myMessage))
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                return new HL7ImportResults(this, false);
            }
            // One manifest row per segment, numbered from 1 in SegmentIDX; segment data is stored
            // only when the key asks for it. The third argument of Add is true for text values and
            // false for numbers and SQL expressions such as SqlNow.
            for (int oSeg = 1; oSeg <= myMessage.SegmentCount; oSeg++)
            {
                TableInsertMaker oInsert = new TableInsertMaker(this, MyKey.MessageManifestTableName, oSeg);
                HTSQLHL7Segment mySegment = myMessage.GetSegment(oSeg);
                oInsert.Add("MessageID", MessageID, true);
                oInsert.Add("SegmentName", mySegment.SegmentName, true);
                oInsert.Add("SegmentIDX", oSeg.ToString(),false);
                if (MyKey.StoreSegmentDataInManifest)
                    oInsert.Add("SegmentData", mySegment.Value, true);
                UpdateTransaction.Add(oInsert);
            }


            // Fatal errors from FillMessageDataColumns are checked only after every segment is
            // processed, and the first one is reported.
            if (FatalProcessingErrors.Count > 0)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException(FatalProcessingErrors[0]);
                return new HL7ImportResults(this, false);

            }

            // Each of the four lists fails the import only when the message's level for it is
            // Fatal; otherwise it may become warning rows below. The failing exception is also
            // added to FatalProcessingErrors.
            if (MissingSegmentTables.Count > 0 && myMessage.UnknownSegmentWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException("Operation failed due to 'TREAT AS FATAL' settings [Missing Segment Tables].", "ImportHL7Message()", SQLAPIGlobals.MissingTableFatalExceptionNumber);
                FatalProcessingErrors.Add(LastException.Copy());
                return new HL7ImportResults(this, false);

            }

            if (MissingComponentLogTransactions.Count > 0 && myMessage.UnknownComponentWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException("Operation failed due to 'TREAT AS FATAL' settings [Missing Segment Columns].", "ImportHL7Message()", SQLAPIGlobals.MissingColumnFatalExceptionNumber);
                FatalProcessingErrors.Add(LastException.Copy());
                return new HL7ImportResults(this, false);

            }

            if (MissingFieldLogTransactions.Count > 0 && myMessage.UnknownFieldWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException("Operation failed due to 'TREAT AS FATAL' settings [Missing Segment Fields].", "ImportHL7Message()", SQLAPIGlobals.MissingFieldFatalExceptionNumber);
                FatalProcessingErrors.Add(LastException.Copy());
                return new HL7ImportResults(this, false);

            }

            if (TruncationLogTransactions.Count > 0 && myMessage.DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal)
            {
                RefreshYourBase = true;
                OperationEnded = DateTime.Now;
                LastException.SetException("Operation failed due to 'TREAT AS FATAL' settings [Truncation Errors].", "ImportHL7Message()", SQLAPIGlobals.DataTruncationFatalExceptionNumber);
                FatalProcessingErrors.Add(LastException.Copy());
                return new HL7ImportResults(this, false);

            }





            // Warning rows are built before the header so that WarningsLogged is final when it is
            // written to the Warnings column.
            BuildErrorLogTransactions();
            TableInsertMaker oTransaction = new TableInsertMaker(this, MyKey.HL7DataTableName, 0);

            // A reload turns the header into an update of the existing row by MessageID and raises
            // the count, for example from a stored 2 to 3. A new message inserts MessageID and
            // DateLoaded and starts at 1.
            if (bReLoad) {
                oTransaction.IsInsert = false;
                oTransaction.WhereClause = "WHERE MessageID = " + sQuote(MessageID);
                LoadCount += 1;
            }
            else
            {
                oTransaction.Add("MessageID", MessageID, true);
                oTransaction.Add("DateLoaded", SqlNow, false);
                LoadCount = 1;
            }
            // The vendor name is passed through TruncateTo with a limit of 50.
            oTransaction.Add("VendorName", oVB.TruncateTo(MyKey.HL7VendorName,50), true);
            oTransaction.Add("VendorVersion", MyKey.HL7VendorVersion, true);
            oTransaction.Add("MsgControl", myMessage.MessageControlID, true);
            oTransaction.Add("LastLoaded", SqlNow, false);
            oTransaction.Add("LoadCount", LoadCount.ToString(), false);
            // An empty message type is stored as {None}.
            if (myMessage.MessageType.Length == 0)
                oTransaction.Add("MsgType", "{None}", true);
            else
                oTransaction.Add("MsgType", myMessage.MessageType, true);
            oTransaction.Add("MsgEvent", myMessage.MessageEvent, true);
            oTransaction.Add("Inbound", "1", false);
            oTransaction.Add("Outbound", "0", false);
            oTransaction.Add("Processed", "0", false);
            oTransaction.Add("Loaded", "1", false);
            oTransaction.Add("SchemaLoaded", "1", false);
            oTransaction.Add("HL7Format", "1", false);
            // Without duplicate checking, PartnerAPP holds the generated MessageID instead of the
            // sending application.
            if (this.CheckForDuplicateMessages)
                oTransaction.Add("PartnerAPP", myMessage.PartnerAPP, true);
            else
                oTransaction.Add("PartnerAPP", MessageID, true);
            if (bReLoad)
                oTransaction.Add("StatusMessage", "[API KeyID: " + MyKey.APIKeyID + "] Message reloaded successfully", true);
            else
                oTransaction.Add("StatusMessage", "[API KeyID: " + MyKey.APIKeyID + "] Message loaded successfully", true);
            oTransaction.Add("Warnings", this.WarningsLogged.ToString(),false);
            // MessageSize is the character length of the message's Value, which is also stored in
            // HL7Message.
            string sVal = myMessage.Value;
            oTransaction.Add("MessageSize", sVal.Length.ToString(),false);
            oTransaction.Add("SegmentCount", myMessage.SegmentCount.ToString(),false);
            oTransaction.Add("HL7Message", sVal, true);


            // Messages of 5000 or more segments use GenerateUnionAll instead of GenerateSQL for
            // the manifest and segment rows.
            if (myMessage.SegmentCount >= 5000)
                this.ImportMessageSQL = UpdateTransaction.GenerateUnionAll();
            else
                this.ImportMessageSQL = UpdateTransaction.GenerateSQL();

             if (this.ErrorLogTransaction.Count > 0)
                this.ImportMessageSQL.AddRange(this.ErrorLogTransaction.GenerateSQL());
            // The header row has not been added yet, so this check sees only the segment and
            // warning statements; an empty list means UpdateTransaction produced no SQL.
            if (this.ImportMessageSQL.Count == 0)
            {
                OperationEnded = DateTime.Now;
                LastException.SetException("Error creating SQL Import Transaction()", "ImportHL7Message()", 888623);
                return new HL7ImportResults(this, false);

            }
            
            // The header insert or update comes last among the import statements.
            ImportMessageSQL.Add(oTransaction.GenerateSQL());

            // The deletes run first, in the same transaction as the import, so a failed import
            // leaves the old rows and the header row as they were.
            if (DeleteTransaction.Count > 0)
            {
                ImportMessageSQL.InsertRange(0, DeleteTransaction);
            }
            // RunTransaction receives the deletes, segment rows, warning rows and header together;
            // on failure its error message and number are passed on through LastException.
            if (!conn.RunTransaction(this.ImportMessageSQL,-1))
            {
                OperationEnded = DateTime.Now;
                LastException.SetException("Load Failed: " + conn.LastException.ExceptionMessage, "ImportHL7Message()", conn.LastException.ExceptionNumber);
                return new HL7ImportResults(this, false);

            }
            // On success the message records its new load count and that it now exists in the
            // schema.
            myMessage.LoadCount = LoadCount;
            myMessage.ExistsInSchema = true;
            OperationEnded = DateTime.Now;
            return new HL7ImportResults(this, true);

        }

        /// <summary>
        /// Turns the four lists into warning-table rows in this order: missing segments, missing
        /// fields, missing components, then truncations. Each kind is written only when the key's
        /// setting says to log it. WarningsLogged is shared across kinds, so earlier kinds use up
        /// the cap first, while WarningCount counts every entry. For example, with a cap of 15, ten
        /// missing segments and ten missing fields give ten segment rows and five field rows,
        /// WarningsLogged 15 and WarningCount 20.
        /// </summary>
        void BuildErrorLogTransactions()
        {
            if (MissingSegmentTables.Count > 0 && MyKey.UnknownSegmentWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable)
            {
                for (int xVal = 0; xVal < MissingSegmentTables.Count; xVal++)
                {
                    if (WarningsLogged < MaximumErrorTableEntries)
                    {
                        // The number passed to each row is its list index plus an offset per kind:
                        // 0 here, then 1000, 10000 and 100000.
                        TableInsertMaker oEntry = new TableInsertMaker(this, MyKey.MessageErrorsTableName, xVal);
                        oEntry.Add("Error_ID", Guid.NewGuid().ToString(), true);
                        oEntry.Add("DateLoaded", SqlNow, false);
                        oEntry.Add("MessageID", this.MessageID, true);
                        string sMsg = MissingSegmentTables.Values[xVal];
                        oEntry.Add("ErrorMessage", "There are no schema tables to support the [" + sMsg + "] HL7 segment", true);
                        this.ErrorLogTransaction.Add(oEntry);
                        WarningsLogged += 1;
                    }
                    WarningCount += 1;
                }
            }
            if (MissingFieldLogTransactions.Count > 0 && MyKey.UnknownFieldWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable)
            {
                for (int xVal = 0; xVal < MissingFieldLogTransactions.Count; xVal++)
                {
                    if (WarningsLogged < MaximumErrorTableEntries)
                    {
                        TableInsertMaker oEntry = new TableInsertMaker(this, MyKey.MessageErrorsTableName, xVal + 1000);
                        string sVal = MissingFieldLogTransactions.Values[xVal];
                        oEntry.Add("Error_ID", Guid.NewGuid().ToString(), true);
                        oEntry.Add("DateLoaded", SqlNow, false);
                        oEntry.Add("MessageID", this.MessageID, true);
                        oEntry.Add("ErrorMessage", "This HL7 field is missing [" + sVal + " + any component fields] from the Schema Tables.", true);
                        this.ErrorLogTransaction.Add(oEntry);
                        WarningsLogged += 1;

                    }
                    WarningCount += 1;
                }
            }
            if (MissingComponentLogTransactions.Count > 0 && MyKey.UnknownComponentWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable)
            {
                for (int xVal = 0; xVal < MissingComponentLogTransactions.Count; xVal++)
                {
                    if (WarningsLogged < MaximumErrorTableEntries)
                    {
                        TableInsertMaker oEntry = new TableInsertMaker(this, MyKey.MessageErrorsTableName, xVal + 10000);
                        HL7ImporterColumn oCol = MissingComponentLogTransactions[xVal];
                        oEntry.Add("Error_ID", Guid.NewGuid().ToString(), true);
                        oEntry.Add("DateLoaded", SqlNow, false);
                        oEntry.Add("MessageID", this.MessageID, true);
                        oEntry.Add("ErrorMessage", "This data column [" + oCol.ColumnName + "] is missing from the table [" + oCol.TableName + "].", true);
                        this.ErrorLogTransaction.Add(oEntry);
                        WarningsLogged += 1;

                    }
                    WarningCount += 1;
                }
            }
            if (TruncationLogTransactions.Count > 0 && MyKey.LogTruncationToErrors())
            {
                for (int xVal = 0; xVal < TruncationLogTransactions.Count; xVal++)
                {
                    if (WarningsLogged < MaximumErrorTableEntries)
                    {
                        TableInsertMaker oEntry = new TableInsertMaker(this, MyKey.MessageErrorsTableName, xVal + 100000);
                        HL7ImporterColumn oCol = TruncationLogTransactions[xVal];

                        oEntry.Add("Error_ID", Guid.NewGuid().ToString(), true);
                        oEntry.Add("DateLoaded", SqlNow, false);
                        oEntry.Add("MessageID", this.MessageID, true);
                        // Reports the column size the value was cut to and the size it needed,
                        // from the column's ColumnSize and SuggestedSize.
                        string sVal = "Value in table [" + oCol.TableName + "] column [" + oCol.ColumnName + "] was truncated to " + oCol.ColumnSize.ToString() + " bytes from " + oCol.SuggestedSize.ToString() + " bytes. ";
                        string sTest = oCol.OffendingValue;
                        // Values longer than 256 characters are cut to 250 and followed by a count
                        // of the rest; for example, a 300-character value ends with ...+50
                        // additional characters.
                        if (sTest.Length > 256)
                        {
                            sTest = oVB.TruncateTo(oCol.OffendingValue, 250);
                            sTest += "...+" + (oCol.OffendingValue.Length - 250).ToString() + " additional characters.";
                        }
                        sVal += "Offending value = " + sTest;
                        oEntry.Add("ErrorMessage", sVal, true);
                        this.ErrorLogTransaction.Add(oEntry);
                        WarningsLogged += 1;
                    }
                    WarningCount += 1;
                }
            }
        }

        private string sQuote(string sVal)
        {
            return oVB.SQuote(sVal);
        }

        /// <summary>
        /// Builds, without running them, the statements that clear an earlier load of MessageID. In
        /// order, they remove its warning rows, its ACK rows, its rows in the A and B tables of
        /// each segment the manifest lists, and its manifest rows. The last statement resets the
        /// header row's flags and nulls HL7Message instead of deleting the row, because the import
        /// then updates that same row. Any exception records 60820 and returns false.
        /// </summary>
        bool BuildDeleteTransaction()
        {
            DeleteTransaction.Clear();
            try
            {
                string sSQL = "DELETE FROM " + MyKey.MessageErrorsTableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                DeleteTransaction.Add(sSQL);
                sSQL = "DELETE FROM " + MyKey.MessageACKSTableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                DeleteTransaction.Add(sSQL);
                sSQL = "SELECT Distinct SegmentName From " + MyKey.MessageManifestTableName + " Where MessageID = " + oVB.SQuote(MessageID) + ";";
                // Clears old connection errors so that a failure reported below comes from this
                // query.
                conn.ClearErrors();
                // The manifest is read now, before the transaction deletes its rows.
                DataSet oData = conn.OpenSQLQuery(sSQL, "", false);
                if (oData.Tables.Count == 0)
                {
                    LastException.SetException(conn.LastException);
                    return false;

                }
                DataView oV = oData.Tables[0].DefaultView;
                for (int xRow = 0; xRow < oV.Count; xRow++)
                {
                    string segment = oVB.StringFromDB(oV[xRow]["SegmentName"]);
                    // Manifest names are upper-cased to match BlankSegments keys; a name not found
                    // there gets no A or B table delete.
                    int xSegment = BlankSegments.IndexOfKey(segment.ToUpper());
                    if (xSegment >= 0)
                    {
                        UPSHL7SegmentTables oSeg = BlankSegments.Values[xSegment];
                        if (oSeg.ATable.Exists)
                        {
                            sSQL = "DELETE FROM " + oSeg.ATable.TableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                            DeleteTransaction.Add(sSQL);
                        }
                        if (oSeg.BTable.Exists)
                        {
                            sSQL = "DELETE FROM " + oSeg.BTable.TableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                            DeleteTransaction.Add(sSQL);
                        }
                    }
                }
                sSQL = "DELETE FROM " + MyKey.MessageManifestTableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                DeleteTransaction.Add(sSQL);
                sSQL = "Update " + MyKey.HL7DataTableName + " Set Processed = 0, Loaded = 0, SchemaLoaded = 0, HL7Message = Null WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                DeleteTransaction.Add(sSQL);
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "BuildDeleteTransaction()", 60820);
                return false;
            }
        }

        /// <summary>
        /// For each segment with tables in BlankSegments, queues an A and/or B table row holding
        /// MessageID and IDX, then puts each non-empty field into its component columns. Segments
        /// without tables go to MissingSegmentTables and fields without a _C0 column go to
        /// MissingFieldLogTransactions. Missing component columns are handled by the key's
        /// UnknownComponentWarningLevel. Any exception records 509210 and returns false.
        /// </summary>
        private bool FillMessageDataColumns(HTSQLHL7Message msg)
        {
            try
            {
                for (int xSeg = 1; xSeg <= msg.SegmentCount; xSeg++)
                {
                    HTSQLHL7Segment mySegment = msg.GetSegment(xSeg);
                    int xTable = this.BlankSegments.IndexOfKey(mySegment.SegmentName.ToUpper());
                    if (xTable >= 0)
                    {
                        UPSHL7SegmentTables oTableCollection = BlankSegments.Values[xTable];
                        
                        TableInsertMaker oTransA = null;
                        TableInsertMaker oTransB = null;
                        if (oTableCollection.ATable.Exists)
                        {
                            oTransA = new TableInsertMaker(this, oTableCollection.ATable.TableName, xSeg);
                            oTransA.Add("MessageID", msg.MessageID, true);
                            oTransA.Add("IDX", xSeg.ToString(), false);
                            this.UpdateTransaction.Add(oTransA);
                        }
                        if (oTableCollection.BTable.Exists)
                        {
                            oTransB = new TableInsertMaker(this, oTableCollection.BTable.TableName, xSeg);
                            oTransB.Add("MessageID", msg.MessageID, true);
                            oTransB.Add("IDX", xSeg.ToString(), false);
                            this.UpdateTransaction.Add(oTransB);

                        }
                        else
                            oTransB = new TableInsertMaker(this, oTableCollection.BTable.TableName, xSeg);
                        for (int xField = 1; xField <= mySegment.Fields.Count; xField++)
                        {
                            string sTable;
                            // Fields 1 to 40 belong to the A table and later fields to the B
                            // table.
                            if (xField <= 40)
                                sTable = mySegment.ATableName;
                            else
                                sTable = mySegment.BTableName;
                            HTSQLHL7Field myField = mySegment.Field(xField);
                            string sValue = myField.Value;
                            bool bTruncationIssue = true;
                            // OBX field 5 goes whole into the OBX_RESULTDATA column of the A table
                            // and skips component handling; when that column is absent, the value
                            // is dropped with no warning.
                            if (mySegment.SegmentName == "OBX" && xField == 5)
                            {
                                if (sValue.Length > 0)
                                {
                                    // Keys take the form index.table.column; for example, segment
                                    // 3 in table T gives 3.T.OBX_RESULTDATA before upper-casing.
                                    string columnName = mySegment.Index.ToString() + "." + sTable + ".OBX_RESULTDATA";
                                    int xColumn = MessageDataColumns.IndexOfKey(columnName.ToUpper());
                                    if (xColumn >= 0)
                                    {
                                        HL7ImporterColumn oCol = MessageDataColumns.Values[xColumn];
                                        oCol.SetValue(sValue);
                                        oCol.MessageID = this.MessageID;
                                        oTransA.Add("OBX_RESULTDATA", oCol.Value, true);
                                        bTruncationIssue = false;
                                    }
                                    else
                                    {
                                        bTruncationIssue = false;
                                    }
                                }
                                

                            }
                            // Empty fields are skipped, so they add no column values and no
                            // warnings.
                            if (sValue.Length > 0 & bTruncationIssue)
                            {
                                // The field's _C0 column decides whether the field is known; for
                                // field 2 of a PID segment at index 3 in table T, the key is
                                // 3.T.PID_F2_C0.
                                string zcName = mySegment.SegmentName + "_F" + xField.ToString() + "_C0";
                                string columnName = mySegment.Index.ToString() + "." + sTable + "." + zcName;

                                int xColumn = this.MessageDataColumns.IndexOfKey(columnName.ToUpper());
                                if (xColumn >= 0)
                                {
                                    bool bUsingC0 = false;
                                    HL7ImporterColumn oCol = MessageDataColumns.Values[xColumn];
                                    oCol.MessageID = this.MessageID;
                                    // A field holding the encoder's repeat or sub-component
                                    // delimiter is flagged to be stored whole in _C0 as well.
                                    if (sValue.Contains(mySegment.ParentMessage.MyEncoder.RepeatDelimiter) || sValue.Contains(mySegment.ParentMessage.MyEncoder.SubComponentDelimiter))
                                        bUsingC0 = true;
                                    // Each component goes to its own _C1, _C2, and so on column,
                                    // using the column's TruncatedValue.
                                    for (int xVal = 1; xVal <= myField.ComponentCount(1); xVal ++)
                                    {
                                        
                                        string cName = mySegment.SegmentName + "_F" + xField.ToString() + "_C" + xVal.ToString();
                                        string  cColumnName = mySegment.Index.ToString() + "." + sTable + "." + cName;
                                        string cValue = myField.GetComponentValue(xVal,1,1);
                                        int xcColumn = MessageDataColumns.IndexOfKey(cColumnName.ToUpper());
                                        if (xcColumn >= 0)
                                        {
                                            HL7ImporterColumn oCCol = MessageDataColumns.Values[xcColumn];
                                            oCCol.SetValue(cValue);
                                            if (xField <= 40)
                                            {
                                                oTransA.Add(cName, oCCol.TruncatedValue, true);
                                            }
                                            else
                                            {
                                                oTransB.Add(cName, oCCol.TruncatedValue, true);
                                            }
                                            oCCol.MessageID = this.MessageID;
                                            // A truncated component is logged when the key says
                                            // so, and it also triggers the whole-field _C0 copy
                                            // when the key uses C0 columns for truncation.
                                            if (oCCol.HasTruncationIssues())
                                            {
                                                if (this.MyKey.UseC0ColumnsForTruncation())
                                                    bUsingC0 = true;
                                                if (MyKey.LogTruncationToErrors())
                                                {
                                                      
                                                    this.AddTruncationLogTransaction(oCCol);
                                                }
                                            }
                                            
                                        }
                                        else
                                        {
                                            // For a component with no column, Fatal queues an
                                            // error that ends the import later. AddToWarningTable
                                            // records a column placeholder marked as not existing,
                                            // and UseColumnC0 stores the whole field in _C0.
                                            if (this.MyKey.UnknownComponentWarningLevel != SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing)
                                            {
                                               switch (this.MyKey.UnknownComponentWarningLevel)
                                                {
                                                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:

                                                        HTException oEx = new HTException();
                                                        oEx.SetException("FATAL ERROR- Missing Schema Column [" + cName + "]", "SchemaProfile-Fatal()", SQLAPIGlobals.MissingColumnFatalExceptionNumber);
                                                        this.FatalProcessingErrors.Add(oEx);
                                                        break;
                                                    
                                                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                                                        int xSegTables = this.BlankSegments.IndexOfKey(mySegment.SegmentName);
                                                        UPSHL7SegmentTables bSeg = BlankSegments.Values[xSegTables];
                                                        UPSTable oT;
                                             
                                                        if (xField <= 40)
                                                            oT = bSeg.ATable;
                                                        else
                                                            oT = bSeg.BTable;
                                                        HL7ImporterColumn oCol1 = new HL7ImporterColumn(this.MyKey, oT, cName, mySegment.Index);
                                                        oCol1.Exists = false;
                                                        oCol1.MessageID = this.MessageID;
                                                        this.AddMissingComponentLogTransaction(oCol1);
                                                        break;
                                                    
                                                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:         // Add data to column C0 for field
                                                        bUsingC0 = true;
                                                        break;
                                                }
                                            }
                                        }
                                    }
                                    // The raw field value goes into _C0 in the same A or B row as
                                    // the components.
                                    if (bUsingC0)
                                    {
                                        oCol.SetValue(sValue);
                                        if (xField <= 40)
                                            oTransA.Add(oCol.ColumnName, oCol.Value, true);
                                        else
                                            oTransB.Add(oCol.ColumnName, oCol.Value, true);
                                    }
                                }
                                else
                                {
                                    // Recorded once per table and field; for example, table T,
                                    // segment PID and field 2 give TPID_F2_C0.
                                    string sTest = sTable.ToUpper() + mySegment.SegmentName + "_F" + xField.ToString() + "_C0";
                                    if (this.MissingFieldLogTransactions.IndexOfKey(sTest.ToUpper()) < 0)
                                        MissingFieldLogTransactions.Add(sTest.ToUpper(), sTest);
                                }
                            }
                        }
                    }
                    else
                    {
                        // Each unknown segment name is recorded once per message.
                        if (this.MissingSegmentTables.IndexOfKey(mySegment.SegmentName.ToUpper()) < 0)
                            MissingSegmentTables.Add(mySegment.SegmentName.ToUpper(), mySegment.SegmentName);
                    }
                }
                
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "FillMessageDataColumns()", 509210);
                return false;
            }


        }

        void AddTruncationLogTransaction(HL7ImporterColumn oCol)
        {
            this.TruncationLogTransactions.Add(oCol);
        }

        void AddMissingComponentLogTransaction(HL7ImporterColumn oCol)
        {
            this.MissingComponentLogTransactions.Add(oCol);
        }

        /// <summary>
        /// Builds a column name from segment, field and component, upper-casing the segment; for
        /// example, (pid, 3, 1) gives PID_F3_C1, and OBX field 5 always maps to OBX_RESULTDATA.
        /// </summary>
        string GetColumnName(string segmentName, int fieldNumber, int componentNumber)
        {
            if (segmentName.ToUpper() == "OBX" && fieldNumber == 5)
                return "OBX_RESULTDATA";
            
            return segmentName.ToUpper() + "_F" + fieldNumber.ToString() + "_C" + componentNumber.ToString();
               
        }

        /// <summary>
        /// Numbers each segment from 1 in Index and makes one HL7ImporterColumn per schema column
        /// of its A and B tables, passing that number, so repeated segments get separate entries.
        /// An entry whose ColumnKey already exists is skipped. On any exception it returns false,
        /// and the caller then reports the message's LastException.
        /// </summary>
        internal bool AddNewColumns(HTSQLHL7Message msg)
        {
            try
            {
                MessageDataColumns.Clear();
                for (int xMy = 1; xMy <= msg.SegmentCount; xMy ++)
                {
                    HTSQLHL7Segment mySegment = msg.GetSegment(xMy);
                    mySegment.Index = xMy;
                    int xPos = this.BlankSegments.IndexOfKey(mySegment.SegmentName);
                    if (xPos >= 0)
                    {
                        UPSHL7SegmentTables oTable = BlankSegments.Values[xPos];
                        if (oTable.ATable.Exists)
                            for (int xCol = 0; xCol < oTable.ATable.UPSColumns.Count; xCol++)
                            {
                                HL7ImporterColumn oVal = new HL7ImporterColumn(oTable.ATable.UPSColumns.Values[xCol], xMy);
                                if (MessageDataColumns.IndexOfKey(oVal.ColumnKey) < 0)
                                    MessageDataColumns.Add(oVal.ColumnKey, oVal);
                            }
                        if (oTable.BTable.Exists)
                        {
                            for (int xCol = 0; xCol < oTable.BTable.UPSColumns.Count; xCol++)
                            {
                                HL7ImporterColumn oVal = new HL7ImporterColumn(oTable.BTable.UPSColumns.Values[xCol], xMy);
                                if (MessageDataColumns.IndexOfKey(oVal.ColumnKey) < 0)
                                    MessageDataColumns.Add(oVal.ColumnKey, oVal);
                            }

                        }

                    }
                    
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Besides the per-message lists, it also empties BlankSegments and resets MessageID and
        /// LoadCount, so the next import rebuilds the segment map.
        /// </summary>
        internal override void Clear()
        {
            
            base.Clear();
            this.BlankSegments.Clear();
            this.MessageDataColumns.Clear();
            this.MissingSegmentTables.Clear();
            this.MissingComponentLogTransactions.Clear();
            this.MissingFieldLogTransactions.Clear();
            this.MessageID = "";
            this.LoadCount = 0;
            this.ImportMessageSQL.Clear();
          }

       }
}
