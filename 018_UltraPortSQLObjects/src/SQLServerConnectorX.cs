/*
 * Holds SQL Server connection settings and uses them to build a connection string, manage one
 * SqlConnection kept in myCNN, and run queries, single statements, bulk loads and transactions
 * over it. Settings come from property defaults, from a SqlServerConnector copied in the
 * constructor, or from an encrypted XML descriptor that XMLValue writes and LoadFromXML reads
 * back. Most public methods begin by clearing LastException and report failure by returning false,
 * null, "" or an empty DataSet, leaving the message in LastException for IsError and LastError.
 * Validate gates ConnectionString and OpenConnection, and VerifyConnection opens lazily so
 * successive queries reuse the open connection. HTUtilities applies the same LastException pattern
 * to local file helpers and thin wrappers over VBFunctions.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// N.B The xxxSqlObject files are a separate library created duiring migration from VB.NET to 'C#'
    /// Internal version of SqlServerConnector to facilitate the conversion
    /// </summary>
    ///       
    
    class NNNNSqlServerConnector
    {
        /// <summary>
        /// Helper instance set in each of the three constructors; used here for placeholder
        /// replacement, database value conversion, descriptor encryption and the wait loop in
        /// CloseConnection.
        /// </summary>
        internal VBFunctions oVB;
        // SQL stuff
        internal SqlConnection myCNN;

        // Builder constructors for SQL Server Connection string
        private readonly string _Constring1 = "Server=<SERVER>;Database=<DATABASE>;User ID=<USERID>;Password=<PASSWORD>;Trusted_Connection=False;Connection Timeout=<TIMEOUT>;";
        /// <summary>
        /// The angle-bracket tokens in these templates are filled in by ConnectionString; this
        /// integrated-security template has no USERID or PASSWORD tokens, which is why credential
        /// replacement is skipped when UseTrustedConnection is set.
        /// </summary>
        private readonly string _Constring2 = "Server=<SERVER>;Database=<DATABASE>;Trusted_Connection=True;Connection Timeout=<TIMEOUT>;";
        /// <summary>
        /// Chosen whenever UseAzureConnection is set; it adds Encrypt=True and still takes SQL
        /// credentials, since Validate rejects the trusted-plus-Azure combination.
        /// </summary>
        private readonly string _Constring3 = "Server=<SERVER>;Database=<DATABASE>;User ID=<USERID>;Password=<PASSWORD>;Trusted_Connection=False;Encrypt=True;Connection Timeout=<TIMEOUT>;";

        /// <summary>
        /// Many methods call this first, so an error from an earlier call does not survive into the
        /// next call's result; CloseConnection also calls it, which matters inside the transaction
        /// rollback paths.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError
        {
            get { return LastException.HasException(); }
            private set { }
        }

        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }

        /// <summary>
        /// Last exception error handler
        /// </summary>
        /// 
        public HTException LastException { get; private set; } = new HTException();

        // Properties

        /// <summary>
        /// ProfileName 
        /// </summary>
        /// 
        public string ProfileName { get; set; } = "Profile 1";
        
        /// <summary>
        /// SchemaPrefix 
        /// </summary>
        /// 
        public string SchemaPrefix { get; set; } = "";

        /// <summary>
        /// ServerName 
        /// </summary>
        /// 
        public string ServerName { get; set; } = "";

        /// <summary>
        /// DatabaseName 
        /// </summary>
        /// 
        public string DatabaseName { get; set; } = "";

        /// <summary>
        /// SQLUserID 
        /// </summary>
        /// 
        public string SQLUserID { get; set; } = "";

        /// <summary>
        /// SQLPassword 
        /// </summary>
        /// 
        public string SQLPassword { get; set; } = "";
 
        /// <summary>
        /// ConnectionTimeout 
        /// </summary>
        /// 
        public int ConnectionTimeout { get; set; } = 30;

        /// <summary>
        /// CommandTimeout 
        /// </summary>
        /// 
        public int CommandTimeout { get; set; } = 60;

        /// <summary>
        /// Leaves every setting at its property default: ConnectionTimeout 30, CommandTimeout 60,
        /// ProfileName "Profile 1" and empty server, database and credentials, so Validate fails
        /// until those are set.
        /// </summary>
        public NNNNSqlServerConnector()
        {
            oVB = new VBFunctions();
        }

        /// <summary>
        /// Copies connection settings from a SqlServerConnector; ProfileName is not copied and
        /// keeps "Profile 1", and no connection is shared, since myCNN stays null until a later
        /// open.
        /// </summary>
        public NNNNSqlServerConnector(SqlServerConnector source)
        {
            oVB = new VBFunctions();

            this.SchemaPrefix = source.SchemaPrefix;
            this.ServerName = source.ServerName;
            this.DatabaseName = source.DatabaseName;
            this.SQLUserID = source.SQLUserID;
            this.SQLPassword = source.SQLPassword;
            this.ConnectionTimeout = source.ConnectionTimeout;
            this.CommandTimeout = source.CommandTimeout;
            this.UseTrustedConnection = source.UseTrustedConnection;
            this.UseAzureConnection = source.UseAzureConnection;
            this.UseDynamicCommandTimeOut = source.UseDynamicCommandTimeOut;
   
        }

        /// <summary>
        /// LoadFromXML reports problems through LastException rather than throwing, so callers
        /// should check IsError after constructing from XML.
        /// </summary>
        public NNNNSqlServerConnector(HTXml sourceXML)
        {
            oVB = new VBFunctions();

            LoadFromXML(sourceXML);
        }

        // Get the API key

        public SQLSchemaAPIKey GetSQLAPIKey(string APIKeyID, string schemaPrefix = "")
        {
            // Validates the connection settings, resolves the schema prefix, reads the first
            // APIKey value from the prefix's _SchemaMaster table, parses it into a SQLSchemaAPIKey
            // and checks that its ID matches the one requested; any failure returns null with the
            // reason in LastException.
            ClearErrors();

            if (!Validate()) return null;

            // A non-empty argument overrides the SchemaPrefix property; an empty or null argument
            // falls back to it.
            string sSP = schemaPrefix;
            if (string.IsNullOrEmpty(sSP)) sSP = SchemaPrefix;
            if (string.IsNullOrEmpty(sSP))
            {
                LastException.SetException("You must provide the Schema Prefix. Either set the SchemaPrefix property OR pass the value in.", "GetAPIKeyObject()", 43002);
                return null;
            }
            if (string.IsNullOrEmpty(APIKeyID))
            {
                LastException.SetException("You must provide the API Key ID.", "GetAPIKeyObject()", 43003);
                return null;
            }
            // For example, prefix "ABC" gives the query "Select APIKey From ABC_SchemaMaster"; the
            // table name is also used as the result table's name.
            string objectName = sSP + "_SchemaMaster";
            string sqlCommand = "Select APIKey From " + objectName;
            // The query goes through OpenSQLQuery, which opens the connection if needed and leaves
            // it open afterwards.
            DataTable dt = OpenSQLDataTable(sqlCommand, objectName);
            if (IsError) return null;

            DataView dv = dt.DefaultView;
            // Only the first row is read; an empty result becomes "" and is reported by the check
            // below.
            var rawKey = dv.Count == 0 ? "" : oVB.StringFromDB(dv[0]["APIKey"]);

            if (rawKey.Length == 0)
            {
                LastException.SetException("No API Key was returned from the server.", "GetAPIKeyObject()", 43003);
                return null;
            }

            var skey = new SQLSchemaAPIKey(rawKey);
    
            // When the fetched key cannot be used, its own exception is copied across so the
            // caller sees the parser's reason rather than a generic message.
            if (skey.IsRunnable == false)
            {
                LastException.SetException(skey.LastException);
                return null;
            }

            // Compared after upper-casing both sides, so "abc" matches "ABC".
            if(skey.APIKeyID.ToUpper() != APIKeyID.ToUpper())
            {
                LastException.SetException("APIKeyID mismatch!", "GetAPIKeyObject()", 430099);
                return null;
            }


            return skey;
        }

        public bool UseTrustedConnection { get; set; }
        public bool UseAzureConnection { get; set; }
        public bool UseDynamicCommandTimeOut { get; set; }
        /// <summary>
        /// Reads a descriptor in the shape XMLValue produces: the outer root must carry CREATEDAT
        /// and KEY, KEY is decrypted with "P" plus the CREATEDAT value, and the decrypted text is
        /// parsed as a second XML document whose root attributes supply every setting; the outer
        /// PROFILE, SERVER and DATABASE attributes are not read.
        /// </summary>
        public bool LoadFromXML(HTXml sourceXML)
        {
            try
            {

                var rootElement = sourceXML.GetRootElement();
                // "NOPE" is the default returned when the attribute is absent, so it marks a
                // missing CREATEDAT.
                string ca = sourceXML.GetAttribute(rootElement, "CREATEDAT", "NOPE");

                if (ca == "NOPE")
                {
                    LastException.SetException("Invalid SQLServerConnectorXML", "LoadFromXML()", 540101);
                    return false;
                }

                string rawKeyxx = sourceXML.GetAttribute(rootElement, "KEY", "");
                if (rawKeyxx.Length == 0)
                {
                    LastException.SetException("Invalid SQLServerConnectorXML", "LoadFromXML()", 540105);
                    return false;
                }

                // The decryption key must equal the one XMLValue used, which is "P" followed by
                // the millisecond timestamp stored under CREATEDAT; a different CREATEDAT value
                // will not decrypt the KEY.
                string decryptedKey = oVB.SQLAPI_Decrypt(rawKeyxx, "P" + ca);

                var fileDoc = new HTXml();
                if (!fileDoc.OpenFromString(decryptedKey))
                {
                    LastException.SetException("Invalid SQLServerConnectorXML (Decryption Error)", "LoadFromXML()", 540109);
                    return false;
                }

                rootElement = fileDoc.GetRootElement();
                ProfileName = fileDoc.GetAttribute(rootElement, "PROFILENAME", "");
                SchemaPrefix = fileDoc.GetAttribute(rootElement, "SCHEMAPREFIX", "");
                ServerName = fileDoc.GetAttribute(rootElement, "SERVERNAME", "");
                DatabaseName = fileDoc.GetAttribute(rootElement, "DATABASENAME", "");
                SQLUserID = fileDoc.GetAttribute(rootElement, "SQLUSERID", "");
                SQLPassword = fileDoc.GetAttribute(rootElement, "SQLPASSWORD", "");
                // Missing numeric or boolean attributes fall back to "NOPE", which Parse rejects,
                // so the exception lands in the catch with code 540100; string settings assigned
                // above it keep their new values.
                ConnectionTimeout = Int32.Parse(fileDoc.GetAttribute(rootElement, "CONNECTIONTIMEOUT", "NOPE"));
                CommandTimeout = Int32.Parse(fileDoc.GetAttribute(rootElement, "COMMANDTIMEOUT", "NOPE"));
                UseAzureConnection = bool.Parse(fileDoc.GetAttribute(rootElement, "USEAZURECONNECTION", "NOPE"));
                UseDynamicCommandTimeOut = bool.Parse(fileDoc.GetAttribute(rootElement, "USEDYNAMICCOMMANDTIMEOUT", "NOPE"));
                UseTrustedConnection = bool.Parse(fileDoc.GetAttribute(rootElement, "USETRUSTEDCONNECTION", "NOPE"));

                // Cleared only after every assignment succeeds, so a successful load never reports
                // an earlier error.
                ClearErrors();
                return true;

            }
            catch (Exception ex)
            {
                LastException.SetException("System Error: " + ex.Message, "LoadFromXML()", 540100);
                return false;
            }
        }
        /// <summary>
        /// Builds a fresh descriptor on each read: all settings, including the password, are
        /// written as attributes of an inner document, its XML is encrypted, and the result is
        /// stored as KEY on a new outer root alongside plain descriptive attributes.
        /// </summary>
        public HTXml XMLValue
        {
            get
            {

                string initialXML = "<SQLCONN></SQLCONN>";

                HTXml newDoc = new HTXml(initialXML);

                var rootElement = newDoc.GetRootElement();

                // createdon is the millisecond timestamp that is both part of the encryption key
                // and stored as CREATEDAT; ca is only the human-readable short date stored as
                // CREATEDON.
                string createdon = DateTime.Now.ToString(UsefulStrings.DTFormatMilliseconds);
                string ca = DateTime.Now.ToShortDateString();
                newDoc.SetAttribute(rootElement, "PROFILENAME", this.ProfileName);
                newDoc.SetAttribute(rootElement, "SCHEMAPREFIX", this.SchemaPrefix);
                newDoc.SetAttribute(rootElement, "SERVERNAME", this.ServerName);
                newDoc.SetAttribute(rootElement, "DATABASENAME", this.DatabaseName);
                newDoc.SetAttribute(rootElement, "SQLUSERID", this.SQLUserID);
                newDoc.SetAttribute(rootElement, "SQLPASSWORD", this.SQLPassword);
                newDoc.SetAttribute(rootElement, "CONNECTIONTIMEOUT", this.ConnectionTimeout.ToString());
                newDoc.SetAttribute(rootElement, "COMMANDTIMEOUT", this.CommandTimeout.ToString());
                newDoc.SetAttribute(rootElement, "USETRUSTEDCONNECTION", this.UseTrustedConnection.ToString());
                newDoc.SetAttribute(rootElement, "USEAZURECONNECTION", this.UseAzureConnection.ToString());
                newDoc.SetAttribute(rootElement, "USEDYNAMICCOMMANDTIMEOUT", this.UseDynamicCommandTimeOut.ToString());

                // Now Encrypt
                // 
                string rawKey = oVB.SQLAPI_Encrypt(newDoc.Value, "P" + createdon);

                // reset initial xml doc.
                initialXML = "<SQLCONN></SQLCONN>";
                // Reopening the same document with an empty root discards the plaintext
                // attributes, so only the descriptor and the encrypted KEY reach the caller.
                newDoc.OpenFromString(initialXML);
                rootElement = newDoc.GetRootElement();

                // Now store key and output descriptor in XML doc.
                newDoc.SetAttribute(rootElement, "PROFILE", ProfileName);
                // PROFILE, SERVER and DATABASE are informational copies; LoadFromXML takes these
                // values from the decrypted KEY instead.
                newDoc.SetAttribute(rootElement, "SERVER", ServerName);
                newDoc.SetAttribute(rootElement, "DATABASE", DatabaseName);
                newDoc.SetAttribute(rootElement, "CREATEDON", ca);
                // Must be the same createdon string passed to the encryptor above, otherwise
                // LoadFromXML cannot decrypt the KEY.
                newDoc.SetAttribute(rootElement, "CREATEDAT", createdon);
                newDoc.SetAttribute(rootElement, "KEY", rawKey);

                return newDoc;
            }
        }

        /// <summary>
        /// Validate
        /// Does a check of the server path and database name provided for the connection.
        /// </summary>
        /// <returns></returns>
        public bool Validate()
        {
            // Collects every problem before deciding, so one failed validation reports all missing
            // or invalid settings together rather than only the first.
            try
            {
                ClearErrors();

                var sb = new StringBuilder("");

                if (ServerName.Length == 0) sb.Append(Environment.NewLine + "SQL Server Name is missing.");
                if (DatabaseName.Length == 0) sb.Append(Environment.NewLine + "Database Name is missing.");
                // Five seconds is the smallest connection timeout accepted; 4 fails and 5 passes.
                if (ConnectionTimeout < 5) sb.Append(Environment.NewLine + "Connection Timeout must be a minimum of 5 seconds.");

                // Credentials are required only without a trusted connection; with one, the
                // UseAzureConnection flag is rejected as well.
                if (UseTrustedConnection)
                {
                    if (UseAzureConnection == true)
                    {
                        sb.Append(Environment.NewLine + "You cannot use both the Trusted Connection and the Azure Connection.");
                    }
                }
                else
                {
                    // User is providing credentials for connecting to SQL...
                    if (SQLUserID.Length == 0) sb.Append(Environment.NewLine + "SQL Server User ID is missing.");
                    if (SQLPassword.Length == 0) sb.Append(Environment.NewLine + "SQL Server Password is missing.");
                }

                // CommandTimeout is range-checked only when UseDynamicCommandTimeOut is set.
                if (UseDynamicCommandTimeOut)
                {
                    if (CommandTimeout < 5) sb.Append(Environment.NewLine + "Command Timeout must be a minimum of 5 seconds.");
                }

                // Any appended message means failure, and the message text is stored in
                // LastException, so LastError reports it.
                if (sb.ToString().Length == 0)
                {
                    return true;
                }

                // Each message already starts with a newline, so the result reads "SQL Connector
                // Error(s):" followed by one problem per line.
                string sss = "SQL Connector Error(s):" + sb.ToString();
                LastException.SetException(sss, "Validate()", 32001);
                return false;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "Validate()", 32001);
                return false;
            }
        }
        // Get the SQL Connection String [Connect to SQL server]
        public string ConnectionString
        {
            get
            {
                try
                {
                    // Re-runs Validate each time it is read and returns "" when validation fails,
                    // with the reason in LastException.
                    ClearErrors();
                    if (!Validate()) return "";

                    string constring;

                    // The Azure flag takes precedence over the trusted flag when choosing the
                    // template.
                    if (UseAzureConnection)
                    {
                        constring = _Constring3;
                    }
                    else
                    {
                        if (UseTrustedConnection) constring = _Constring2;
                        else constring = _Constring1;
                    }

                    // For example, server "srv", database "db", timeout 30 and a trusted
                    // connection turn the template into
                    // "Server=srv;Database=db;Trusted_Connection=True;Connection Timeout=30;".
                    constring = oVB.Replace(constring, "<SERVER>", ServerName);
                    constring = oVB.Replace(constring, "<DATABASE>", DatabaseName);
                    constring = oVB.Replace(constring, "<TIMEOUT>", ConnectionTimeout.ToString());

                    if (!UseTrustedConnection)
                    {
                        constring = oVB.Replace(constring, "<USERID>", SQLUserID);
                        constring = oVB.Replace(constring, "<PASSWORD>", SQLPassword);
                    }
                    return constring;

                }
                catch (Exception ex)
                {
                    LastException.SetException(ex.Message, "ConnectionString~", 49991);
                    return "";
                }
            }

            private set { }
        }
        public ConnectionState DBConnectionState
        {
            get
            {
                // A connection that was never opened, or was dropped by CloseConnection, reads as
                // Closed.
                if (myCNN == null) return ConnectionState.Closed;
                return myCNN.State;
            }
        }
        public bool IsConnected
        {
            get
            {
                var currentState = DBConnectionState;

                // Only Closed and Broken count as disconnected, so Connecting, Executing and
                // Fetching are all treated as connected.
                switch (currentState)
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
        /// <summary>
        /// Closes and drops the current connection, then waits briefly for the state to leave the
        /// connected states; it returns true even if the wait gives up.
        /// </summary>
        public bool CloseConnection()
        {
            try
            {
                ClearErrors();

                if (myCNN == null)
                {
                    return true;  // no need to close as we have no timeout delay to add.
                }

                if (IsConnected)
                {
                    // ClearPool empties the connection pool for this connection's string, so
                    // closing also releases the pooled physical connections instead of returning
                    // this one to the pool.
                    SqlConnection.ClearPool(myCNN);
                    myCNN.Close();
                }

                // add a delay to see when it in fact closes...
                int safetyNet = 0;
                int safetyNet1 = 0;
                // Polls at most 81 times: each pass calls BlockAndWaitFor(5), and the 81st pass
                // breaks; Sleep(0) yields the thread once, on the 41st pass, when safetyNet1
                // exceeds 40.
                while (true)
                {
                    if (IsConnected == false)
                    {
                        break;
                    }

                    safetyNet += 1;
                    safetyNet1 += 1;

                    oVB.BlockAndWaitFor(5);

                    if (safetyNet1 > 40)
                    {
                        safetyNet1 = 0;
                        System.Threading.Thread.Sleep(0);
                    }

                    if (safetyNet > 80)
                    {
                        break;  // give up...
                    }
                }

                // Dropping the reference makes IsConnected read Closed afterwards, so the next
                // open builds a new SqlConnection.
                myCNN = null;
         
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "CloseConnection()", 31001);
                return false;
            }
        }
        /// <summary>
        /// Always builds a new SqlConnection after validation, closing any connection that is still
        /// open; ConnectionString repeats the validation and clears errors again.
        /// </summary>
        public bool OpenConnection()
        {
            try
            {
                ClearErrors();

                if (!Validate()) return false;

                if (IsConnected) CloseConnection();

                myCNN = new SqlConnection(ConnectionString);

                myCNN.Open();

                // A failed Open normally throws and is caught below; this false path covers a
                // connection left in a disconnected state without an exception.
                if (IsConnected) return true;

                return false;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenConnection()", 31120);
                return false;
            }
        }
        public bool VerifyConnection()
        {
            try
            {
                // Reuses an open connection as it is and opens a new one only when disconnected;
                // it does not clear earlier errors first.
                if (IsConnected) { return true; }
                if (OpenConnection() == false) return false;
                return true;

            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "VerifyConnection()", 31120);
                return false;
            }
        }


        /// <summary>
        /// Overwritten by each statement, so after RunTransaction it holds only the last
        /// statement's count; RunBulkTransaction adds each table's row count on top of that.
        /// </summary>
        public int RecordsAffectedByLastSQL { get; private set; }

        /// <summary>
        /// Raised before each statement or table in a transaction; a handler can stop the
        /// transaction by leaving an error on the event argument.
        /// </summary>
        public event EventDelegate TransactionRunning = null;

        private static int TransactionCancelledExceptionNumber = 88861;

        /// <summary>
        /// One argument instance is reused for every raise; FireTransactionEvent resets it before
        /// each call.
        /// </summary>
        private HTExceptionEventArg TransactionEventArg = new HTExceptionEventArg(TransactionCancelledExceptionNumber, "RunTransaction()");

        private void FireTransactionEvent(int nmOn, int nmOf)
        {
            if (TransactionRunning != null)
            {
                // Resets the argument to no-error with a progress message, for example
                // "RunTransaction() #2 of 5" for the second of five steps.
                TransactionEventArg.LastException.SetNoException(TransactionCancelledExceptionNumber, "RunTransaction() #" + nmOn.ToString() + " of " + nmOf.ToString()); 
                TransactionRunning.Invoke(this, TransactionEventArg);
                if (TransactionEventArg.IsError)
                {
                    // The handler's error becomes LastException, which the transaction loops check
                    // through IsError right after firing, so they roll back before running the
                    // step.
                    LastException.SetException(TransactionEventArg.LastException);
                }
            }
        }

        /// <summary>
        /// Runs every SQL statement and then bulk-copies every DataTable inside one transaction on
        /// a freshly opened connection, committing only when all steps succeed.
        /// </summary>
        internal bool RunBulkTransaction(List<string> sqlStatements, List<DataTable> dtCommands, string sMessageID, bool isReload)
        {
            // used only for bulk transactions - this helps with those that have few commands but huge data sets.
            ClearErrors();

            bool isTransacting = false;

            // Steps are numbered across both lists for progress events; two statements and three
            // tables give steps 1 to 5.
            int nmBatches = sqlStatements.Count + dtCommands.Count;
            int runningBatch = 0;

            SqlTransaction toxnx = null;

            RecordsAffectedByLastSQL = 0;

            // At least one SQL statement is required even when tables are supplied.
            if (sqlStatements.Count == 0)
            {
                LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
                return false;
            }

            // for bulk transactions, we give the timeout an additional x timeout that is not dynamicaaly controlled
            int timeOut = ConnectionTimeout * 5;   

            // The command and bulk-copy timeout is ConnectionTimeout times five, for example 30
            // gives 150 seconds, whatever UseDynamicCommandTimeOut says; OpenConnection here
            // always starts a new connection.
            if (!OpenConnection()) return false;


            try
            {
                toxnx = myCNN.BeginTransaction();
                isTransacting = true;

                string stmt;

                // One command object, bound to the transaction, is reused for every statement.
                var oCmd = myCNN.CreateCommand();
                oCmd.Transaction = toxnx;
                oCmd.CommandTimeout = timeOut;

                // Do the regular commands first...
                for (int bex = 0; bex < sqlStatements.Count; bex++)
                {

                    runningBatch += 1;

                    stmt = sqlStatements[bex];

                    oCmd.CommandText = stmt;
                    oCmd.CommandType = CommandType.Text;

                    FireTransactionEvent(runningBatch, nmBatches);

                    if (IsError)
                    {
                        // The error is copied before rollback because CloseConnection clears
                        // LastException; it is restored afterwards so the caller sees the
                        // cancelling reason.
                        var lex = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        toxnx.Rollback();
                        CloseConnection();
                        LastException.SetException(lex);
                        return false;
                    }

                    try
                    {
                        RecordsAffectedByLastSQL = oCmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        RecordsAffectedByLastSQL = 0;
                        LastException.SetException(ex.Message, "RunTransaction()", 411033);
                        toxnx.Rollback();
                        CloseConnection();
                        return false;
                    }
                }

                // and do the data tables...
                for (int bex = 0; bex < dtCommands.Count; bex++)
                {
                    runningBatch += 1;

                    FireTransactionEvent(runningBatch, nmBatches);

                    if (IsError)
                    {
                        var lex = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        toxnx.Rollback();
                        CloseConnection();
                        LastException.SetException(lex);
                        return false;
                    }

                    // Passing the transaction enlists the bulk copy in it, so table loads commit
                    // or roll back together with the statements.
                    using (var bulkCopy = new SqlBulkCopy(myCNN, SqlBulkCopyOptions.Default, toxnx))
                    {
                          // Rows are counted from the DataTable before the write, not from what
                          // the server reports.
                          RecordsAffectedByLastSQL = RecordsAffectedByLastSQL + dtCommands[bex].Rows.Count;

                        bulkCopy.BulkCopyTimeout = timeOut;
                        // The DataTable's TableName names the destination, so it must be set to an
                        // existing server table.
                        bulkCopy.DestinationTableName = dtCommands[bex].TableName;

                        bulkCopy.WriteToServer(dtCommands[bex]);
                    }
                }

                toxnx.Commit();

                return true;

            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "RunTransaction()", 115488);
                RecordsAffectedByLastSQL = 0;
                // isTransacting is set only after BeginTransaction returns, so rollback is
                // attempted only when a transaction exists.
                if (isTransacting) toxnx.Rollback();

                return false;
            }

        }

        /// <summary>
        /// Runs the statements in order inside one transaction on the current connection, opened by
        /// VerifyConnection if needed, and commits only when all succeed.
        /// </summary>
        public bool RunTransaction(List<string> sqlStatements, int commandTimeOut = -1)
        {
            // transaction command 
            ClearErrors();

            bool isTransacting = false;


            SqlTransaction toxnx = null;

            RecordsAffectedByLastSQL = 0;

            if (sqlStatements.Count == 0)
            {
                LastException.SetException("Invalid Transaction [No executable SQL Commands]", "RunTransaction()", 941236);
                return false;
            }

            int timeOut = commandTimeOut;
            // A zero or negative argument picks the timeout: with UseDynamicCommandTimeOut it is
            // ConnectionTimeout times five (30 gives 150), otherwise CommandTimeout (60 by
            // default).
            if (timeOut <= 0)
            {
                if (UseDynamicCommandTimeOut)
                    timeOut = ConnectionTimeout * 5;
                else
                    timeOut = CommandTimeout;
            }

            if (!VerifyConnection()) return false;

            try
            {
                toxnx = myCNN.BeginTransaction();
                isTransacting = true;

                var oCmd = myCNN.CreateCommand();
                oCmd.Transaction = toxnx;
                oCmd.CommandTimeout = timeOut;

                for (int bex = 0; bex < sqlStatements.Count; bex++)
                {
                    string stmt = sqlStatements[bex];

                    oCmd.CommandText = stmt;
                    oCmd.CommandType = CommandType.Text;

                    // Progress numbers start at 1, so the first of three statements is reported as
                    // "#1 of 3".
                    FireTransactionEvent(bex+1, sqlStatements.Count);

                    if (IsError)
                    {
                        var lex = LastException.Copy();
                        RecordsAffectedByLastSQL = 0;
                        toxnx.Rollback();
                        CloseConnection();
                        LastException.SetException(lex);
                        return false;
                    }
                    else
                    {
                        try
                        {
                            RecordsAffectedByLastSQL = oCmd.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            RecordsAffectedByLastSQL = 0;
                            LastException.SetException(ex.Message, "RunTransaction()", 411033);
                            toxnx.Rollback();
                            CloseConnection();
                            return false;
                        }
                    }
                }

                toxnx.Commit();

                return true;

            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "RunTransaction()", 115488);
                RecordsAffectedByLastSQL = 0;
                if (isTransacting) toxnx.Rollback();

                return false;
            }
        }
        /// <summary>
        /// Runs one statement outside any transaction, using ConnectionTimeout rather than
        /// CommandTimeout as the command timeout; on success the connection stays open, and it is
        /// closed when execution fails.
        /// </summary>
        public bool ExecuteSQL(string strSQL)
        {
            // method to replace COMMAND in the javascript model.

            try
            {
                ClearErrors();
                RecordsAffectedByLastSQL = 0;
                if (!IsConnected && !VerifyConnection()) return false;

                var oCmd = myCNN.CreateCommand();
                oCmd.Connection = myCNN;
                oCmd.CommandText = strSQL;
                oCmd.CommandTimeout = ConnectionTimeout;
                oCmd.CommandType = CommandType.Text;

                try
                {
                    RecordsAffectedByLastSQL = oCmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    LastException.SetException(ex.Message, "ExecuteSQL()", 51011);
                    CloseConnection();
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "ExecuteSQL()", 51001);
                return false;
            }

        }
        /// <summary>
        /// Returns the first table of OpenSQLQuery's result, or an empty DataTable when no table
        /// came back; callers detect failure through IsError, not through a null.
        /// </summary>
        public DataTable OpenSQLDataTable(string strSQL, string OptionalTableName = "", bool fillSchema = false)
        {
            // get the data back in a data table.

            var ds = OpenSQLQuery(strSQL, OptionalTableName, fillSchema);

            if (ds.Tables.Count == 0)
            {
                return new DataTable();
            }

            return ds.Tables[0];
        }
        public DataTable OpenSQLDataTable(HSQLQueryItem QueryItem, bool fillSchema = false)
        {

            var ds = OpenSQLQuery(QueryItem, fillSchema);

            if (ds.Tables.Count == 0)
            {
                return new DataTable();
            }

            return ds.Tables[0];
        }

        /// <summary>
        /// Uses the query item's SQL and table name.
        /// </summary>
        public DataSet OpenSQLQuery(HSQLQueryItem QueryItem, bool fillSchema = false)
        {
            return OpenSQLQuery(QueryItem.SQLString, QueryItem.TableName, fillSchema);
        }

        /// <summary>
        /// Runs each query as its own round trip; each table is copied before being added because a
        /// DataTable can belong to only one DataSet, and any failure clears the data from tables
        /// already gathered.
        /// </summary>
        internal DataSet OpenSQLQueriesOLD(List<HSQLQueryItem> QueryItems, bool fillSchema = false)
        {
            try
            {
                ClearErrors();

                var ds = new DataSet("UltraPortSQLSchema");

                if (!VerifyConnection()) return ds;

                for (int x = 0; x < QueryItems.Count(); x++)
                {
                    var dt = OpenSQLDataTable(QueryItems[x], fillSchema);

                    if (IsError)
                    {
                        ds.Clear();
                        return ds;
                    }

                    ds.Tables.Add(dt.Copy());

                }

                return ds;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenSQLQueries()", 100495);
                return new DataSet();
            }

        }

        /// <summary>
        /// Joins all query texts into one batch and fills one DataSet in a single round trip,
        /// naming each result set from its query item by position.
        /// </summary>
        public DataSet OpenSQLQueries(List<HSQLQueryItem> queryItems, bool fillSchema = false)
        {
            // method to allow multiple queries to be run in one hit...

            try
            {
                ClearErrors();

                if (!VerifyConnection()) return new DataSet();

                var ds = new DataSet("UltraPortSQLSchema");


                var SB = new StringBuilder("");

                for (int x = 0; x < queryItems.Count; x++)
                {
                    // Each statement ends with a newline, so two items produce "first query", a
                    // line break, "second query" and a final line break in one command.
                    SB.Append(queryItems[x].SQLString + Environment.NewLine);

                }

                var sda = new SqlDataAdapter(SB.ToString(), myCNN);

                // Three items map the adapter's default names "Table", "Table1" and "Table2" onto
                // the three item names in order.
                for (int x = 0; x < queryItems.Count; x++)
                {
                    var dt = new DataTable(queryItems[x].TableName);
                    ds.Tables.Add(dt);

                    // Each result set is mapped by position onto its named table.
                    sda.TableMappings.Add(x == 0 ? "Table" : "Table" + x.ToString(), queryItems[x].TableName);
                }

                // FillSchema runs the batch once and applies each result set's schema to its own table.
                if (fillSchema) sda.FillSchema(ds, SchemaType.Mapped);

                // Fill uses the mapped tables in order. Extra result sets get default-named
                // tables.
                sda.Fill(ds);

                return ds;


            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenSQLQueries()", 342109);
                return new DataSet("UltraPortSQLSchema");
            }
        }
        /// <summary>
        /// Runs one query and returns its results in a DataSet named "UltraPortSQLSchema", leaving
        /// the connection open; on failure it returns an empty DataSet with the reason in
        /// LastException.
        /// </summary>
        public DataSet OpenSQLQuery(string strSQL, string OptionalTableName = "", bool fillSchema = false)
        {
            // open data set on from sql server.
            // do not set to closed as user may have used this connection and/or manages timeout at the caller level.

            try
            {
                ClearErrors();

                string s = OptionalTableName.Trim();

                // A blank or whitespace-only name falls back to "Table1".
                if (s.Length == 0) s = "Table1";

                if (!VerifyConnection()) return new DataSet();

                var ds = new DataSet("UltraPortSQLSchema");

                var sda = new SqlDataAdapter(strSQL, myCNN);

                if (!fillSchema)
                {
                    // Fill creates the named table from the result set's columns.
                    sda.Fill(ds, s);
                }
                else
                {
                    var dt = new DataTable(s);
                    ds.Tables.Add(dt);

                    // FillSchema with SchemaType.Source copies the source's schema, such as key
                    // and column constraints, onto the table before any rows are loaded.
                    sda.FillSchema(dt, SchemaType.Source);
                    // Fill by name so the data lands in the table created above.
                    sda.Fill(ds, s);
                }

                return ds;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenSQLQuery()", 331009);
                return new DataSet();
            }
        }
    }

    /// <summary>
    /// File helpers for the application folder, plus thin wrappers over VBFunctions for string
    /// constants, quoting, hex conversion and database value conversion, with errors kept in
    /// LastException.
    /// </summary>
    public class HTUtilities
    {
        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError
        {
            get { return LastException.HasException(); }
            private set { }
        }

        /// <summary>
        /// Routes local failures into LastException with a method label and error number.
        /// </summary>
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);

        }

        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }


        /// Last Exception...


        /// <summary>
        /// Last exception error handler
        /// </summary>
        /// 
        public HTException LastException { get; private set; } = new HTException();

        #region Constructors

        /// <summary>
        /// Initialised here and assigned again in the constructors, which a readonly field allows;
        /// the internal constructor shares a caller's helper instance instead.
        /// </summary>
        private readonly VBFunctions oVB = new VBFunctions();

        public HTUtilities()
        {
            oVB = new VBFunctions();
        }

        internal HTUtilities(VBFunctions ovb)
        {
            oVB = ovb;

        }

        #endregion


        /// <summary>
        /// ScramFile()
        ///
        ///   utility function to wrte files locally
        ///   scram as in hastily written...
        /// </summary>
        /// Parameters
        /// <param name="fileName"></param>
        /// <param name="fileValue"></param>
        /// <returns></returns>       
        /// 
        /// 


        public bool ScramFile(string fileName, HTProcessLog fileValue)
        {
            return (ScramFile(fileName, fileValue.ToString()));
        }
        public bool ScramFile(string fileName, StringBuilder fileValue)
        {
            return (ScramFile(fileName, fileValue.ToString()));
        }
        /// <summary>
        /// AppendLine puts each entry on its own line, so the written text ends with a line break.
        /// </summary>
        public bool ScramFile(string fileName, List<string> fileValue)
        {
            var sb = new StringBuilder("");
            for (int k = 0; k < fileValue.Count; k++)
            {
                sb.AppendLine(fileValue[k]);
            }
            return (ScramFile(fileName, sb.ToString()));
        }
        /// <summary>
        /// A name without the folder separator is placed under ApplicationPath; an existing file is
        /// deleted and replaced, and any failure returns false without recording an error.
        /// </summary>
        public bool ScramFile(string fileName, string fileValue)
        {
            try
            {
                string sLocalFile = fileName;

                if (!fileName.Contains(UsefulStrings.folderSeparator)) sLocalFile = ApplicationPath + fileName;

                if (System.IO.File.Exists(sLocalFile)) System.IO.File.Delete(sLocalFile);

                System.IO.File.WriteAllText(sLocalFile, fileValue);

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Applies the same path rule as ScramFile without touching the disk; null or empty input
        /// returns "".
        /// </summary>
        public string LocalFile(string localFileTitle)
        {

            string sLocalFile = localFileTitle;
            if (string.IsNullOrEmpty(localFileTitle)) return "";

            if (!localFileTitle.Contains(UsefulStrings.folderSeparator)) sLocalFile = ApplicationPath + localFileTitle;

            return sLocalFile;

        }

        /// <summary>
        /// FileSize
        /// </summary>
        /// Parameters
        /// <param name="fileName"></param>
        /// <returns></returns>
        
        public long GetFileSize(string fileName)
        {
            // Returns the file's byte length, or -1 with the error in LastException when the file
            // cannot be read, for example when it does not exist.
            try
            {
                ClearErrors();
                System.IO.FileInfo f = new System.IO.FileInfo(fileName);

                long sz = f.Length;
                return sz;
 
            }
            catch (Exception ex)
            {
                SetException(ex.Message, "HTUtilities.GetFileSize()", 632095);
                return -1;
            }

        }

        /// <summary>
        /// ReadAllText
        /// </summary>
        /// Parameters
        /// <param name="sFileName"></param>
        /// <returns></returns>
        public string ReadAllText(string sFileName, long Capacity = 30720000)
        {
            // Delegates to InternalTextIO with the given capacity and copies its error across, but
            // still returns whatever content it produced.
            try
            {
                ClearErrors();

                var internalTextReader = new InternalTextIO();

                var content = internalTextReader.ReadAllText(sFileName, Capacity);

                if(internalTextReader.IsError)
                {
                    LastException.SetException(internalTextReader.LastException);

                }

                return content;
            }
            catch (Exception ex)
            {
                SetException(ex.Message, "HTUtilities.ReadAllText()", 632095);
                return "";
            }

        }
        /// <summary>
        /// Prefix used by ScramFile and LocalFile for bare file names.
        /// </summary>
        public string ApplicationPath
        {
            get { return oVB.ApplicationPath(); }
        }

        public string AddTrailingSlash(string filePath)
        {
            return oVB.AddBackSlash(filePath);
        }
        public string FolderSeparator
        {
            get { return oVB.FolderSeparator; }
        }

        public string VBCrLf
        {
            get { return oVB.VBCrLf; }
        }

        public string VBCr
        {
            get { return oVB.VBCr; }
        }

        public string VBLf
        {
            get { return oVB.VBLf; }
        }

        public string SQuote(string source)
        {
            return oVB.SQuote(source);
        }
        public string DQuote(string source)
        {
            return oVB.DQuote(source);
        }

        public string FromAsciiHexString(string HexValues)
        {
            return oVB.FromAsciiHexString(HexValues);
        }

        public string DBString(object oDataColumnValue)
        {
            return oVB.StringFromDB(oDataColumnValue);
        }

        public int DBInteger(object oDataColumnValue, int defaultValue = 0)
        {
            return oVB.IntFromDB(oDataColumnValue, defaultValue);
        }

        public Double DBDouble(object oDataColumnValue, double defaultValue = 0)
        {
            return oVB.DoubleFromDB(oDataColumnValue, defaultValue);
        }

        public Double DBFloat(object oDataColumnValue, float defaultValue = 0)
        {
            return oVB.FloatFromDB(oDataColumnValue, defaultValue);
        }


        public string RBracket(string src)
        {
            try
            {
                // For example, "a" becomes "(a)"; CBracket and SBracket below give "{a}" and
                // "[a]".
                return "(" + src + ")";
            }
            catch
            {
                return src;
            }
        }
        public string CBracket(string src)
        {
            try
            {
                return "{" + src + "}";
            }
            catch
            {
                return src;
            }
        }

        public string SBracket(string src)
        {
            try
            {
                return "[" + src + "]";
            }
            catch
            {
                return src;
            }
        }

        public DateTime DBDateTime(object oDataColumnValue)
        {
            return oVB.DateTimeFromDB(oDataColumnValue);
        }
        public string ToAsciiHexString(string AsciiValue)
        {
            return oVB.ToAsciiHexString(AsciiValue);

        }

        /// <summary>
        ///  Set of String globals from inner session
        /// </summary>
        /// Returns
        /// <returns></returns>
        /// 
        public string DoubleQuote
        {
            get { return oVB.DoubleQuote; }
        }

        public bool InMSWindows
        {
            // Windows is inferred only from the folder separator being a backslash.
            get { return (FolderSeparator == "\\"); }
        }
        public string YesNo(bool var)
        {
            return oVB.YesNo(var);
        }
    }
}
