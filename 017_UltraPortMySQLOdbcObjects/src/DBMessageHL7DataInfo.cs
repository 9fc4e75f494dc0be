/*
 * Holds the summary columns of one HL7Data row for a single message, read from a DataTable that
 * DBSchema hands in, and fetches the stored message text only when HL7Message is first read. The
 * constructor copies the parent schema's error state and then calls Fill, which resets every
 * property through Clear before reading row 0, so an empty or failed table leaves the defaults in
 * place. MessageExistsInSchema records the outcome: enUnknown when the table has no columns,
 * enFalse when it has columns but no rows, and enTrue after a full read. The HL7Message getter
 * depends on that flag and on MessageID, runs its own query on ParentSchema.conn and caches the
 * text.
 */
using System;
using System.Data;
using UltraPortMySQLOdbcObjects;

namespace UltraPortMySQLOdbcObjects
{
    public class DBMessageHL7DataInfo
    {
        /// <summary>
        /// Supplies the connection, the HL7Data table name and the oVB helper used below for
        /// quoting and for converting database values.
        /// </summary>
        internal DBSchema ParentSchema;
        internal VBFunctions oVB;
        internal DataTable HL7DataDataTable;
        public void ClearErrors() { LastException.Clear(); }
        public bool IsError { get { return LastException.HasException(); } private set { } }
        void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError { get { return LastException.ExceptionMessage; } }

        public HTException LastException { get; private set; } = new HTException();

        public string MessageID { get; internal set; } = "";
        private string _HL7Message = "";
        public HTExistenceState MessageExistsInSchema { get; internal set; } = HTExistenceState.enUnknown;
        public string MsgControl { get; internal set; } = "";
        public string PartnerApp { get; internal set; } = "";
        public DateTime LastLoaded { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        public DateTime DateLoaded { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        public string MsgType { get; internal set; } = "";
        public string MsgEvent { get; internal set; } = "";
        public string StatusMessage { get; internal set; } = "";
        public string VendorName { get; internal set; } = "";
        public string VendorVersion { get; internal set; } = "";

        /// <summary>
        /// oVB must be set before Fill runs because Fill converts every column through it. The
        /// schema's error is copied first: a successful Fill clears it, but the empty-table exits
        /// in Fill return before ClearErrors, so a failed lookup in DBSchema stays visible on this
        /// object.
        /// </summary>
        internal DBMessageHL7DataInfo(DBSchema oParentSchema, DataTable hl7DataTable)
        {
            ParentSchema = oParentSchema;
            oVB = ParentSchema.oVB;
            LastException.SetException(oParentSchema.LastException);
            Fill(hl7DataTable);
        }
        internal void Fill(DataTable dt)
        {
            try
            {
                // The table is kept even when it is empty, so callers can inspect what the lookup
                // returned.
                HL7DataDataTable = dt;
                Clear();
                // DBSchema passes a new column-less DataTable when the query fails, while a query
                // that ran but matched nothing has columns and zero rows; this test tells the two
                // apart.
                if (dt.Columns.Count == 0) { MessageExistsInSchema = HTExistenceState.enUnknown; return; }
                if (dt.Rows.Count == 0) { MessageExistsInSchema = HTExistenceState.enFalse; return; }
                // Only the first row is read; if the query matched several rows, the rest are
                // ignored.
                var dv = dt.DefaultView;

                MessageID = oVB.StringFromDB(dv[0]["MessageID"]);
                VendorName = oVB.StringFromDB(dv[0]["VendorName"]);
                VendorVersion = oVB.StringFromDB(dv[0]["VendorVersion"]);
                MsgControl = oVB.StringFromDB(dv[0]["MsgControl"]);
                PartnerApp = oVB.StringFromDB(dv[0]["PartnerApp"]);
                DateLoaded = oVB.DateTimeFromDB(dv[0]["DateLoaded"]);
                LastLoaded = oVB.DateTimeFromDB(dv[0]["LastLoaded"]);
                // Integer columns fall back to 0 when IntFromDB cannot produce a value, the same
                // value Clear sets.
                LoadCount = oVB.IntFromDB(dv[0]["LoadCount"], 0);
                MsgType = oVB.StringFromDB(dv[0]["MsgType"]);
                MsgEvent = oVB.StringFromDB(dv[0]["MsgEvent"]);
                Inbound = oVB.IntFromDB(dv[0]["Inbound"], 0);
                Outbound = oVB.IntFromDB(dv[0]["Outbound"], 0);
                Processed = oVB.IntFromDB(dv[0]["Processed"], 0);
                Warnings = oVB.IntFromDB(dv[0]["Warnings"], 0);
                Loaded = oVB.IntFromDB(dv[0]["Loaded"], 0);
                SchemaLoaded = oVB.IntFromDB(dv[0]["SchemaLoaded"], 0);
                StatusMessage = oVB.StringFromDB(dv[0]["StatusMessage"]);
                SegmentCount = oVB.IntFromDB(dv[0]["SegmentCount"], 0);
                MessageSize = oVB.IntFromDB(dv[0]["MessageSize"], 0);

                // Set only after every column has been read, so a missing column throws into the
                // catch before the flag becomes enTrue.
                MessageExistsInSchema = HTExistenceState.enTrue;
                ClearErrors();
            }
            catch (Exception ex)
            {
                // Clear undoes any properties already copied from the row and puts
                // MessageExistsInSchema back to enUnknown, so a half-read row is never exposed.
                Clear();
                LastException.SetException("System Error: " + ex.Message, "DBMessageInfo.Fill()", 312001);
            }
        }
        /// <summary>
        /// Besides resetting the summary fields, this empties the cached message text through the
        /// internal setter, so the next read of HL7Message queries the database again.
        /// </summary>
        internal void Clear()
        {
            MessageExistsInSchema = HTExistenceState.enUnknown;
            MessageID = ""; VendorName = ""; VendorVersion = ""; MsgControl = ""; PartnerApp = "";
            DateLoaded = SQLAPIGlobals.UndefinedDateValue;
            LastLoaded = SQLAPIGlobals.UndefinedDateValue;
            LoadCount = 0; MsgType = ""; MsgEvent = "";
            Inbound = 0; Outbound = 0; Processed = 0; Warnings = 0; Loaded = 0; SchemaLoaded = 0; StatusMessage = "";
            SegmentCount = 0; MessageSize = 0; HL7Message = "";
        }
        public string HL7Message
        {
            get
            {
                // Cache check: non-empty text is returned without a query, but a stored message
                // that is itself empty is queried again on every read.
                if (_HL7Message.Length > 0) { return _HL7Message; }
                // Without a confirmed row, MessageID may be empty or point to nothing, so the
                // query is not attempted.
                if (MessageExistsInSchema != HTExistenceState.enTrue)
                {
                    SetException("Invalid object state. MessageExistsInSchema must be TRUE.", "HL7Message~", 309001);
                    return "";
                }
                // The summary SELECT built by DBSchema leaves out the HL7Message column, so the
                // text is fetched here by MessageID only when asked for.
                string sql = "Select HL7Message From " + ParentSchema.HL7DataTableName + " WHERE MessageID = " + oVB.SQuote(MessageID) + ";";
                DataTable dt = ParentSchema.conn.OpenSQLDataTable(sql, ParentSchema.HL7DataTableName, false);
                // On a connection error the cache stays empty and the connection's exception is
                // copied, so a later read tries the query again.
                if (ParentSchema.conn.IsError)
                {
                    LastException.SetException(ParentSchema.conn.LastException);
                    return "";
                }
                ParentSchema.conn.CloseConnection();
                if (dt.Rows.Count == 0)
                {
                    SetException("HL7Data Record Not Found!", "HL7Messge~", 430012);
                    return "";
                }
                var dv = dt.DefaultView;
                // Caches the text so later reads skip the database.
                _HL7Message = oVB.StringFromDB(dv[0]["HL7Message"]);
                ClearErrors();
                return _HL7Message;
            }
            internal set { _HL7Message = value; }
        }
        /// <summary>
        /// These counters are filled from the row with a default of 0 and reset to 0 by Clear.
        /// </summary>
        public int Inbound { get; internal set; } = 0;
        public int Outbound { get; internal set; } = 0;
        public int LoadCount { get; internal set; } = 0;
        public int Processed { get; internal set; } = 0;
        public int Warnings { get; internal set; } = 0;
        public int Loaded { get; internal set; } = 0;
        public int SchemaLoaded { get; internal set; } = 0;
        public int SegmentCount { get; internal set; } = 0;
        public int MessageSize { get; internal set; } = 0;
    }
}
