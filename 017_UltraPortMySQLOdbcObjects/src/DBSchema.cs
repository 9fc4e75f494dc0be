/*
 * Extends UPSInfo with the names of three per-schema tables derived from SchemaPrefix and with
 * lookups against the HL7Data table. GetHL7DataInfo and FindMessage build a SELECT through
 * GenerateHL7DataSelectSQL, run it on conn and return a DBMessageHL7DataInfo rather than null,
 * passing a column-less DataTable on failure so the info ends as enUnknown, while a query that ran
 * but matched nothing gives enFalse. OpenMessage chains GetHL7DataInfo into a DBMessageManifest,
 * which loads the segments only when the message row exists.
 */
using System;
using System.Text;
using System.Data;

using UltraPortMySQLOdbcObjects;

namespace UltraPortMySQLOdbcObjects
{
    public class DBSchema : UPSInfo
    {
        /// <summary>
        /// Its BlankDT columns decide which columns the summary SELECT lists.
        /// </summary>
        internal UPSTable HL7DataUPSTable;
        /// <summary>
        /// With SchemaPrefix ABC the tables are ABC_HL7Data, ABC_MessageManifest and
        /// ABC_MessageErrors.
        /// </summary>
        public DBSchema(SQLSchemaAPIKey oKey)
            : base(oKey)
        {
            // Establish table names
            HL7DataTableName = SchemaPrefix + "_HL7Data";
            ManifestTableName = SchemaPrefix + "_MessageManifest";
            MessageErrorsTableName = SchemaPrefix + "_MessageErrors";

            // Load descriptor retrieval handles
            HL7DataUPSTable = GetSchemaTable(HL7DataTableName);

        }

        public string LastSQLStatement { get; internal set; }

        public string HL7DataTableName { get; internal set; }
        public string ManifestTableName { get; internal set; }
        public string MessageErrorsTableName { get; internal set; }

        /// <summary>
        /// Lists every column of the blank HL7Data table except HL7MESSAGE, compared
        /// case-insensitively, so the potentially large message text is left for
        /// DBMessageHL7DataInfo to load on demand. Columns MessageID, HL7Message and MsgType give
        /// SELECT MessageID, MsgType, then FROM and the table name, then the caller's clause. An
        /// empty clause gets no terminating semicolon; a blank table without columns or an
        /// exception returns an empty string.
        /// </summary>
        internal string GenerateHL7DataSelectSQL(string sqlWhereAndOrderBy)
        {
            try
            {
                DataTable fdtBlank = HL7DataUPSTable.BlankDT;
                if (fdtBlank.Columns.Count == 0)
                {
                    LastException.SetException("Error accessing HL7Data DataTable", "GenerateHL7DataSQL()", 932215);
                    return "";
                }

                // Build select string
                var sb = new StringBuilder("SELECT ");
                int iFields = 0;
                for (int i = 0; i < fdtBlank.Columns.Count; i++)
                {
                    if (fdtBlank.Columns[i].ColumnName.ToUpper() == "HL7MESSAGE") { continue; }
                    iFields++;
                    if (iFields > 1) { sb.Append(", "); }
                    sb.Append(fdtBlank.Columns[i].ColumnName);
                }
                sb.Append(Environment.NewLine + " FROM " + HL7DataTableName + " ");
                string ds;
                if (sqlWhereAndOrderBy.Length > 0)
                {
                    sb.Append(sqlWhereAndOrderBy);
                    if (oVB.VBRight(sqlWhereAndOrderBy, 1) != ";") { sb.Append(";"); }
                    ds = sb.ToString();
                }
                else { ds = sb.ToString(); }

                ClearErrors();
                return ds;
            }
            catch (Exception ex)
            {
                LastException.SetException("System Error: " + ex.Message, "GenerateHL7DataSQL()", 568441);
                return "";
            }
        }

        // It's assumed that these descriptors are set in the local environment
        //  from a prior connection attempt.
        public DBMessageHL7DataInfo GetHL7DataInfo(string messageID)
        {
            try
            {
                string wc = "Where MessageID = " + oVB.SQuote(messageID);
                string sql = GenerateHL7DataSelectSQL(wc);
                LastSQLStatement = sql;
                DataTable dt = conn.OpenSQLDataTable(sql, HL7DataTableName, false);

                // The column-less table makes the returned info enUnknown, and its constructor
                // copies the connection error just stored here.
                if (conn.IsError) { LastException.SetException(conn.LastException); return new DBMessageHL7DataInfo(this, new DataTable()); }
                conn.CloseConnection();

                ClearErrors();

                if (dt.Rows.Count > 0)
                {
                    return new DBMessageHL7DataInfo(this, dt) ;
                }

                // Fill cleared MessageID, so the requested ID is set again afterwards; the info is
                // enFalse because the table has columns but no rows.
                var oInfo = new DBMessageHL7DataInfo(this, dt) { MessageID = messageID };
                return oInfo;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "GetHL7DataInfo()", 588787);
                var oInfot = new DBMessageHL7DataInfo(this, new DataTable()) { MessageID = messageID };
                return oInfot;
            }
        }
        public DBMessageHL7DataInfo FindMessage(string partnerAPP, string messageControlID)
        {
            try
            {
                // This clause already ends in a semicolon. Only the first matching row is read if
                // several messages share the partner and control ID.
                string wc = "Where PartnerAPP = " + oVB.SQuote(partnerAPP) + " AND MsgControl = " + oVB.SQuote(messageControlID) + ";";
                string sql = GenerateHL7DataSelectSQL(wc);
                LastSQLStatement = sql;
                DataTable dt = conn.OpenSQLDataTable(sql, HL7DataTableName, false);

                if (conn.IsError) { LastException.SetException(conn.LastException); return new DBMessageHL7DataInfo(this, new DataTable()); }
                conn.CloseConnection();

                ClearErrors();

                if (dt.Rows.Count > 0)
                {
                    var oInfo = new DBMessageHL7DataInfo(this, dt);
                    return oInfo;
                }

                // A miss here is built from a column-less table, so it comes back as enUnknown
                // rather than the enFalse that GetHL7DataInfo gives.
                var oInfo2 = new DBMessageHL7DataInfo(this, new DataTable());
                return oInfo2;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "FindMessage()", 41094);
                var oInfo2 = new DBMessageHL7DataInfo(this, new DataTable());
                return oInfo2;
            }
        }

        /// <summary>
        /// OpenMessage looks up the message in the HL7Data table and returns
        /// its DBMessageManifest.
        /// </summary>
        public DBMessageManifest OpenMessage(string messageID)
        {
            // The manifest constructor fills itself only when the message exists, so callers check
            // IsLoaded or IsError on the result.
            var hl7data = GetHL7DataInfo(messageID);
            var mm = new DBMessageManifest(hl7data);
            return mm;
        }
    }
}
