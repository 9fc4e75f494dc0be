/*
 * Wraps one SQL Server connection and runs queries, single commands and multi-statement
 * transactions on it, recording every failure in a shared LastException instead of throwing. The
 * connection settings are checked by Validate, turned into a connection string by
 * ConnectionString, and used by OpenConnection. Almost every public method first calls
 * ClearErrors, then VerifyConnection, which reuses an open connection or opens a new one, so
 * callers test IsError or the return value after each call. Transactions raise the
 * TransactionRunning event before each step, and a handler can cancel the work by setting an error
 * on the event argument. HSQLQueryItem pairs an SQL string with the name its result table should
 * get.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO.Pipes;
using System.Linq;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;

namespace UltraPortSQLObjects
{
    public class SqlServerConnector
    {
        // SQL Server Connection class
        internal VBFunctions oVB;
        /// <summary>
        /// Set only by the keyed constructor; SchemaPrefix reads through it, so that property needs
        /// an instance built with a key.
        /// </summary>
        internal readonly SQLSchemaAPIKey myKey;
        /// <summary>
        /// Null until OpenConnection runs, and set back to null by CloseConnection.
        /// </summary>
        internal SqlConnection myCNN;
        public void ClearErrors() { LastException.Clear(); }
        /// <summary>
        /// Reports whatever LastException currently holds, so it reflects only the most recent call
        /// that did not clear errors first.
        /// </summary>
        public bool IsError { get { return LastException.HasException(); } private set { } }
        public string LastError { get { return LastException.ExceptionMessage; } }
        public HTException LastException { get; private set; } = new HTException();
        // These fields define the connection to the SQL Server.
        public string ServerName { get; internal set; } = "";
        public string DatabaseName { get; internal set; } = "";
        public string SQLUserID { get; internal set; } = "";
        public string SQLPassword { get; internal set; } = "";
        /// <summary>
        /// Also drives the derived command timeouts: RunBulkTransaction and dynamic RunTransaction
        /// use five times this value, and ExecuteSQL uses it unchanged.
        /// </summary>
        public int ConnectionTimeout { get; internal set; } = 30;
        public int CommandTimeout { get; internal set; } = 60;
        
        /// <summary>
        /// SQL login template. ConnectionString picks it when neither the Azure flag nor the
        /// trusted flag is set.
        /// </summary>
        private readonly string _Constring1 = @"Server=<SERVER>;Database=<DATABASE>;User ID=<USERID>;Password=<PASSWORD>;Trusted_Connection=False;Connection Timeout=<TIMEOUT>;";
        /// <summary>
        /// Trusted (integrated) login template; it has no user or password placeholders, so those
        /// values are never inserted.
        /// </summary>
        private readonly string _Constring2 = @"Server=<SERVER>;Database=<DATABASE>;Trusted_Connection=True;Connection Timeout=<TIMEOUT>;";
        /// <summary>
        /// Azure template, which already carries Encrypt=True, so UseEncryption does not append it
        /// a second time.
        /// </summary>
        private readonly string _Constring3 = @"Server=<SERVER>;Database=<DATABASE>;User ID=<USERID>;Password=<PASSWORD>;Trusted_Connection=False;Encrypt=True;Connection Timeout=<TIMEOUT>;";

        /// <summary>
        /// One shared event argument for all transaction steps; FireTransactionEvent resets it
        /// before every raise. TransactionCancelledExceptionNumber is static, so it already holds
        /// its value when this instance field is initialized.
        /// </summary>
        private HTExceptionEventArg TransactionEventArg = new HTExceptionEventArg(TransactionCancelledExceptionNumber, "RunTransaction()");
        /// <summary>
        /// Takes its VB helper from the key, so both objects share one helper instance.
        /// </summary>
        internal SqlServerConnector(SQLSchemaAPIKey oKey)
        {
            // this should only be called when this object is part of the UltraPortSQLSchema class
            myKey = oKey;
            oVB = myKey.oVB;
        }
        /// <summary>
        /// Leaves myKey null, so SchemaPrefix cannot be read on an instance built here.
        /// </summary>
        internal SqlServerConnector()
        {
            // this should only be called when a special connector instance is needed for system operations
            oVB = new VBFunctions();
        }

        public string SchemaPrefix { get { return myKey.SchemaPrefix; } }
        public bool UseTrustedConnection { get; internal set; } = false;
        public bool UseAzureConnection {get; internal set; } = false;
        public bool UseDynamicCommandTimeOut { get; set; } = false;
        public bool UseEncryption { get; set; } = false;
        // These fields do not define the connection data.
        public bool Validate()
        {
            // Collects every problem rather than stopping at the first. For example, a non-trusted
            // setup with an empty server name and an empty user ID gives two lines in one message
            // under error 32001.
            try
            {
                ClearErrors();
                StringBuilder strBld = new StringBuilder("");
                if (ServerName.Length == 0) strBld.Append(Environment.NewLine + "SQL Server Name is missing.");
                if (DatabaseName.Length == 0) strBld.Append(Environment.NewLine + "Database Name is missing.");
                if (ConnectionTimeout < 5) strBld.Append(Environment.NewLine + "Connection Timeout must be a minimum of 5 seconds.");
                // Azure mode is rejected only together with trusted mode; non-trusted setups,
                // Azure included, must supply both a user ID and a password.
                if(UseTrustedConnection)
                { 
                    if(UseAzureConnection) strBld.Append(Environment.NewLine + "You cannot use both the Trusted Connection and the Azure Connection.");
                }
                else
                {
                    if (SQLUserID.Length == 0) strBld.Append(Environment.NewLine + "SQL Server User ID is missing.");
                    if (SQLPassword.Length == 0) strBld.Append(Environment.NewLine + "SQL Server Password is missing.");
                }
                // The command timeout floor is checked only when dynamic timeouts are on.
                if((UseDynamicCommandTimeOut)&&(CommandTimeout < 5)) strBld.Append(Environment.NewLine + "Command Timeout must be a minimum of 5 seconds.");

                // The messages are collected and, on failure, stored in LastException.
                if(strBld.ToString().Length > 0)
                {
                    // Each message starts with a newline, so Trim removes the leading one and
                    // keeps the separators between messages.
                    LastException.SetException(strBld.ToString().Trim(), "Validate()", 32001);
                    return false;
                }
                return true;
            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "Validate()", 32001);
                return false;
            }
        }
        public string ConnectionString
        {
            get
            {
                // Reading this property has side effects: it clears errors and re-runs Validate,
                // so a failure is reported only through LastException and an empty return.
                try
                {
                    ClearErrors();
                    // Validate also clears errors, and an invalid setup gives an empty string with
                    // the reason recorded.
                    if (!Validate()) return "";

                    string strConnectionStr;
                    // Azure takes precedence over the other two templates. Azure and trusted
                    // together cannot reach here because Validate rejects that pair.
                    if (UseAzureConnection) strConnectionStr = _Constring3;
                    else if (UseTrustedConnection) strConnectionStr = _Constring2;
                    else strConnectionStr = _Constring1;
                    // replace parameters
                    strConnectionStr = oVB.Replace(strConnectionStr, "<SERVER>", ServerName);
                    strConnectionStr = oVB.Replace(strConnectionStr, "<DATABASE>", DatabaseName);
                    strConnectionStr = oVB.Replace(strConnectionStr, "<TIMEOUT>", ConnectionTimeout.ToString());
                    // Credentials are filled in only for the two templates that contain their
                    // placeholders.
                    if (!UseTrustedConnection)
                    {
                        strConnectionStr = oVB.Replace(strConnectionStr, "<USERID>", SQLUserID);
                        strConnectionStr = oVB.Replace(strConnectionStr, "<PASSWORD>", SQLPassword);
                    }
                    // Adds encryption to the login and trusted templates only, since the Azure
                    // template already has it.
                    if ((!UseAzureConnection) && (UseEncryption))
                        strConnectionStr += "Encrypt=True;";
                    return strConnectionStr;
                }
                catch(Exception ex)
                {
                    LastException.SetException(ex.Message, "ConnectionString~", 49991);
                    return "";
                }
            }
            private set { }
        }

        public SqlCommand CreateCommand(string strCommand = "")
        {
            // This is the IDbConnection CreateCommand() method.
            // NOTE: all SQLConnector methods verify that a connection exists before calling anything here, so you're guaranteed to have one right now.
            //       VerifyConnection() checks the connection state and tries to reopen ones that aren't in a good state.
            try
            {
                // Opens a connection on demand, so a null return means the open failed and the
                // reason is in LastException.
                if (!VerifyConnection()) return null;
                SqlCommand sqlComm;
                // An empty string gives a command with no text, which the caller must set before
                // executing.
                if (strCommand.Length > 0) sqlComm = new SqlCommand(strCommand, myCNN);
                else sqlComm = myCNN.CreateCommand();
                return sqlComm;
            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "CreateCommand()", 40239);
                return null;
            }
        }
        /// <summary>
        /// A missing connection counts as Closed, so IsConnected and CloseConnection work before
        /// any open.
        /// </summary>
        public ConnectionState DBConnectionState { get { if (myCNN == null) return ConnectionState.Closed; return myCNN.State; } }
        /// <summary>
        /// Only Closed and Broken count as disconnected; a connection that is still Connecting
        /// already counts as connected.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                ConnectionState connectState = DBConnectionState;
                switch (connectState)
                {
                    case ConnectionState.Closed: return false;
                    case ConnectionState.Broken: return false;
                    case ConnectionState.Connecting: return true;
                    case ConnectionState.Executing: return true;
                    case ConnectionState.Fetching: return true;
                    case ConnectionState.Open: return true;
                    default: return true;
                }
            }
        }

        public bool CloseConnection()
        {
            try
            {
                ClearErrors();
                // Nothing to close, so this counts as success.
                if (myCNN == null) return true;

                if (IsConnected)
                {
                    // Clearing the pool ensures the next OpenConnection gets a fresh physical
                    // connection rather than a pooled one.
                    SqlConnection.ClearPool(myCNN);
                    myCNN.Close();
                }
                int i = 0;
                int j = 0;
                // Polls until the state leaves the connected states, giving up after 81 waits; the
                // counter j yields the thread once, at the 41st wait. myCNN is dropped either way.
                while (IsConnected)
                {
                    i++;
                    j++;
                    oVB.BlockAndWaitFor(5);  // WaitFor one tenth second (5X20ms)
                    if (j > 40)
                    {
                        j = 0;
                        Thread.Sleep(0);
                    }
                    if (i > 80) break;
                }
                myCNN = null;
                return true;

            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "CloseConnection()", 31001);
                return false;
            }
        }
        public bool OpenConnection()
        {
            try
            {
                ClearErrors();
                // Validating before closing means an invalid setup leaves any current connection
                // untouched.
                if (!Validate()) return false;
                if(IsConnected) CloseConnection();
                // ConnectionString validates again and clears errors, so any message seen after
                // this point comes from the open itself.
                myCNN = new SqlConnection(ConnectionString);
                myCNN.Open();
                
                if(IsConnected) return true;
                // Sets a generic failure only if Open returned without throwing and without
                // recording an error, so callers always get a message when this returns false.
                if (!IsError) LastException.SetException("Open Connection {" + ServerName + "/" + DatabaseName + "} failed.", "VerifyConnection()", 54431);
                return false;
            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "OpenConnection()", 31120);
                return false;
            }
        }
        public bool VerifyConnection()
        {
            try
            {
                // Reuses any connection IsConnected accepts, including one still connecting, and
                // only opens a new one otherwise.
                if (IsConnected) return true;
                if (!OpenConnection()) return false;
                return true;
            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "VerifyConnection()", 31120);
                return false;
            }
        }

        /// <summary>
        /// After a plain transaction this holds the count of the last statement only. After a bulk
        /// transaction it also includes the bulk-copied rows. Every failure path sets it back to 0.
        /// </summary>
        public int RecordsAffectedByLastSQL { get; private set; } = 0;
        public event EventDelegate TransactionRunning;
        /// <summary>
        /// Resets the shared argument to no error before each raise, so a cancel from an earlier
        /// step does not carry over. An error the handler sets is copied into LastException, and
        /// the caller checks it right afterwards through IsError.
        /// </summary>
        private void FireTransactionEvent(int nmOn, int nmOf)
        {
            if (TransactionRunning != null)
            {
                TransactionEventArg.LastException.SetNoException(TransactionCancelledExceptionNumber, "RunTransaction() #" + nmOn.ToString() + " of " + nmOf.ToString());
                TransactionRunning(this, TransactionEventArg);
                if (TransactionEventArg.IsError) LastException.SetException(TransactionEventArg.LastException);
            }
        }

        /// <summary>
        /// Runs the SQL statements and then bulk-copies each DataTable into the table named by its
        /// TableName, all in one transaction. Progress numbers run on across both lists. For
        /// example, two statements and three tables raise the event as #1 and #2 of 5 for the SQL
        /// and #3 to #5 for the tables.
        /// </summary>
        internal bool RunBulkTransaction(List<string> sqlStatements, List<DataTable> dtCommands, string sMessageID, bool isReload)
        {
            ClearErrors();
            bool isOpen = false;
            int numberOfItems = sqlStatements.Count + dtCommands.Count;
            int itemNumber = 0;

            SqlTransaction sqlTran = null;
            RecordsAffectedByLastSQL = 0;
            // At least one SQL statement is required even when tables are supplied, so a
            // tables-only call fails here.
            if (sqlStatements.Count == 0)
            {
                LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
                return false;
            }
            int cmdTimeOut;
            // A fixed five-times timeout, so 30 seconds of connect timeout allows 150 seconds per
            // statement and per bulk copy.
            cmdTimeOut = ConnectionTimeout * 5;

            // always open a NEW connection for a transaction, if one is already open, dispose of it
            if (!OpenConnection()) return false;

            try
            {
                sqlTran = myCNN.BeginTransaction();
                isOpen = true;

                var sqlComm = myCNN.CreateCommand();
                sqlComm.Transaction = sqlTran;
                sqlComm.CommandTimeout = cmdTimeOut;

                for (int i = 0; i < sqlStatements.Count; i++)
                {
                    itemNumber += 1;
                    string sSQL = sqlStatements[i];
                    sqlComm.CommandText = sSQL;
                    sqlComm.CommandType = CommandType.Text;

                    FireTransactionEvent(itemNumber, numberOfItems);
                    if (IsError)
                    {
                        // CloseConnection clears errors, so the handler's error is saved before
                        // closing and put back afterwards; without this the caller would see no
                        // reason for the failure.
                        HTException savedEx = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        sqlTran.Rollback();
                        CloseConnection();
                        LastException.SetException(savedEx);
                        return false;
                    }

                    try
                    {
                        RecordsAffectedByLastSQL = sqlComm.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        RecordsAffectedByLastSQL = 0;
                        // Rolls back before closing because the transaction needs the live
                        // connection.
                        sqlTran.Rollback();
                        CloseConnection();
                        LastException.SetException(ex.Message, "RunTransaction()", 411033);
                        return false;
                    }
                }

                for (int i = 0; i < dtCommands.Count; i++)
                {
                    itemNumber += 1;

                    FireTransactionEvent(itemNumber, numberOfItems);
                    if (IsError)
                    {
                        HTException savedEx = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        sqlTran.Rollback();
                        CloseConnection();
                        LastException.SetException(savedEx);
                        return false;
                    }

                    using (SqlBulkCopy bulkCpy = new SqlBulkCopy(myCNN, SqlBulkCopyOptions.Default, sqlTran))
                    {
                        // Rows are counted before the copy runs; if the copy throws, the outer
                        // handler sets the total back to 0.
                        RecordsAffectedByLastSQL += dtCommands[i].Rows.Count;
                        bulkCpy.BulkCopyTimeout = cmdTimeOut;
                        bulkCpy.DestinationTableName = dtCommands[i].TableName;
                        bulkCpy.WriteToServer(dtCommands[i]);
                    }
                }

                sqlTran.Commit();
                return true;
            }
            catch (Exception ex)
            {
                // Failures reaching here, such as a failed bulk copy, are rolled back but the
                // connection stays open. isOpen prevents a rollback on a transaction that never
                // began.
                LastException.SetException(ex.Message, "RunTransaction()", 115488);
                RecordsAffectedByLastSQL = 0;
                if (isOpen) sqlTran.Rollback();
                return false;
            }
        }

        /// <summary>
        /// Unlike the bulk version, this reuses an existing connection instead of always opening a
        /// new one.
        /// </summary>
        public bool RunTransaction(List<string> sqlStatements, int commandTimeOut = -1)
        {
            ClearErrors();
            bool isOpen = false;
            SqlTransaction sqlTran = null;
            RecordsAffectedByLastSQL = 0;
            if (sqlStatements.Count == 0)
            {
                LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
                return false;
            }

            int cmdTimeOut = commandTimeOut;
            // Zero or a negative value picks a default. For example, with the default -1 and a
            // 30-second connect timeout the dynamic mode gives 150, and otherwise CommandTimeout
            // is used, 60 by default.
            if (cmdTimeOut <= 0)
            {
                if (UseDynamicCommandTimeOut)
                    cmdTimeOut = ConnectionTimeout * 5;
                else
                    cmdTimeOut = CommandTimeout;
            }

            if (!VerifyConnection()) return false;

            try
            {
                sqlTran = myCNN.BeginTransaction();
                isOpen = true;

                var sqlComm = myCNN.CreateCommand();
                sqlComm.Transaction = sqlTran;
                sqlComm.CommandTimeout = cmdTimeOut;

                for (int i = 0; i < sqlStatements.Count; i++)
                {
                    string sSQL = sqlStatements[i];
                    sqlComm.CommandText = sSQL;
                    sqlComm.CommandType = CommandType.Text;

                    FireTransactionEvent(i + 1, sqlStatements.Count);
                    // Same save, close and restore order as in the bulk version, so the cancel
                    // message survives the ClearErrors in CloseConnection.
                    if (IsError)
                    {
                        HTException savedEx = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        sqlTran.Rollback();
                        CloseConnection();
                        LastException.SetException(savedEx);
                        return false;
                    }

                    try
                    {
                        RecordsAffectedByLastSQL = sqlComm.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        RecordsAffectedByLastSQL = 0;
                        // A failed rollback is ignored so that the connection is still closed and
                        // the real SQL error is the one reported.
                        try { sqlTran.Rollback(); } catch { }
                        CloseConnection();
                        LastException.SetException(ex.Message, "RunTransaction()", 411033);
                        return false;
                    }
                }

                sqlTran.Commit();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "RunTransaction()", 115488);
                RecordsAffectedByLastSQL = 0;
                if (isOpen) try { sqlTran.Rollback(); } catch { }
                return false;
            }
        }

        public bool ExecuteSQL(string strSQL)
        {
            // This executes ANY type of SQL instruction, rows affected is available afterwards
            // The method RecordsAffectedByLastSQL should be called to verify the update.
            try
            {
                ClearErrors();
                // Resetting first means a failed call always leaves the count at 0.
                RecordsAffectedByLastSQL = 0;
                if (!IsConnected)
                    if (!VerifyConnection()) return false;

                SqlCommand sqlComm = myCNN.CreateCommand();
                sqlComm.Connection = myCNN;
                sqlComm.CommandText = strSQL;
                sqlComm.CommandType = CommandType.Text;
                // Uses the connect timeout rather than CommandTimeout as this command's limit.
                sqlComm.CommandTimeout = ConnectionTimeout;
                try
                {
                    RecordsAffectedByLastSQL = sqlComm.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    // The connection is closed before the error is set because CloseConnection
                    // clears errors; the other order would lose the message.
                    CloseConnection();
                    LastException.SetException("Command Error - " + ex.Message, "ExecuteSQL()", 51011);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                CloseConnection();
                LastException.SetException("System Error - " + ex.Message, "ExecuteSQL()", 51001);
                return false;
            }
        }
        public DataTable OpenSQLDataTable(string strSQL, string OptionalTableName = "", bool fillSchema = false)
        {
            // Opens SQL Query, returns first Table in DataSet
            DataSet dsTable = OpenSQLQuery(strSQL, OptionalTableName, fillSchema);
            // A failed query comes back as an empty DataSet, which turns into an empty DataTable
            // here, so callers must check IsError rather than rely on a null.
            if (dsTable.Tables.Count == 0) return new DataTable();
            // The returned table still belongs to the DataSet built by OpenSQLQuery.
            return dsTable.Tables[0];

        }
        public DataTable OpenSQLDataTable(HSQLQueryItem QueryItem, bool fillSchema = false)
        {
            DataSet dsTable = OpenSQLQuery(QueryItem, fillSchema);
            if (dsTable.Tables.Count == 0) return new DataTable();
            return dsTable.Tables[0];
        }
        public DataSet OpenSQLQuery(HSQLQueryItem QueryItem, bool fillSchema = false)
        {
            // Uses the item's TableName as the result name; an empty or blank one becomes Table1.
            return OpenSQLQuery(QueryItem.SQLString, QueryItem.TableName, fillSchema);
        }
        internal DataSet OpenSQLQueriesOLD(List<HSQLQueryItem> QueryItems, bool fillSchema = false)
        {
            try
            {
                ClearErrors();
                DataSet dsQueries = new DataSet("UltraPortSQLSchema");
                if (!VerifyConnection()) return dsQueries;

                for (int i = 0; i < QueryItems.Count(); i++)
                {
                    // Each item runs as its own round trip, and any failure gives back an emptied
                    // DataSet.
                    DataTable dtTable = OpenSQLDataTable(QueryItems[i], fillSchema);
                    if(IsError)
                    {
                        dsQueries.Clear();
                        return dsQueries;
                    }
                    // A DataTable can belong to only one DataSet, and each one returned here
                    // already belongs to the DataSet OpenSQLQuery built, so a copy is added
                    // instead.
                    dsQueries.Tables.Add(dtTable.Copy()); 
                }
                return dsQueries;
            }
            catch( Exception ex )
            {
                LastException.SetException(ex.Message, "OpenSQLQueries()", 100495);
                return new DataSet();
            }
        }
        /// <summary>
        /// Sends all queries as one batch and maps each returned result set to its item's table
        /// name by position.
        /// </summary>
        public DataSet OpenSQLQueries(List<HSQLQueryItem> queryItems, bool fillSchema = false)
        {
            try
            {
                ClearErrors();
                if (!VerifyConnection()) return new DataSet();

                DataSet dsTables = new DataSet("UltraPortSQLSchema");
                StringBuilder sbSQL = new StringBuilder("");
                for (int i = 0; i < queryItems.Count; i++)
                {
                    // Statements are joined with newlines only, so each SQLString must be a
                    // complete statement on its own.
                    sbSQL.Append(queryItems[i].SQLString + Environment.NewLine);
                }
                SqlDataAdapter adapter = new SqlDataAdapter(sbSQL.ToString(), myCNN);

                for (int i = 0; i < queryItems.Count;i++)
                {
                    DataTable dtAdd = new DataTable(queryItems[i].TableName);
                    dsTables.Tables.Add(dtAdd);
                    // The adapter names result sets Table, Table1, Table2 and so on. For example,
                    // items A, B and C map Table to A, Table1 to B and Table2 to C. Two items with
                    // the same TableName make Tables.Add throw, and the catch below reports it.
                    adapter.TableMappings.Add(i == 0 ? "Table" : "Table" + i.ToString(), dtAdd.TableName);
                }
                // Mapped mode applies the table mappings above, so keys and column types land in
                // the named tables before Fill adds the rows.
                if (fillSchema) adapter.FillSchema(dsTables, SchemaType.Mapped);
                adapter.Fill(dsTables);

                return dsTables;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenSQLQueries()", 342109);
                // The failure result keeps the same DataSet name as a successful one, but has no
                // tables.
                return new DataSet("UltraPortSQLSchema");
            }
        }
        public DataSet OpenSQLQuery(string strSQL, string OptionalTableName = "", bool fillSchema = false)
        {
            // Opens SQL Query, all Tables filled
            try
            {
                ClearErrors();
                string strTableName = OptionalTableName.Trim();
                // A blank name falls back to Table1, which also gives OpenSQLDataTable a usable
                // first table.
                if (strTableName.Length == 0) strTableName = "Table1";
                if (!VerifyConnection()) return new DataSet();
                DataSet dsTables = new DataSet("UltraPortSQLSchema");

                SqlDataAdapter adapter = new SqlDataAdapter(strSQL, myCNN);
                if (!fillSchema) adapter.Fill(dsTables, strTableName);
                else
                { 
                    // Creating the named table first lets FillSchema load the source keys and
                    // column definitions before Fill adds the rows to that same table.
                    DataTable dtAdd = new DataTable(strTableName);
                    dsTables.Tables.Add(dtAdd);
                    adapter.FillSchema(dtAdd, SchemaType.Source);
                    adapter.Fill(dsTables, strTableName);
                }
                return dsTables;
            }
            catch(Exception ex)
            {
                LastException.SetException(ex.Message, "OpenSQLQuery()", 331009);
                return new DataSet();
            }
        }

        public string DBString(object dataColumnValue)
        {
            // Hands the conversion of a raw column value to a string to the shared VB helper.
            return oVB.StringFromDB(dataColumnValue);
        }
        /// <summary>
        /// Used as the event number on every transaction progress event.
        /// </summary>
        private static int TransactionCancelledExceptionNumber = 88861;
    }
    /// <summary>
    /// Immutable pairing of a query with the name its result table is given by OpenSQLQuery or
    /// OpenSQLQueries.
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
