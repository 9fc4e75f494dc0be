/*
 * Loads and checks an XML API key whose encrypted KEY attribute carries the ODBC connection
 * settings, schema table prefix and import warning levels for an MSSQL-over-ODBC HL7 schema, and
 * creates the objects that work with that schema. Refresh parses the key into the properties, and
 * IsRunnable decides from them whether the key can be used. The constructor runs Refresh and, if
 * the key is not runnable, tries again with the key stored in the database's SchemaMaster table.
 * Most New... factories check IsRunnable first and return null or false when it fails, with the
 * reason in the shared LastException, which every read of IsRunnable clears.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;

namespace UltraPortMSSQLOdbcObjects
{
    public class SQLSchemaAPIKey
    {
        #region dirtyless

        /// <summary>
        /// Helper whose string, Base64 and decryption routines this class calls; the same instance
        /// is handed to every HTUtilities created here.
        /// </summary>
        internal VBFunctions oVB = new VBFunctions();

        /// <summary>
        /// The one error slot for this key: methods record a message here and return false or null
        /// instead of throwing. Callers must read it straight after the failing call, because any
        /// later read of IsRunnable clears it.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        /// <summary>
        /// Backing field for VendorDefinition. LoadMyVendorDef fills it from vendor XML embedded in
        /// the key, or the VendorDefinition getter builds it; every Refresh clears and drops it
        /// first.
        /// </summary>
        private HL7DefinitionData _VendorDefinition;

        #region Get External Values

        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// True while LastException holds an error; the empty private setter discards any
        /// assignment, so the value only ever follows LastException.
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set { }
        }

        public string LastError
        {
            get
            {
                return LastException.ExceptionMessage;
            }
        }

        #endregion Get External Values

        #region Connection Information

        /// <summary>
        /// Filled by Refresh only when the key's USEODBCLOGIN is true; otherwise it is reset to
        /// empty together with ODBCPassword.
        /// </summary>
        public string ODBCLogin { get; private set; } = "";

        /// <summary>
        /// Held in decoded form: Refresh passes the key's ODBCPASSWORD attribute through the Base64
        /// decoder, and an empty attribute gives an empty password.
        /// </summary>
        public string ODBCPassword { get; private set; } = "";

        public bool UseODBCLogin { get; internal set; } = false;
        #endregion

        /// <summary>
        /// Read from the key's ALLOWAPITOALTERSCHEMA attribute, but Refresh forces it to true
        /// whenever AutoTrain is on.
        /// </summary>
        public bool AllowAPIToAlterSchema { get; private set; } = false;

        #region API Key Parameters

        //API Keys
        private DateTime CheckCreatedOnDateStart { get; set; } = DateTime.Now.AddYears(-1);

        private DateTime CheckCreatedOnDateEnd { get; set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// Taken from the outer key element's ID attribute. Its upper-case form is part of the
        /// password that decrypts the KEY attribute, so a different ID makes the payload decrypt to
        /// different text.
        /// </summary>
        public string APIKeyID { get; private set; } = "";

        /// <summary>
        /// Holds the whole outer key XML once Refresh succeeds. Refresh blanks it first and sets it
        /// only after every check has passed, so an empty value means the last Refresh failed, and
        /// IsRunnable then fails.
        /// </summary>
        public string APIKeyValue { get; private set; } = "";

        public string APIProfileID { get; private set; } = "";

        /// <summary>
        /// Copied into the connector that SecondChanceRefresh builds by hand.
        /// </summary>
        public int CommandTimeout { get; set; } = 60;

        public int ConnectionTimeout { get; internal set; } = 30;

        public int TruncatedColumnPaddingSize
        {
            get
            {
                return UsefulStrings.TruncatedColumnPaddingSize;
            }
            set
            {
                // Clamps the value to the range 0 to 15 before storing it in UsefulStrings: -3
                // stores 0, 20 stores 15 and 7 stores 7. The value lives on UsefulStrings, not on
                // this instance, so every key sees the same padding.
                if (value < 0)
                {
                    UsefulStrings.TruncatedColumnPaddingSize = 0;
                }
                else if (value > 15)
                {
                    UsefulStrings.TruncatedColumnPaddingSize = 15;
                }
                else
                {
                    UsefulStrings.TruncatedColumnPaddingSize = value;
                }
            }
        }

        /// <summary>
        /// Refresh moves this to 180 days before now before it parses anything, then sets it to the
        /// key's CREATED date once the decrypted payload has been checked.
        /// </summary>
        public DateTime CreatedOn { get; private set; } = SQLAPIGlobals.UndefinedDateValue;

        /// <summary>
        /// Always 60 days after CreatedOn: a key created on 1 March at 10:00 expires on 30 April at
        /// 10:00. A Refresh that fails before the CREATED date is stored leaves CreatedOn 180 days
        /// back, so ExpiresOn is already 120 days past.
        /// </summary>
        public DateTime ExpiresOn
        {
            get
            {
                return CreatedOn.AddDays(60);
            }
        }

        /// <summary>
        /// Only read in this class by Report.
        /// </summary>
        public bool CheckForDuplicateMessages { get; set; } = true;

        /// <summary>
        /// Passing needs a non-empty key value, a current time later than one day before CreatedOn
        /// and earlier than ExpiresOn, and SchemaType 3. Every read first clears LastException and,
        /// on failure, records one reason, so callers see that reason rather than any earlier
        /// error.
        /// </summary>
        public bool IsRunnable
        {
            get
            {
                ClearErrors();
                // The window starts one day before CreatedOn, so a key dated up to a day ahead
                // still passes. Once this test fails, the checks below only choose which message
                // to record.
                if (APIKeyValue.Length <= 0 || DateTime.Now <= CheckCreatedOnDateStart || DateTime.Now >= ExpiresOn || SchemaType != 3)
                {
                    StringBuilder stringBuilder = new StringBuilder("");
                    // Tested first so that a key dated in the future gets the availability date
                    // and time rather than an expiry or type message.
                    if (CreatedOn > DateTime.Now)
                    {
                        stringBuilder.Clear();
                        stringBuilder.Append("This key will not be available until ");
                        stringBuilder.Append(CreatedOn.ToLongDateString());
                        stringBuilder.Append(" at " + CreatedOn.ToLongTimeString());
                        LastException.SetException(stringBuilder.ToString(), "IsRunnable~");
                        return false;
                    }
                    // After a failed Refresh the value is empty, so this message also covers keys
                    // that could not be read or decrypted.
                    if (APIKeyValue.Length == 0)
                    {
                        LastException.SetException("Invalid API Key", "IsRunnable~");
                        return false;
                    }
                    // Uses a strict less-than, while the outer test uses greater-or-equal.
                    if (ExpiresOn < DateTime.Now)
                    {
                        LastException.SetException("This API Key expired on " + ExpiresOn.ToLongDateString(), "IsRunnable~");
                        return false;
                    }
                    // The only message here recorded with an explicit code, 44200.
                    if (SchemaType != 3)
                    {
                        LastException.SetException("This API is for the MSSQL ODBC Connection only. Invalid Schema Type.", "IsRunnable~", 44200);
                        return false;
                    }
                    // Reached when the outer test failed but none of the four checks above
                    // matched, for example when the current time equals ExpiresOn exactly.
                    LastException.SetException("Unhandled 'IsRunnable' Error", "IsRunnable~");
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// A constant, because the ODBC DSN names the real server; the length test on it in
        /// SecondChanceRefresh therefore always passes.
        /// </summary>
        public string ServerName
        {
            get
            {
                return "ODBC";
            }
        }

        /// <summary>
        /// Read from the key's DSN attribute by Refresh; DatabaseName returns the same value.
        /// </summary>
        public string DSN { get; internal set; } = "";

        public string DatabaseName { get { return DSN; } }

        /// <summary>
        /// The schema that owns the tables (INFORMATION_SCHEMA's TABLE_SCHEMA); the database lies within the DSN.
        /// </summary>
        public string Catalog { get { return "dbo"; } }

        public bool ForceISAMStorage { get { return false; } }

        /// <summary>
        /// HL7VendorName, HL7VendorVersion and VendorDisplayName are set together by
        /// ParseVendorName from the key's VENDORDISPLAYNAME attribute.
        /// </summary>
        public string HL7VendorName { get; private set; }

        public string HL7VendorVersion { get; private set; }

        public string InstanceID { get; private set; } = "";

        public string ProfileName { get; private set; }

        public bool AutoTrain { get; private set; }

        /// <summary>
        /// Parsed from SCHEMATYPE with default argument -1. Refresh stores it before rejecting any
        /// value other than 3, so a rejected key still shows its type through APIPlatform and
        /// Report.
        /// </summary>
        public int SchemaType { get; private set; }

        /// <summary>
        /// Maps SchemaType 0 to 3 onto the four platforms; -1 or any other number gives
        /// SAP_Unknown.
        /// </summary>
        public SQLAPIKeyPlatform APIPlatform
        {
            get
            {
                if (SchemaType == 0)
                {
                    return SQLAPIKeyPlatform.SAP_MicrosoftSQLServer;
                }
                if (SchemaType == 1)
                {
                    return SQLAPIKeyPlatform.SAP_MySQLServerNative;
                }
                if (SchemaType == 2)
                {
                    return SQLAPIKeyPlatform.SAP_MySQLServerODBC;
                }
                if (SchemaType == 3)
                {
                    return SQLAPIKeyPlatform.SAP_MSSQLServerODBC;
                }
                return SQLAPIKeyPlatform.SAP_Unknown;
            }
        }

        public string SchemaVendorID { get; private set; }

        /// <summary>
        /// Prefix for the five schema table names that Refresh derives, and for the SchemaMaster
        /// queries in SecondChanceRefresh and UpdateAPIKey.
        /// </summary>
        public string SchemaPrefix { get; private set; }

        public string VendorDisplayName { get; private set; }

        /// <summary>
        /// Parsed from STORESEGMENTDATA with default argument False.
        /// </summary>
        public bool StoreSegmentDataInManifest { get; private set; }

        /// <summary>
        /// True only when DataTruncationWarningLevel is enSQLUseColumnC0; LogTruncationToErrors
        /// likewise is true only for enSQLAddToWarningTable.
        /// </summary>
        internal bool UseC0ColumnsForTruncation()
        {
            return DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0;
        }

        internal bool LogTruncationToErrors()
        {
            return DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable;
        }

        /// <summary>
        /// Each of these five names is SchemaPrefix plus a fixed suffix, set by Refresh; with
        /// prefix ABC this one becomes ABC_SchemaMaster.
        /// </summary>
        internal string SchemaMasterTableName { get; private set; } = "";

        internal string MessageManifestTableName { get; private set; } = "";

        internal string HL7DataTableName { get; private set; } = "";

        internal string MessageErrorsTableName { get; private set; } = "";

        internal string MessageACKSTableName { get; private set; } = "";

        /// <summary>
        /// Refresh overwrites all four levels: it reads them from the WARN_ attributes when
        /// AutoTrain is off, or sets them all to enSQLFatal when it is on. The cast stores any
        /// integer, including the default -1 with no matching member, and Report then prints no
        /// line for it.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL DataTruncationWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownSegmentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownFieldWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownComponentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public string SchemaEngineVersion { get; private set; } = "1.0.0.0";

        public bool UseDynamicCommandTimeOut { get; set; } = true;

        #endregion API Key Parameters

        /// <summary>
        /// Runs Refresh, then, if the key is not runnable but its type is 3 (for example an expired
        /// key whose connection details were read), tries SecondChanceRefresh. Reading IsRunnable
        /// here replaces any error from Refresh with IsRunnable's own message.
        /// </summary>
        public SQLSchemaAPIKey(string APIKeyOrFile)
        {
            // Set before Refresh, so Utils exists even when the key fails to load; Report reads it
            // either way.
            Utils = new HTUtilities(oVB);
            Refresh(APIKeyOrFile);
            if (!IsRunnable && SchemaType == 3)
            {
                SecondChanceRefresh();
            }
        }

        /// <summary>
        /// Uses the DSN, login settings and prefix left by the failed Refresh to read the APIKey
        /// column of the first row in the SchemaMaster table, then runs Refresh with that text. Any
        /// exception is swallowed, leaving the state the first Refresh produced.
        /// </summary>
        private void SecondChanceRefresh()
        {
            try
            {
                // Needs a DSN and a prefix, and both login and password only when UseODBCLogin is
                // set.
                if (ServerName.Length != 0 && DSN.Length != 0 && (!UseODBCLogin || (ODBCLogin.Length > 0 && ODBCPassword.Length > 0)) && SchemaPrefix.Length > 0)
                {
                    // Built by hand with copied settings because NewSchemaConnector returns null
                    // while the key is not runnable, which is exactly the case here.
                    SqlServerConnector sqlServerConnector = new SqlServerConnector();
                    sqlServerConnector.CommandTimeout = CommandTimeout;
                    sqlServerConnector.ServerName = ServerName;
                    sqlServerConnector.DSN = DSN;
                    sqlServerConnector.UseODBCLogin = UseODBCLogin;
                    sqlServerConnector.ODBCPassword = ODBCPassword;
                    sqlServerConnector.ODBCLogin = ODBCLogin;
                    string strSQL = "Select * From " + SchemaPrefix + "_SchemaMaster;";
                    DataTable dataTable = sqlServerConnector.OpenSQLDataTable(strSQL, SchemaPrefix + "_SchemaMaster", false);
                    // Only the first row is used; an empty table leaves the key as the first
                    // Refresh left it.
                    if (dataTable.Rows.Count > 0)
                    {
                        DataView defaultView = dataTable.DefaultView;
                        string text = oVB.StringFromDB(defaultView[0]["APIKey"]);
                        if (text.Length > 0)
                        {
                            // This second Refresh replaces every property; no further attempt
                            // follows, so a stored key that also fails leaves the object not
                            // runnable.
                            Refresh(text);
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Created once in the constructor from oVB; Report reads its Windows flag and application
        /// path.
        /// </summary>
        public HTUtilities Utils { get; private set; }

        /// <summary>
        /// Unlike Utils, returns a new instance on every call, sharing the same oVB.
        /// </summary>
        public HTUtilities NewUtilities()
        {
            return new HTUtilities(oVB);
        }

        #region Bolted On Modularity

        /// <summary>
        /// The three HL7Date overloads do not check IsRunnable, so they work on a key that failed
        /// to load.
        /// </summary>
        public HL7DateConverter HL7Date()
        {
            return new HL7DateConverter(this);
        }

        public HL7DateConverter HL7Date(DateTime dateValue)
        {
            return new HL7DateConverter(this, dateValue);
        }

        public HL7DateConverter HL7Date(string dateString)
        {
            HL7DateConverter nHLDate = new HL7DateConverter(this);
            // The result of ConvertHL7DateString is not checked here; the converter is returned
            // either way.
            nHLDate.ConvertHL7DateString(dateString);
            return nHLDate;
        }

        /// <summary>
        /// Returns null when the key is not runnable, with the reason in LastException; otherwise
        /// the analyzer gets the default encoder from NewEncoder.
        /// </summary>
        public HL7FileAnalyzer NewFileAnalyzer()
        {
            if (!IsRunnable)
            {
                return null;
            }
            return new HL7FileAnalyzer(this, NewEncoder());
        }

        public HL7FileAnalyzer NewFileAnalyzer(HL7MessageEncoder PreferredEncoder)
        {
            if (!IsRunnable)
            {
                return null;
            }
            // PreferredEncoder is passed on unchanged; no default is substituted for null here.
            return new HL7FileAnalyzer(this, PreferredEncoder);
        }

        public HTSQLHL7Message NewHL7Message()
        {
            if (!IsRunnable)
            {
                return null;
            }
            return new HTSQLHL7Message(this, NewEncoder());
        }

        public HTSQLHL7Message NewHL7Message(HL7MessageEncoder preferredEncoder)
        {
            if (!IsRunnable)
            {
                return null;
            }
            // A null encoder falls back to NewEncoder, as in the other NewHL7Message overload.
            if (preferredEncoder == null)
            {
                return new HTSQLHL7Message(this, NewEncoder());
            }
            return new HTSQLHL7Message(this, preferredEncoder);
        }

        public HTSQLHL7Message NewHL7Message(string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder = null)
        {
            if (!IsRunnable)
            {
                return null;
            }
            HTSQLHL7Message hTSQLHL7Message;
            if (preferredEncoder == null)
            {
                hTSQLHL7Message = new HTSQLHL7Message(this, NewEncoder());
            }
            else
            {
                hTSQLHL7Message = new HTSQLHL7Message(this, preferredEncoder);
            }
            // Null or empty text yields a message object with nothing loaded.
            if (!string.IsNullOrEmpty(fullyFormedHL7Message))
            {
                hTSQLHL7Message.LoadHL7MessageString(fullyFormedHL7Message);
            }
            return hTSQLHL7Message;
        }

        /// <summary>
        /// Loads the vendor definition from the vendor XML Refresh found inside the key. With no
        /// XML, or when OpenVendorReal fails, it falls back to the VendorDefinition getter, and
        /// then clears errors so that a missing definition does not leave the freshly loaded key
        /// reporting a failure.
        /// </summary>
        private void LoadMyVendorDef(string vendorXML)
        {
            if (vendorXML.Length > 0)
            {
                // The false argument matches the loadFromSchemaTables parameter of
                // NewDefinitionDataClass, so this definition comes only from the embedded XML.
                _VendorDefinition = new HL7DefinitionData(this, false);
                if (_VendorDefinition.OpenVendorReal(vendorXML))
                {
                    // Locked against vendor refresh so that the embedded definition stays in
                    // place.
                    _VendorDefinition.AllowVendorRefresh = false;
                    return;
                }
            }
            // Read only for its side effect: the getter fills _VendorDefinition. The local is not
            // used.
            HL7DefinitionData vendorDefinition = VendorDefinition;
            ClearErrors();
        }

        /// <summary>
        /// Returns the cached definition only while IsLoaded is true; otherwise every read builds a
        /// new one from the schema tables. On an exception it records code 45200 and returns null.
        /// </summary>
        public HL7DefinitionData VendorDefinition
        {
            get
            {
                try
                {
                    if (_VendorDefinition != null && _VendorDefinition.IsLoaded)
                    {
                        return _VendorDefinition;
                    }
                    _VendorDefinition = new HL7DefinitionData(this, true);
                    _VendorDefinition.AllowVendorRefresh = false;
                    return _VendorDefinition;
                }
                catch (Exception ex)
                {
                    LastException.SetException(ex.Message, "LoadVendorDefinition()", 45200);
                    _VendorDefinition = null;
                    return _VendorDefinition;
                }
            }
        }

        public HL7DefinitionData NewDefinitionDataClass(bool loadFromSchemaTables = true)
        {
            // Returns null when the key is not runnable; the argument chooses whether the
            // definition loads from the schema tables.
            if (!IsRunnable)
            {
                return null;
            }
            return new HL7DefinitionData(this, loadFromSchemaTables);
        }

        /// <summary>
        /// The string is handed to HL7DefinitionData as either XML text or a file name.
        /// </summary>
        public HL7DefinitionData NewDefinitionDataClass(string xmlStringOrFileName)
        {
            if (!IsRunnable)
            {
                return null;
            }
            return new HL7DefinitionData(this, xmlStringOrFileName);
        }

        public HL7StringAnalyzer NewHL7StringAnalyzer(HL7MessageEncoder preferredEncoder = null)
        {
            if (!IsRunnable)
            {
                return null;
            }
            // A null encoder is replaced by NewEncoder; the analyzer starts with empty text.
            if (preferredEncoder == null)
            {
                return new HL7StringAnalyzer(this, "", NewEncoder());
            }
            return new HL7StringAnalyzer(this, "", preferredEncoder);
        }

        public HL7StringAnalyzer NewHL7StringAnalyzer(string hl7String, HL7MessageEncoder preferredEncoder = null)
        {
            if (!IsRunnable)
            {
                return null;
            }
            if (preferredEncoder == null)
            {
                return new HL7StringAnalyzer(this, hl7String, NewEncoder());
            }
            return new HL7StringAnalyzer(this, hl7String, preferredEncoder);
        }

        /// <summary>
        /// Uses the vendor definition's encoder when the definition is loaded, otherwise a new
        /// encoder bound to this key. There is no IsRunnable check, and reading VendorDefinition
        /// may rebuild the definition from the schema tables.
        /// </summary>
        public HL7MessageEncoder NewEncoder()
        {
            if (VendorDefinition.IsLoaded)
            {
                return VendorDefinition.VendorMessageEncoder;
            }
            return new HL7MessageEncoder(this);
        }

        /// <summary>
        /// Returns a connector carrying this key's server name, DSN and login settings. Returns
        /// null when the key is not runnable, or when construction throws, with code 41001.
        /// </summary>
        public SqlServerConnector NewSchemaConnector()
        {
            try
            {
                if (!IsRunnable)
                {
                    return null;
                }
                return new SqlServerConnector(this)
                {
                    ServerName = ServerName,
                    DSN = DSN,
                    UseODBCLogin = UseODBCLogin,
                    ODBCPassword = ODBCPassword,
                    ODBCLogin = ODBCLogin
                };
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SchemaConnector()", 41001);
                return null;
            }
        }

        public UPSInfo NewSQLSchemaInfo()
        {
            if (!IsRunnable)
            {
                return null;
            }
            return new UPSInfo(this);
        }

        public DBSchema NewSchemaNavigator()
        {
            if (!IsRunnable)
            {
                return null;
            }
            return new DBSchema(this);
        }

        /// <summary>
        /// A null encoder falls back to NewEncoder; returns null when the key is not runnable.
        /// </summary>
        internal SQLHL7Importer NewHL7Importer(HL7MessageEncoder preferredEncoder = null)
        {
            if (!IsRunnable)
            {
                return null;
            }
            SQLHL7Importer sQLHL7Importer;
            if (preferredEncoder == null)
            {
                sQLHL7Importer = new SQLHL7Importer(this, NewEncoder());
            }
            else
            {
                sQLHL7Importer = new SQLHL7Importer(this, preferredEncoder);
            }
            return sQLHL7Importer;
        }

        /// <summary>
        /// Turns a data column value into a string through oVB.StringFromDB.
        /// </summary>
        internal string DBString(object oDataColumnValue)
        {
            return oVB.StringFromDB(oDataColumnValue);
        }

        /// <summary>
        /// Reloads this key from the APIKey column of the single row in the SchemaMaster table. The
        /// stored key is first tried in a separate SQLSchemaAPIKey, so when it is not runnable this
        /// instance keeps its current key; only after that does Refresh overwrite it. Returns
        /// Refresh's result.
        /// </summary>
        public bool UpdateAPIKey()
        {
            SqlServerConnector sqlServerConnector = null;
            try
            {
                if (!IsRunnable)
                {
                    return false;
                }
                sqlServerConnector = new SqlServerConnector(this);
                string strSQL = "Select APIKey From " + SchemaPrefix + "_SchemaMaster";
                // On a failed open the connector's error is copied into this key's LastException.
                if (!sqlServerConnector.OpenConnection())
                {
                    LastException.SetException(sqlServerConnector.LastException.Copy());
                    sqlServerConnector.CloseConnection();
                    return false;
                }
                DataSet dataSet = sqlServerConnector.OpenSQLQuery(strSQL, "SCHAMEMASTER", false);
                // No tables means the query failed: the connector's error is copied, and if it
                // held none a generic message with code 520098 is recorded.
                if (dataSet.Tables.Count == 0)
                {
                    LastException.SetException(sqlServerConnector.LastException.Copy());
                    if (!IsError)
                    {
                        LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520098);
                    }
                    sqlServerConnector.CloseConnection();
                    return false;
                }
                DataTable dataTable = dataSet.Tables[0];
                int count = dataTable.Rows.Count;
                // Exactly one row is required: no rows gives code 520091, several give 520041.
                if (count != 1)
                {
                    if (count < 1)
                    {
                        LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520091);
                        sqlServerConnector.CloseConnection();
                        return false;
                    }
                    if (count > 1)
                    {
                        LastException.SetException("Unexpected data returned for the API Key", "UpdateAPIKey()", 520041);
                        sqlServerConnector.CloseConnection();
                        return false;
                    }
                }
                DataView defaultView = dataTable.DefaultView;
                string empty = oVB.StringFromDB(defaultView[0]["APIKey"]);
                // The constructor of this throwaway instance may itself read the same table in its
                // own second chance.
                SQLSchemaAPIKey sQLSchemaAPIKey = new SQLSchemaAPIKey(empty);
                // Closed before the key is judged, so none of the paths below leaves the
                // connection open.
                sqlServerConnector.CloseConnection();
                if (!sQLSchemaAPIKey.IsRunnable)
                {
                    LastException.SetException("APIKey Value is not runnable!", "UpdateAPIKey()", 51331);
                    return false;
                }
                // Parses the same text again on this instance, which clears errors and drops the
                // old vendor definition.
                return Refresh(empty);
            }
            catch (Exception ex)
            {
                if (sqlServerConnector != null)
                {
                    sqlServerConnector.CloseConnection();
                }
                LastException.SetException(ex.Message, "UpdateAPIKey()", 60098);
                return false;
            }
        }

        /// <summary>
        /// Writes APIKeyValue, the outer key XML, to a file by parsing it with HTXml and saving;
        /// text that does not parse is refused with HTXml's error. An existing file is refused only
        /// when overWrite is false, using the same code 294875 as a missing name.
        /// </summary>
        public bool ExportAPIKey(string fileName, bool overWrite = true)
        {
            try
            {
                if (!IsRunnable)
                {
                    return false;
                }
                if (string.IsNullOrEmpty(fileName))
                {
                    LastException.SetException("Missing File Name", "ExportAPIKey()", 294875);
                    return false;
                }
                if (!overWrite && System.IO.File.Exists(fileName))
                {
                    LastException.SetException("File already exists [" + fileName + "]", "ExportAPIKey()", 294875);
                    return false;
                }
                HTXml hTXml = new HTXml();
                if (!hTXml.OpenFromString(APIKeyValue))
                {
                    LastException.SetException(hTXml.LastException);
                    return false;
                }
                return hTXml.Save(fileName, overWrite);
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "ExportAPIKey()", 177401);
                return false;
            }
        }

        /// <summary>
        /// Opens a connector through NewSchemaConnector and calls VerifyConnection. The connection
        /// is closed only on success; on failure the connector's error is copied into
        /// LastException.
        /// </summary>
        public bool TestDatabaseConnection()
        {
            try
            {
                if (!IsRunnable)
                {
                    return false;
                }
                SqlServerConnector sqlServerConnector = NewSchemaConnector();
                if (sqlServerConnector.VerifyConnection())
                {
                    sqlServerConnector.CloseConnection();
                    return true;
                }
                LastException.SetException(sqlServerConnector.LastException);
                return false;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "TestDatabaseConnection()", 43310);
                return false;
            }
        }

        /// <summary>
        /// Reads the key from XML text or a file, decrypts its KEY attribute, checks the decrypted
        /// XML against the outer INSTANCE and CREATED values, and copies its settings into the
        /// properties. Returns false with a coded message at the first failing step. Any exception,
        /// including a failed int.Parse or bool.Parse, is reported with code 301120. Properties set
        /// before the failing step keep their new values, but APIKeyValue stays empty, so
        /// IsRunnable then fails.
        /// </summary>
        public bool Refresh(string APIKeyOrFile)
        {
            ClearErrors();
            try
            {
                HTXml hTXml = new HTXml();
                HTXml hTXml2 = new HTXml();
                // Cleared first, and the vendor definition dropped, so that a failed refresh
                // cannot leave the previous key looking valid.
                APIKeyValue = "";
                if (_VendorDefinition != null)
                {
                    _VendorDefinition.Clear();
                    _VendorDefinition = null;
                }
                // Puts CreatedOn 180 days back so that, until the CREATED date is read, ExpiresOn
                // is already 120 days in the past.
                CreatedOn = DateTime.Now.AddDays(-180.0);
                if (APIKeyOrFile.Length == 0)
                {
                    LastException.SetException("Invalid parameter [APIKeyOrFile]", "Refresh()");
                    return false;
                }
                // Only text starting exactly with <SQLAPI at index 0 is treated as XML; anything
                // else, including XML with leading whitespace, is opened as a file path.
                if (APIKeyOrFile.IndexOf("<SQLAPI") == 0)
                {
                    if (!hTXml.OpenFromString(APIKeyOrFile))
                    {
                        LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33111);
                        return false;
                    }
                }
                else if (!hTXml.OpenFromFile(APIKeyOrFile))
                {
                    LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33122);
                    return false;
                }
                if (!hTXml.IsLoaded)
                {
                    LastException.SetException("Unhandled Refresh Error myKeyXML not loaded.", "Refresh()", 33122);
                    return false;
                }
                XmlElement rootElement = hTXml.GetRootElement();
                string text = "";
                // Only the first child element is examined: a CYMETIA_VENDOR element there
                // supplies the vendor definition XML, and one in any other position is ignored.
                if (rootElement.HasChildNodes)
                {
                    XmlNode xmlNode = rootElement.ChildNodes[0];
                    if (xmlNode.Name == "CYMETIA_VENDOR")
                    {
                        text = xmlNode.OuterXml;
                    }
                }
                // Errors are cleared before each attribute read so that HasException reflects only
                // that read.
                hTXml.ClearErrors();
                string attribute = hTXml.GetAttribute(rootElement, "KEY", "");
                if (hTXml.LastException.HasException())
                {
                    LastException.SetException("XML Error" + hTXml.LastError(), "Refresh()", 33114);
                    return false;
                }
                hTXml.ClearErrors();
                // The default argument NNN is not a date, so if it is returned, the TryParse below
                // fails with code 33104.
                string text2 = hTXml.GetAttribute(rootElement, "CREATED", "NNN");
                if (hTXml.LastException.HasException())
                {
                    LastException.SetException("XML Error Parsing date value " + hTXml.LastError(), "Refresh()", 33114);
                    return false;
                }
                if (!DateTime.TryParse(text2, out DateTime result))
                {
                    LastException.SetException("Error Parsing date value: " + text2, "Refresh()", 33104);
                    return false;
                }
                result = DateTime.Parse(text2);
                APIKeyID = hTXml.GetAttribute(rootElement, "ID", "");
                InstanceID = hTXml.GetAttribute(rootElement, "INSTANCE", "");
                // The decryption password is the day of the CREATED date, then Make10Chars of the
                // upper-case ID, then the month number, joined as text. A key created on 5 March
                // gives 5, the Make10Chars result, then 3.
                string pass = result.Day + oVB.Make10Chars(APIKeyID.ToUpper()) + result.Month;
                string xmlString = oVB.SQLAPI_Decrypt(attribute, pass);
                if (!hTXml2.OpenFromString(xmlString))
                {
                    LastException.SetException("Invalid API Key Value", "Refresh()", 33102);
                    return false;
                }
                rootElement = hTXml2.GetRootElement();
                // The inner INSTANCE and APICREATED must equal the outer INSTANCE and CREATED text
                // exactly, which ties the readable outer attributes to the encrypted payload. The
                // comparison is on strings, so the same date written another way fails.
                if (hTXml2.GetAttribute(rootElement, "INSTANCE", "") != InstanceID)
                {
                    LastException.SetException("Invalid Key XML (Error: 44399)", "Refresh()", 33103);
                    return false;
                }
                if (hTXml2.GetAttribute(rootElement, "APICREATED", "") != text2)
                {
                    LastException.SetException("Invalid Key XML (Error: 44301)", "Refresh()", 33104);
                    return false;
                }
                SchemaType = int.Parse(hTXml2.GetAttribute(rootElement, "SCHEMATYPE", "-1"));
                APIProfileID = hTXml2.GetAttribute(rootElement, "PROFILEID", "");
                ProfileName = hTXml2.GetAttribute(rootElement, "PROFILENAME", "");
                SchemaPrefix = hTXml2.GetAttribute(rootElement, "SCHEMAPREFIX", "");
                SchemaEngineVersion = hTXml2.GetAttribute(rootElement, "SCHEMAENGINEVERSION", "1.0.0.0");
                // CreatedOn is set only now, after both inner checks, and the window start for
                // IsRunnable is derived from it on the next line.
                CreatedOn = DateTime.Parse(text2);
                CheckCreatedOnDateStart = CreatedOn.AddDays(-1.0);
                CheckCreatedOnDateEnd = CreatedOn.AddDays(65.0);
                // Checked after SchemaType, the prefix and the dates are stored, so those values
                // remain visible for a key of another type.
                if (SchemaType != 3)
                {
                    LastException.SetException("Invalid API Key. This API is for the Microsoft SQL Server ODBC connection only", "Refresh()", 86634);
                    return false;
                }
                DSN = hTXml2.GetAttribute(rootElement, "DSN", "");
                StoreSegmentDataInManifest = bool.Parse(hTXml2.GetAttribute(rootElement, "STORESEGMENTDATA", "False"));
                AutoTrain = bool.Parse(hTXml2.GetAttribute(rootElement, "AUTOTRAIN", "True"));
                UseODBCLogin = bool.Parse(hTXml2.GetAttribute(rootElement, "USEODBCLOGIN", ""));
                // Without ODBC login both credentials are blanked, so values from a previously
                // loaded key do not carry over.
                if (!UseODBCLogin)
                {
                    ODBCLogin = "";
                    ODBCPassword = "";
                }
                else
                {
                    ODBCLogin = hTXml2.GetAttribute(rootElement, "ODBCLOGIN", "");
                    string base64 = hTXml2.GetAttribute(rootElement, "ODBCPASSWORD", "");
                    if (base64.Length == 0)
                    {
                        ODBCPassword = "";
                    }
                    else
                    {
                        ODBCPassword = oVB.DecodeBase64(base64);
                    }
                }
                AllowAPIToAlterSchema = bool.Parse(hTXml2.GetAttribute(rootElement, "ALLOWAPITOALTERSCHEMA", "false"));
                SchemaVendorID = hTXml2.GetAttribute(rootElement, "SCHEMAVENDORID", "");
                // The default argument (000) Unknown is used when the attribute is absent.
                ParseVendorName(hTXml2.GetAttribute(rootElement, "VENDORDISPLAYNAME", "(000) Unknown"));
                // AutoTrain uses the default argument True. When it is on, all four levels become
                // enSQLFatal and AllowAPIToAlterSchema is forced to true, overriding the attribute
                // read just above.
                if (!AutoTrain)
                {
                    DataTruncationWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(hTXml2.GetAttribute(rootElement, "WARN_DATATRUNCATION", "-1"));
                    UnknownSegmentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(hTXml2.GetAttribute(rootElement, "WARN_UNKNOWNSEGMENT", "-1"));
                    UnknownFieldWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(hTXml2.GetAttribute(rootElement, "WARN_MISSINGFIELDS", "-1"));
                    UnknownComponentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(hTXml2.GetAttribute(rootElement, "WARN_MISSINGCOLUMNS", "-1"));
                }
                else
                {
                    DataTruncationWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownSegmentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownFieldWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownComponentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    AllowAPIToAlterSchema = true;
                }
                // With prefix ABC these become ABC_MessageACKS, ABC_SchemaMaster,
                // ABC_MessageManifest, ABC_HL7Data and ABC_MessageErrors.
                MessageACKSTableName = SchemaPrefix + "_MessageACKS";
                SchemaMasterTableName = SchemaPrefix + "_SchemaMaster";
                MessageManifestTableName = SchemaPrefix + "_MessageManifest";
                HL7DataTableName = SchemaPrefix + "_HL7Data";
                MessageErrorsTableName = SchemaPrefix + "_MessageErrors";
                // Stored only after every check, so a non-empty APIKeyValue marks a completed
                // Refresh; ExportAPIKey writes this outer document back out.
                APIKeyValue = hTXml.Value;
                // Runs last, after the properties a schema-table definition may rely on are set.
                LoadMyVendorDef(text);
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "Refresh()", 301120);
                return false;
            }
        }

        public bool IsValidHL7SegmentName(string segmentName)
        {
            return oVB.IsValidHL7SegmentName(segmentName);
        }

        /// <summary>
        /// Splits a display name of the form (version) name. With VB-style one-based Mid and InStr,
        /// "(2.5) Acme" gives version 2.5 and name Acme. Input of four characters or fewer, an
        /// empty version, an empty name or an exception gives name Error Parsing and version 0.0.0.
        /// VendorDisplayName always keeps the full input.
        /// </summary>
        private void ParseVendorName(string sVendor)
        {
            try
            {
                if (sVendor.Length > 4)
                {
                    // Takes the text up to and including the first closing parenthesis; the
                    // remainder after it becomes the name.
                    string text = oVB.Mid(sVendor, 1, oVB.InStr(sVendor, ")", false));
                    string str = oVB.Mid(sVendor, text.Length + 1).Trim();
                    text = oVB.Replace(text, "(", "");
                    text = oVB.Replace(text, ")", "");
                    text = text.Trim();
                    str = str.Trim();
                    if (text.Length > 0)
                    {
                        if (str.Length <= 0)
                        {
                            VendorDisplayName = sVendor;
                            HL7VendorName = "Error Parsing";
                            HL7VendorVersion = "0.0.0";
                        }
                        else
                        {
                            VendorDisplayName = sVendor;
                            HL7VendorName = str;
                            HL7VendorVersion = text;
                        }
                    }
                    else
                    {
                        VendorDisplayName = sVendor;
                        HL7VendorName = "Error Parsing";
                        HL7VendorVersion = "0.0.0";
                    }
                }
                else
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                }
            }
            catch
            {
                VendorDisplayName = sVendor;
                HL7VendorName = "Error Parsing";
                HL7VendorVersion = "0.0.0";
            }
        }

        /// <summary>
        /// Builds a multi-line text summary of the key. A non-runnable key still gets a report but
        /// skips the connection test. Any exception appends its message and returns the text
        /// gathered so far.
        /// </summary>
        public string Report()
        {
            StringBuilder stringBuilder = new StringBuilder("");
            try
            {
                stringBuilder.AppendLine("--------UltraPort SQL Schema API--------");
                switch (APIPlatform)
                {
                    case SQLAPIKeyPlatform.SAP_MicrosoftSQLServer:
                        stringBuilder.AppendLine("Platform: Microsoft SQL Server");
                        break;

                    case SQLAPIKeyPlatform.SAP_MySQLServerODBC:
                        stringBuilder.AppendLine("Platform: MySQL (ODBC Connection)");
                        break;

                    case SQLAPIKeyPlatform.SAP_MySQLServerNative:
                        stringBuilder.AppendLine("Platform: MySQL (Native Connection)");
                        break;

                    case SQLAPIKeyPlatform.SAP_MSSQLServerODBC:
                        stringBuilder.AppendLine("Platform: Microsoft SQL Server (ODBC Connection)");
                        break;

                    default:
                        stringBuilder.AppendLine("Platform: Unknown");
                        break;
                }
                // Reading IsRunnable clears LastException and, on failure, records the reason, so
                // LastError in the else branch prints why the key is not runnable.
                if (IsRunnable)
                {
                    stringBuilder.AppendLine("IsRunnable: " + oVB.YesNo(IsRunnable));
                    SqlServerConnector sqlServerConnector = NewSchemaConnector();
                    if (sqlServerConnector.VerifyConnection())
                    {
                        stringBuilder.AppendLine("Database Connection: Verified");
                    }
                    else
                    {
                        stringBuilder.AppendLine("Database Connection: Failed - " + sqlServerConnector.LastError);
                    }
                    // Closed whether or not verification succeeded.
                    sqlServerConnector.CloseConnection();
                }
                else
                {
                    stringBuilder.AppendLine("IsRunnable: NO! Some report data may be unavailable.");
                    stringBuilder.AppendLine("Last Error: " + LastError);
                }
                stringBuilder.AppendLine("Key Expires: " + ExpiresOn.ToLongDateString());
                stringBuilder.AppendLine("Running in MS Windows: " + oVB.YesNo(Utils.InMSWindows));
                if (AutoTrain)
                {
                    stringBuilder.AppendLine("API Is Allowed to AutoTrain Schema Tables: " + oVB.YesNo(AutoTrain));
                }
                else
                {
                    stringBuilder.AppendLine("API Is Allowed to Alter Schema Tables: " + oVB.YesNo(AllowAPIToAlterSchema));
                }
                stringBuilder.AppendLine("Application Folder: " + Utils.ApplicationPath);
                stringBuilder.AppendLine("Schema Engine Version: " + SchemaEngineVersion);
                stringBuilder.AppendLine("Schema Profile Name: " + ProfileName);
                stringBuilder.AppendLine("Schema Prefix: " + SchemaPrefix);
                stringBuilder.AppendLine("Server: ODBC");
                stringBuilder.AppendLine("System DSN: " + DSN);
                // Reading VendorDefinition here may rebuild it from the schema tables; a null
                // definition throws and lands in the catch below.
                stringBuilder.AppendLine("Vendor Definition Name: " + VendorDefinition.VendorName);
                stringBuilder.AppendLine("Vendor Definition Version: " + VendorDefinition.VendorVersion);
                stringBuilder.AppendLine("");
                stringBuilder.AppendLine("----Importing Messages----");
                stringBuilder.AppendLine("Check for Duplicate Messages: " + oVB.YesNo(CheckForDuplicateMessages));
                stringBuilder.AppendLine("Store Segment Data in Message Manifest Table: " + oVB.YesNo(StoreSegmentDataInManifest));
                switch (DataTruncationWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        stringBuilder.AppendLine("On Truncation Errors: Do Nothing (Ignore and Truncate Data)");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        stringBuilder.AppendLine("On Truncation Errors: Place raw field data in the C0 column.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        stringBuilder.AppendLine("On Truncation Errors: Truncate Data and log to the MessageErrors table.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        stringBuilder.AppendLine("On Truncation Errors: Treat as FATAL.");
                        break;
                }
                switch (UnknownComponentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        stringBuilder.AppendLine("Unknown Component Detected: Do Nothing (Ignore and Move On)");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        stringBuilder.AppendLine("Unknown Component Detected: Place raw field data in the C0 column.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        stringBuilder.AppendLine("Unknown Component Detected: Log to the MessageErrors table and move on.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        stringBuilder.AppendLine("Unknown Component Detected: Treat as FATAL.");
                        break;
                }
                // The field and segment switches have no enSQLUseColumnC0 case, so that level, or
                // any unlisted value, adds no line.
                switch (UnknownFieldWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        stringBuilder.AppendLine("Unknown Field Detected: Do Nothing (Ignore and Move On)");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        stringBuilder.AppendLine("Unknown Field Detected: Log to the MessageErrors table and move on.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        stringBuilder.AppendLine("Unknown Field Detected: Treat as FATAL.");
                        break;
                }
                switch (UnknownSegmentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        stringBuilder.AppendLine("Unknown Segment Detected: Do Nothing (Ignore and Move On)");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        stringBuilder.AppendLine("Unknown Segment Detected: Log to the MessageErrors table and move on.");
                        break;

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        stringBuilder.AppendLine("Unknown Segment Detected: Treat as FATAL.");
                        break;
                }
                stringBuilder.AppendLine("----Default Message Encoder----");
                // The default encoder's own report is appended last.
                HL7MessageEncoder hL7MessageEncoder = NewEncoder();
                stringBuilder.Append(hL7MessageEncoder.Report());
                return stringBuilder.ToString();
            }
            catch (Exception ex)
            {
                // Keeps the partial report and adds the exception message instead of throwing.
                stringBuilder.AppendLine("System Exception: " + ex.Message);
                return stringBuilder.ToString();
            }
        }

        #endregion Bolted On Modularity

        #endregion
    }
}
