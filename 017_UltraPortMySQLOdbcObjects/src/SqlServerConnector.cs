/*
 * Wraps one ODBC connection, identified by a DSN and an optional login, and reports failures
 * through LastException and false, null or empty returns instead of exceptions. Validate and
 * ConnectionString gate every open. VerifyConnection opens a connection only when none is live,
 * and most operations call it first. Queries fill DataSets through OdbcDataAdapter, while
 * ExecuteSQL and RunTransaction run non-query statements and record the affected-row count.
 * RunTransaction raises TransactionRunning before each statement, and a handler can stop the
 * transaction by leaving an error on the shared event argument. ExecuteSQL, and a cancelled or
 * failed statement in RunTransaction, close the connection so the next call reopens it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Text;
using System.Threading;

namespace UltraPortMySQLOdbcObjects
{
    public class SqlServerConnector
    {
        /// <summary>
        /// Supplies the wait and database-to-string helpers. It comes from the key, or is a fresh
        /// instance when the parameterless constructor is used.
        /// </summary>
        internal VBFunctions oVB;

        /// <summary>
        /// Left null by the parameterless constructor, so SchemaPrefix needs the keyed constructor.
        /// </summary>
        internal readonly SQLSchemaAPIKey myKey;

        internal OdbcConnection myCNN;

        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// Derived entirely from LastException; the empty setter ignores assignments.
        /// </summary>
        public bool IsError { get { return LastException.HasException(); } private set { } }

        public string LastError { get { return LastException.ExceptionMessage; } }

        public HTException LastException { get; private set; } = new HTException();

        public string ServerName { get; internal set; } = "";

        public string DSN { get; internal set; } = "";

        public string ODBCLogin { get; internal set; } = "";

        public string ODBCPassword { get; internal set; } = "";

        public bool UseDynamicCommandTimeOut { get; set; } = true;

        public int ConnectionTimeout { get; internal set; } = 30;

        public int CommandTimeout { get; internal set; } = 60;

        /// <summary>
        /// One event-argument instance is reused for every TransactionRunning raise.
        /// FireTransactionEvent calls SetNoException on it before each raise.
        /// </summary>
        HTExceptionEventArg TransactionEventArg = new HTExceptionEventArg(TransactionCancelledExceptionNumber, "RunTransaction()");

        internal SqlServerConnector(SQLSchemaAPIKey oKey)
        {
            myKey = oKey;

            oVB = myKey.oVB;
        }

        internal SqlServerConnector()
        {
            oVB = new VBFunctions();
        }

        public string SchemaPrefix
        {
            get { return myKey.SchemaPrefix; }
        }
        public bool UseODBCLogin { get; internal set; }

        /// <summary>
        /// Each missing setting appends its own line; the method succeeds only when nothing was
        /// appended. On failure the collected message is stored in LastException.
        /// </summary>
        public bool Validate()
        {
            try
            {
                ClearErrors();

                StringBuilder builder = new StringBuilder("");

                if (DSN.Length == 0)
                {
                    builder.Append(Environment.NewLine + "Database Name is missing.");
                }

                // Login and password are checked only when UseODBCLogin is set. If both are empty,
                // two lines are appended.
                if (UseODBCLogin)
                {
                    if (ODBCLogin.Length == 0)
                    {
                        builder.Append(Environment.NewLine + "MySQL Server User ID is missing.");
                    }
                    if (ODBCPassword.Length == 0)
                    {
                        builder.Append(Environment.NewLine + "MySQL Server Password is missing.");
                    }
                }


                if (builder.ToString().Length == 0)
                {
                    return true;
                }
                else
                {
                    // For example, a missing DSN produces "SQL Connector Error(s):" followed by a
                    // newline and "Database Name is missing."
                    String ErrMsg = "SQL Connector Error(s):" + builder.ToString();
                    LastException.SetException(ErrMsg, "Validate()", 32001);
                    return false;
                }

            }
            catch (Exception ex) { LastException.SetException(ex.Message, "Validate()", 32001); return false; }
        }

        public string ConnectionString
        {

            get
            {
                try
                {
                    ClearErrors();

                    // Validate records its own failure, so an empty return here always comes with
                    // LastException set by Validate.
                    if (!Validate())
                    {
                        return "";
                    }

                    string strServer;

                    // For example, DSN "Sales" with login "u" and password "p" gives
                    // "DSN=Sales;Uid=u;Pwd=p". Without UseODBCLogin it gives just "DSN=Sales".
                    strServer = "DSN=" + DSN;
                    if (UseODBCLogin)
                    {
                        strServer = strServer + ";Uid=" + ODBCLogin + ";Pwd=" + ODBCPassword + "";
                    }

                    return strServer;
                }
                catch (Exception ex) { LastException.SetException(ex.Message, "ConnectionString~", 49991); return ""; }
            }
        }

        public OdbcCommand CreateCommand()
        {
            try
            {
                // May open a new connection. A null return means LastException holds the reason.
                if (!VerifyConnection())
                {
                    return null;
                }
                else
                {

                    return myCNN.CreateCommand();
                }
            }
            catch (Exception ex) { LastException.SetException(ex.Message, "CreateCommand()", 40239); return null; }

        }


        public ConnectionState DBConnectionState
        {

            get
            {
                if (myCNN == null)
                {
                    return ConnectionState.Closed;
                }
                else
                {
                    return myCNN.State;
                }


            }
        }

        public bool IsConnected
        {
            get
            {
                // Every state except Closed and Broken counts as connected, including Connecting,
                // Executing and Fetching.
                switch (DBConnectionState)
                {

                    case ConnectionState.Closed:
                        return false;

                    case ConnectionState.Broken:
                        return false;

                    default:
                        return true;

                }
            }
        }

        public bool CloseConnection()
        {
            try
            {
                ClearErrors();

                if (myCNN == null)
                {
                    return true;
                }

                if (IsConnected)
                {
                    myCNN.Close();
                }

                int intCount = 0;
                int intCount2 = 0;

                // Polls until the state leaves the connected set. Each pass waits through
                // oVB.BlockAndWaitFor(5), every 41st pass also yields the thread, and after 81
                // passes the loop gives up.
                while (IsConnected)
                {
                    intCount = intCount + 1;
                    intCount2 = intCount2 + 1;

                    oVB.BlockAndWaitFor(5);
                    if (intCount2 > 40)
                    {
                        intCount2 = 0;
                        System.Threading.Thread.Sleep(0);
                    }

                    if (intCount > 80)
                    {
                        break;
                    }
                }

                // The reference is dropped and true is returned even when the polling limit ended
                // the loop while the state still read as connected.
                myCNN = null;
                return true;


            }
            catch (Exception ex) { LastException.SetException(ex.Message, "CloseConnection()", 31001); return false; }

        }


        public bool OpenConnection()
        {
            try
            {
                ClearErrors();

                if (!Validate())
                {
                    return false;
                }


                // Any live connection is closed so that the open below always starts from a new
                // OdbcConnection.
                if (IsConnected)
                {
                    CloseConnection();
                }

                // Reading ConnectionString runs Validate again, which clears and re-checks errors.
                myCNN = new OdbcConnection(ConnectionString);
                myCNN.Open();

                if (IsConnected)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex) { LastException.SetException(ex.Message, "OpenConnection()", 31120); return false; }

        }

        public bool VerifyConnection()
        {
            try
            {

                // An existing live connection is reused without any test query; a new one is
                // opened only when the state is Closed or Broken.
                if (!IsConnected)
                {

                    if (!OpenConnection())
                    {
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex) { LastException.SetException(ex.Message, "VerifyConnection()", 31120); return false; }

        }

        public int RecordsAffectedByLastSQL { get; private set; }

        public event EventDelegate TransactionRunning;

        /// <summary>
        /// Error number used for the transaction event argument, including the code a handler sees
        /// when it signals cancellation.
        /// </summary>
        private static int TransactionCancelledExceptionNumber = 88861; //Transaction Cancelled

        /// <summary>
        /// nmOn is the 1-based position of the statement about to run, and nmOf is the total. A
        /// handler's error is copied into LastException, which RunTransaction then reads through
        /// IsError.
        /// </summary>
        private void FireTransactionEvent(int nmOn, int nmOf)
        {
            if (TransactionRunning != null)
            {
                TransactionEventArg.LastException.SetNoException(TransactionCancelledExceptionNumber, "RunTransaction() #" + nmOn.ToString() + " of " + nmOf.ToString());
                this.TransactionRunning(this, this.TransactionEventArg);

                if (TransactionEventArg.IsError)
                {
                    LastException.SetException(TransactionEventArg.LastException);
                }
            }
        }

        public bool RunTransaction(List<string> sqlStatements, int commandTimeOut = -1)
        {
            ClearErrors();
            bool booOkToBegin = false;
            OdbcTransaction oTran = null;
            RecordsAffectedByLastSQL = 0;

            // An empty list is rejected before any connection work. A null list throws here,
            // outside the try block.
            if (sqlStatements.Count == 0)
            {
                LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
                return false;
            }

            // A non-positive argument picks the default. With the default -1, ConnectionTimeout 30
            // and dynamic timeout on, the timeout is 150 seconds; with dynamic timeout off, it is
            // CommandTimeout, 60 by default.
            int cTimeOut = commandTimeOut;
            if (cTimeOut <= 0)
            {
                if (UseDynamicCommandTimeOut)
                {
                    cTimeOut = ConnectionTimeout * 5;
                }
                else
                {
                    cTimeOut = CommandTimeout;
                }
            }


            // A failed open leaves its error in LastException.
            if (!VerifyConnection())
            {
                return false;
            }

       
            try
            {
                oTran = myCNN.BeginTransaction();
                booOkToBegin = true;

                int iCount = sqlStatements.Count;
                int n;
                // One command is bound to the transaction and reused for every statement; only
                // CommandText changes on each pass.
                OdbcCommand oCmd = myCNN.CreateCommand();
                oCmd.Transaction = oTran;
                oCmd.CommandTimeout = cTimeOut;
                for (n = 0; n < sqlStatements.Count; n++)
                {
                    string sqlStatement = sqlStatements[n];
                    oCmd.CommandText = sqlStatement;
                    oCmd.CommandType = CommandType.Text;
                    FireTransactionEvent(n + 1, sqlStatements.Count);
                    if (this.IsError)
                    {
                        // The error is copied before Rollback and CloseConnection because
                        // CloseConnection calls ClearErrors. Once the connection is closed, the
                        // copy is put back so the caller sees the handler's error.
                        HTException oEx = this.LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        oTran.Rollback();
                        CloseConnection();
                        LastException.SetException(oEx);
                        return false;
                    }
                    else
                    {
                        try
                        {
                            // Overwritten by each statement, so after a commit it holds only the
                            // last statement's count, not a total.
                            RecordsAffectedByLastSQL = oCmd.ExecuteNonQuery();
                        }
                        catch (Exception exq)
                        {
                            RecordsAffectedByLastSQL = 0;
                            // A failed rollback is ignored so that the execution error is the one
                            // reported. SetException comes after CloseConnection because closing
                            // clears errors.
                            try { oTran.Rollback(); } catch { }
                            CloseConnection();
                            LastException.SetException(exq.Message, "RunTransaction()", 411033); //command execution failed
                            return false;
                        }
                    }
                }
                oTran.Commit();
                return true;
            }
            catch (Exception ex)
            {
                RecordsAffectedByLastSQL = 0;
                // Tells a failure inside BeginTransaction, when there is nothing to roll back,
                // apart from a later failure. This path leaves the connection open.
                if (booOkToBegin)
                {
                    try { oTran.Rollback(); } catch { }
                }
                LastException.SetException(ex.Message, "RunTransaction()", 115488); //TRANSACTION FAILED
                return false;
            }
        }



        public bool ExecuteSQL(string strSQL)
		{
			try
			{
				ClearErrors();
				RecordsAffectedByLastSQL = 0;


				if (!IsConnected)
				{
					if (!VerifyConnection())
					{
						return false;
					}
				}


				OdbcCommand oCmd = myCNN.CreateCommand();
				oCmd.Connection = myCNN;
				oCmd.CommandText = strSQL;
				oCmd.CommandType = CommandType.Text;
                // Uses ConnectionTimeout as the command timeout, not CommandTimeout or
                // RunTransaction's dynamic rule.
                oCmd.CommandTimeout = ConnectionTimeout;
                try
				{
					RecordsAffectedByLastSQL = oCmd.ExecuteNonQuery();
				}
                catch (Exception ex)
				{
					// The connection is closed before the error is recorded because
					// CloseConnection clears LastException.
					CloseConnection();
					LastException.SetException(ex.Message, "ExecuteSQL()", 51011); //execution failed
					return false;
				}

				return true;

			}
			catch (Exception exb) { CloseConnection(); LastException.SetException(exb.Message, "ExecuteSQL()", 51001); return false; }
		}

        public DataTable OpenSQLDataTable(string strSQL, string OptionalTableName = "", bool fillSchema = false)
        {
            // OpenSQLQuery returns an empty DataSet rather than null on failure, so this yields an
            // empty DataTable; callers must check IsError to tell failure from no rows.
            DataSet oSet = OpenSQLQuery(strSQL, OptionalTableName, fillSchema);
            if (oSet.Tables.Count==0)
            {
                return new DataTable();
            }
            else
            {
                return oSet.Tables[0];
            }
        }

        /// <summary>
        /// Open a query from an HSQLQueryItem.
        /// </summary>
        /// <param name="QueryItem">Item containing a SQL string and table name string.</param>
        /// <param name="fillSchema">True to snag column types, max length, etc.</param>
        /// <returns>DataTable</returns>
        public DataTable OpenSQLDataTable(HSQLQueryItem QueryItem, bool fillSchema = false)
        {
            DataSet oSet = OpenSQLQuery(QueryItem, fillSchema);
            if (oSet.Tables.Count == 0)
            {
                return new DataTable();
            }
            else
            {
                return oSet.Tables[0];
            }
        }

        /// <summary>
        /// Open a query from an HSQLQueryItem.
        /// </summary>
        /// <param name="QueryItem">Item containing a SQL string and table name string.</param>
        /// <param name="fillSchema">True to snag column types, max length, etc.</param>
        /// <returns>DataSet result of the SQL query.</returns>
        public DataSet OpenSQLQuery(HSQLQueryItem QueryItem, bool fillSchema = false)
        {
            return OpenSQLQuery(QueryItem.SQLString, QueryItem.TableName, fillSchema);
        }

        internal DataSet OpenSQLQueriesOLD(List<HSQLQueryItem> QueryItems, bool fillSchema = false)
        {
            try
            {
                ClearErrors();

                // Each item runs as its own query and round trip. The first failure empties the
                // rows of every table added so far and returns the set with LastException set.
                DataSet oSmartSchema = new DataSet("UltraPortSQLSchema");
                if (!VerifyConnection())
                {
                    return oSmartSchema;
                }

                int k;
                DataTable oTable;
                for (k = 0; k < QueryItems.Count(); k++)
                {
                    oTable = OpenSQLDataTable(QueryItems[k], fillSchema);
                    if (IsError)
                    {
                        oSmartSchema.Clear();
                        return oSmartSchema;
                    }

                    // Copy is needed because a DataTable can belong to only one DataSet, and the
                    // one returned here still belongs to the set OpenSQLQuery created.
                    oSmartSchema.Tables.Add(oTable.Copy());
                }

                return oSmartSchema;

            }
            catch (Exception ex) { LastException.SetException(ex.Message, "OpenSQLQueries()", 100495); return new DataSet(); }
        }

        public DataSet OpenSQLQueries(List<HSQLQueryItem> queryItems, bool fillSchema = false)
        {
            try
            {
                ClearErrors();

                if (!VerifyConnection())
                {
                    return new DataSet();
                }
                DataSet smartSchemaSet = new DataSet("UltraPortSQLSchema");

                // All statements are joined with newlines into one batch, so the server is reached
                // once for every item.
                StringBuilder oCommandBuilder = new StringBuilder("");
                for (int i = 0; i< queryItems.Count; i++)
                {
                    oCommandBuilder.Append(queryItems[i].SQLString + Environment.NewLine);
                }

                OdbcDataAdapter oAdapt = new OdbcDataAdapter(oCommandBuilder.ToString(), myCNN);

                DataTable tableFill;
                for (int i = 0; i < queryItems.Count; i++)
                {
                    tableFill = new DataTable(queryItems[i].TableName);
                    smartSchemaSet.Tables.Add(tableFill);
                    // Result sets are matched by order to the adapter's default names. With items
                    // named A, B and C, "Table" maps to A, "Table1" to B and "Table2" to C. A
                    // repeated TableName makes Tables.Add throw, which ends in the catch below.
                    oAdapt.TableMappings.Add(i == 0 ? "Table" : "Table" + i.ToString(), tableFill.TableName);
                }
                if (fillSchema)
                {
                    // FillSchema runs the whole batch, so with fillSchema set the
                    // batch is executed once for the schema plus once for the data.
                    oAdapt.FillSchema(smartSchemaSet, SchemaType.Mapped);
                }
                oAdapt.Fill(smartSchemaSet);

                return smartSchemaSet;

            }
            catch (Exception ex) { LastException.SetException(ex.Message, "OpenSQLQueries()", 342109); return new DataSet("UltraPortSQLSchema"); }
        }

        public DataSet OpenSQLQuery(string strSQL, string OptionalTableName="", bool fillSchema = false)
		{
            try
            {
                ClearErrors();

                // A blank or whitespace-only name becomes "Table1".
                string strTblName = OptionalTableName.Trim();
                if (strTblName.Length == 0) { strTblName = "Table1"; }

                if (!VerifyConnection())
                {
                    return new DataSet();
                }

                DataSet oSmartSchema = new DataSet("UltraPortSQLSchema");
                OdbcDataAdapter oAdapt = new OdbcDataAdapter(strSQL, myCNN);

                if (!fillSchema)
                {
                    oAdapt.Fill(oSmartSchema, strTblName);
                }
                else
                {
                    // The table is created first so that FillSchema can give it the source column
                    // types, lengths and keys before Fill loads rows into the same named table.
                    DataTable tableFill = new DataTable(strTblName);
                    oSmartSchema.Tables.Add(tableFill);
                    oAdapt.FillSchema(tableFill, SchemaType.Source);
                    oAdapt.Fill(oSmartSchema, strTblName);
                }

                return oSmartSchema;

            }
            catch (Exception ex) { LastException.SetException(ex.Message, "OpenSQLQuery()", 331009); return new DataSet(); }

        }
        public string DBString(object dataColumnValue)
        {

            return oVB.StringFromDB(dataColumnValue);
        }

    }

    /// <summary>
    /// Pairs SQL text with the table name its result set should receive; private setters make both
    /// read-only after construction.
    /// </summary>
    public class HSQLQueryItem
    {
        public string SQLString { get; private set; }
        public string TableName { get; private set; }
        public HSQLQueryItem(string strSQL, string strTableName)
        {
            SQLString = strSQL;
            TableName = strTableName;
        }
    }
}
