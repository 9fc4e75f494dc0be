/*
 * Loads and checks a licence-style API key for an HL7-to-MySQL import library, and hands out the
 * objects that work under that key. Refresh reads the key from an XML string or a file. It
 * decrypts an inner XML block using a value built from the key's ID and creation date, then fills
 * the connection, schema and warning settings from that block. IsRunnable gates most factory
 * methods, and these return null when the key cannot be used. Most failures are recorded in
 * LastException, and the method returns false or null instead of throwing. The vendor definition
 * is cached in a private field: Refresh discards it, and LoadMyVendorDef or the VendorDefinition
 * getter rebuilds it.
 */
using System;
using System.Xml;
using System.Data;
using System.Text;
using System.IO;

namespace UltraPortMySQLObjects
{
    /// <summary>
    /// Holds every setting decoded from one key. Each object created by the factory methods below
    /// receives this instance.
    /// </summary>
    public class SQLSchemaAPIKey
    {
        #region "Public Properties And Functions"
        /// <summary>
        /// Cached vendor definition. Refresh sets it to null first. LoadMyVendorDef or the
        /// VendorDefinition getter sets it again, and the getter rebuilds it whenever it is null or
        /// not loaded.
        /// </summary>
        private HL7DefinitionData _VendorDefinition = null;

        /// <summary>
        /// IsRunnable calls this on every read, so any error recorded earlier is lost once
        /// IsRunnable has been checked.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// True while LastException holds an exception. The setter does nothing, so the flag can
        /// only change through LastException.
        /// </summary>
        public bool IsError
        {
            get {return LastException.HasException(); }
            private set { ;}
        }

        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }

        /// <summary>
        /// Lower bound of the IsRunnable window. Refresh sets it one day before CreatedOn, so a key
        /// counts as runnable from 24 hours before its CREATED time. Until a key is parsed, it is
        /// one year before construction.
        /// </summary>
        private DateTime CheckCreatedOnDateStart { get; set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// Refresh sets this to CreatedOn plus 65 days.
        /// </summary>
        private DateTime CheckCreatedOnDateEnd { get;  set; } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// Read from ALLOWAPITOALTERSCHEMA. Refresh forces it to true when AutoTrain is set.
        /// </summary>
        public bool AllowAPIToAlterSchema { get; private set; }

        public string APIKeyID { get; private set; } = "";

        /// <summary>
        /// Default MySQL port. Refresh replaces it with MYSQLPORTNUMBER, which also defaults to
        /// 3306 when the attribute is absent.
        /// </summary>
        public int PortNumber { get; internal set; } = 3306;

        /// <summary>
        /// Holds the outer key XML text, not the decrypted block. Refresh blanks it first and
        /// assigns it only near the end, so an empty value marks a failed or unfinished parse.
        /// IsRunnable and ExportAPIKey both depend on it.
        /// </summary>
        public string APIKeyValue { get; private set; } = "";

        public string APIProfileID { get; private set; }

        public bool SpecifyPortNumber { get; internal set;}

        public bool RequireSSL { get; internal set; }

        /// <summary>
        /// Not set by Refresh. It is copied into each connector built by NewSchemaConnector and
        /// SecondChanceRefresh.
        /// </summary>
        public int CommandTimeout { get; set; } = 60;

        /// <summary>
        /// The number of seconds for the ADO.Net driver to wait before issuing a connection timeout value
        /// Use 60 for 60 seconds
        /// </summary>
        public int ConnectionTimeout { get; internal set; } = 30;

        /// <summary>
        /// Parsed from the CREATED attribute. ExpiresOn and the IsRunnable start window are derived
        /// from it.
        /// </summary>
        public DateTime CreatedOn { get; private set; } = SQLAPIGlobals.UndefinedDateValue;

        public bool CheckForDuplicateMessages { get; set; } = true;

        public string DatabaseName { get; internal set; } = "";

        /// <summary>
        /// Alias for DatabaseName.
        /// </summary>
        public string Catalog { get { return DatabaseName; } }

        /// <summary>
        /// DataTable Column Data Truncation Exceptions
        /// 0 = Log to System log; and Truncate
        /// 1 = Use C0 columns to store the Data; no truncation
        /// 2 = Add to the DB_MessageErrors Table and Truncate;
        /// 3 = THROW Exception and don't save the message
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL DataTruncationWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// Clamps the value to the range 0 to 15 before storing it on UsefulStrings rather than on
        /// this instance. For example, setting 20 stores 15 and setting -3 stores 0.
        /// </summary>
        public int TruncatedColumnPaddingSize
        {
            get { return UsefulStrings.TruncatedColumnPaddingSize; }
            set
            {
                if (value < 0) 
                {
                    UsefulStrings.TruncatedColumnPaddingSize = 0;
                    return;
                }

                 if (value > 15)
                {
                    UsefulStrings.TruncatedColumnPaddingSize = 15;
                    return;
                }

                UsefulStrings.TruncatedColumnPaddingSize = value;
            }
        }

        /// <summary>
        /// Always 60 days after CreatedOn. For example, a key created on 1 March at 09:00 expires
        /// on 30 April at 09:00.
        /// </summary>
        public DateTime ExpiresOn
        {
            get { return this.CreatedOn.AddDays(60); }
        }

        /// <summary>
        /// Returns true only when all of these hold: the key value is non-empty, the current time
        /// is strictly after CheckCreatedOnDateStart and strictly before ExpiresOn, and SchemaType
        /// is 1. Otherwise it tests the likely reasons in order and records the message of the
        /// first one that matches. The final "Unhandled" message covers combinations none of those
        /// checks catch.
        /// </summary>
        public bool IsRunnable
        {
            get
            {
                // Because this clears LastException, a specific error recorded by Refresh is
                // replaced by the message set below whenever IsRunnable is read afterwards.
                ClearErrors();
                // Worked window: a key with CREATED 10 May 12:00 is runnable from after 9 May
                // 12:00 until before 9 July 12:00.
                if (this.APIKeyValue.Length > 0 && DateTime.Now > this.CheckCreatedOnDateStart && DateTime.Now < this.ExpiresOn && SchemaType == 1) { return true; }

                StringBuilder msg = new StringBuilder("");

                // A future CreatedOn produces this message even when later checks would also fail.
                // The order of the checks decides which message the caller sees.
                if (this.CreatedOn > DateTime.Now)
                {
                    msg.Clear();
                    msg.Append("This key will not be available until ");
                    msg.Append(this.CreatedOn.ToLongDateString());
                    msg.Append(" at " + this.CreatedOn.ToLongTimeString());
                    LastException.SetException(msg.ToString(), "IsRunnable~");
                    return false;
                }

                if (this.APIKeyValue.Length == 0) { LastException.SetException("Invalid API Key", "IsRunnable~"); return false; }

                if (this.ExpiresOn < DateTime.Now) 
                {
                    LastException.SetException("This API Key expired on " + this.ExpiresOn.ToLongDateString(), "IsRunnable~");
                    return false; 
                }

                // Refresh already rejects other schema types. This check catches an instance whose
                // SchemaType was never set to 1.
                if (this.SchemaType != 1)
                {
                    LastException.SetException("This API is for the MySQL Native Connection only. Invalid Schema Type.", "IsRunnable~", 44200);
                    return false;
                }

                LastException.SetException("Unhandled 'IsRunnable' Error", "IsRunnable~");
                return false;
            }
        }

        public string HL7VendorName { get; private set; }

        public string HL7VendorVersion { get; private set; }

        public string ProfileName { get; private set; }

        /// <summary>
        /// Read from SCHEMATYPE with a default of -1. APIPlatform maps it to a platform.
        /// </summary>
        public int SchemaType { get; private set; }

        /// <summary>
        /// Maps 0, 1 and 2 to SQL Server, native MySQL and ODBC MySQL. Any other value, including
        /// the -1 default, gives SAP_Unknown.
        /// </summary>
        public SQLAPIKeyPlatform APIPlatform
        {
            get
            {
                if (this.SchemaType == 0) { return SQLAPIKeyPlatform.SAP_MicrosoftSQLServer; }
                if (this.SchemaType == 1) { return SQLAPIKeyPlatform.SAP_MySQLServerNative; }
                if (this.SchemaType == 2) { return SQLAPIKeyPlatform.SAP_MySQLServerODBC; }
                return SQLAPIKeyPlatform.SAP_Unknown;
            }
        }

        /// <summary>
        /// The active vendorID code from the SchemaMaster table. Not to be confused with APIKeyID.
        /// </summary>
        public string SchemaVendorID { get; private set; }

        /// <summary>
        /// Read from SCHEMAPREFIX. It is joined with an underscore to every schema table name, so
        /// prefix "hl7" gives hl7_SchemaMaster.
        /// </summary>
        public string SchemaPrefix { get; private set; }

        public string ServerName { get; internal set; } = "";

        public string SQLUserID { get; internal set; } = "";

        /// <summary>
        /// Blank for trusted connections. Otherwise it is the base64-decoded DB_PASSWORD attribute.
        /// </summary>
        public string SQLPassword { get; internal set; } = "";

        public string VendorDisplayName { get; private set; }

        public bool UseTrustedConnection { get; internal set; }

        public bool UseAzureConnection { get; internal set; }

        public bool UseDynamicCommandTimeOut { get; set; } = true;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownSegmentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownFieldWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownComponentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// The error slot that the methods here write to and that ClearErrors empties. LastError
        /// and IsError read from it.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        public string InstanceID { get; private set; } = "";

        public string SchemaEngineVersion { get; private set; } = "1.0.0.0";

        /// <summary>
        /// Read from STORESEGMENTDATA with a default of false.
        /// </summary>
        public bool StoreSegmentDataInManifest { get; private set; }

        /// <summary>
        /// Read from AUTOTRAIN with a default of true. When true, Refresh forces all four warning
        /// levels to fatal.
        /// </summary>
        public bool AutoTrain { get; private set; }

        /// <summary>
        /// Read from FORCEMYISAM with a default of true.
        /// </summary>
        public bool ForceISAMStorage { get; private set; }

        // Build table names
        internal string SchemaMasterTableName { get; private set; } = "";
        /// <summary>
        /// These names stay empty until a Refresh reaches the table-name step near its end.
        /// </summary>
        internal string MessageManifestTableName { get; private set; } = "";
        internal string HL7DataTableName { get; private set; } = "";
        internal string MessageErrorsTableName { get; private set; } = "";
        internal string MessageACKSTableName { get; private set; } = "";

        /// <summary>
        /// True only for enSQLUseColumnC0. Any other level, including values cast from unexpected
        /// integers, gives false.
        /// </summary>
        internal bool UseC0ColumnsForTruncation()
        {
            if (this.DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0) { return true; }
            return false;
        }

        /// <summary>
        /// True only for enSQLAddToWarningTable.
        /// </summary>
        internal bool LogTruncationToErrors()
        {
            if (this.DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable) { return true; }
            return false;
        }

        #endregion

        #region "Constructors"
        /// <summary>
        /// Shared helper for string conversion, decryption and parsing. It is also handed to Utils
        /// and to every NewUtilities result.
        /// </summary>
        internal VBFunctions oVB = new VBFunctions();
        /// <summary>
        /// Utils is built before Refresh so that it exists even if the key fails. The retry runs
        /// only when Refresh got past its SchemaType check but the key is still not runnable, for
        /// example when it has expired.
        /// </summary>
        public SQLSchemaAPIKey(string APIKeyOrFile)
        {
            this.Utils = new HTUtilities(oVB);
            Refresh(APIKeyOrFile);
            if (!this.IsRunnable && this.SchemaType == 1) { SecondChanceRefresh(); }
        }

        /// <summary>
        /// Uses the connection settings the first Refresh left behind to read APIKey from the first
        /// row of the prefix's SchemaMaster table, then refreshes with that key. Any exception is
        /// swallowed, so the instance keeps whatever state the first Refresh produced.
        /// </summary>
        private void SecondChanceRefresh()
        {
            try
            {
                // Server, database and prefix must all have been parsed, or there is nothing to
                // connect to.
                if (this.ServerName.Length == 0) { return; }
                if (this.DatabaseName.Length == 0) { return; }
                if (this.SchemaPrefix.Length == 0) { return; }

                // Uses the parameterless constructor instead of NewSchemaConnector, because that
                // factory returns null while IsRunnable is false.
                SqlServerConnector dbApi = new SqlServerConnector();
                dbApi.CommandTimeout = this.CommandTimeout;
                dbApi.ServerName = this.ServerName;
                dbApi.DatabaseName = this.DatabaseName;
                dbApi.PortNumber = this.PortNumber;
                dbApi.SpecifyPortNumber = this.SpecifyPortNumber;
                dbApi.RequireSSL = this.RequireSSL;
                dbApi.UseDynamicCommandTimeOut = this.UseDynamicCommandTimeOut;
                dbApi.UseTrustedConnection = this.UseTrustedConnection;
                dbApi.SQLPassword = this.SQLPassword;
                dbApi.SQLUserID = this.SQLUserID;
                dbApi.ConnectionTimeout = this.ConnectionTimeout;

                string sSQL = "Select * From " + SchemaPrefix + "_SchemaMaster;";
                DataTable dtSchema = dbApi.OpenSQLDataTable(sSQL, SchemaPrefix + "_SchemaMaster", false);
                // Only the first row is read. An empty APIKey value leaves the current key as it
                // was.
                if (dtSchema.Rows.Count > 0)
                {
                    DataView dv = dtSchema.DefaultView;
                    string key = oVB.StringFromDB(dv[0]["APIKey"]);
                    if (key.Length > 0) { Refresh(key); }
                }
            }
            catch
            {
            }
        }


        #endregion

        #region "SQLSchemaAPIKey Class Factory Functions" 
        // Custom class factory methods

        public HTUtilities Utils { get; private set; }

        /// <summary>
        /// The new utilities object shares this key's oVB helper rather than getting its own.
        /// </summary>
        public HTUtilities NewUtilities()
        {
            return new HTUtilities(this.oVB);
        }

        public HL7DateConverter HL7Date()
        {
            return new HL7DateConverter(this);
        }

        public HL7DateConverter HL7Date(DateTime dateValue)
        {
            return new HL7DateConverter(this, dateValue);
        }

        /// <summary>
        /// The result of ConvertHL7DateString is not checked. The caller inspects the returned
        /// converter to see whether the string parsed.
        /// </summary>
        public HL7DateConverter HL7Date(string dateString)
        {
            HL7DateConverter rv = new HL7DateConverter(this);
            rv.ConvertHL7DateString(dateString);
            return rv;
        }

        /// <summary>
        /// Passes NewEncoder's result, which is the vendor definition's encoder when one is loaded.
        /// </summary>
        public HL7FileAnalyzer NewFileAnalyzer()
        {
            // NOTE: Use the message encoder from the vendor def
            if (!this.IsRunnable) { return null; }
            return new HL7FileAnalyzer(this, this.NewEncoder());
        }

        public HL7FileAnalyzer NewFileAnalyzer(HL7MessageEncoder PreferredEncoder)
        {
            if (!this.IsRunnable) { return null; }
            return new HL7FileAnalyzer(this, PreferredEncoder);
        }

        public HTSQLHL7Message NewHL7Message()
        {
            if (!this.IsRunnable) { return null; }
            return new HTSQLHL7Message(this, this.NewEncoder());
        }

        public HTSQLHL7Message NewHL7Message(HL7MessageEncoder preferredEncoder)
        {
            if (!this.IsRunnable) { return null; }
            // A null encoder falls back to NewEncoder, the same as the parameterless overload.
            if (preferredEncoder == null) { return new HTSQLHL7Message(this, this.NewEncoder()); }
            return new HTSQLHL7Message(this, preferredEncoder);
        }

        public HTSQLHL7Message NewHL7Message(string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder = null)
        {
            if (!this.IsRunnable) { return null; }
            
            HTSQLHL7Message rv;
            if (preferredEncoder == null) { rv = new HTSQLHL7Message(this, this.NewEncoder()); }
            else { rv = new HTSQLHL7Message(this, preferredEncoder); }


            // A null or empty message string returns an empty message object, not null.
            if (!string.IsNullOrEmpty(fullyFormedHL7Message)) 
            {
                rv.LoadHL7MessageString(fullyFormedHL7Message);
            }

            return rv;
        }

        /// <summary>
        /// Called at the end of Refresh with the outer XML of a CYMETIA_VENDOR first child, or an
        /// empty string when there is none. An embedded definition that opens is pinned with
        /// AllowVendorRefresh set to false. Otherwise the getter builds one from the schema tables.
        /// </summary>
        private void LoadMyVendorDef(string vendorXML)
        {
            if (vendorXML.Length > 0)
            {
                this._VendorDefinition = new HL7DefinitionData(this, false);
                // If OpenVendorReal fails, the field holds an unloaded object, and the getter
                // below replaces it.
                if (this._VendorDefinition.OpenVendorReal(vendorXML))
                {
                    this._VendorDefinition.AllowVendorRefresh = false;
                    return;
                }
            }


            // The discard assignment forces the getter to build the definition now. ClearErrors
            // afterward stops a failure there from leaving an error behind a Refresh that returns
            // true.
            _ = this.VendorDefinition;
            this.ClearErrors();
        }

        /// <summary>
        /// Returns the cached definition when it is loaded. Otherwise it builds a new one from the
        /// schema tables and returns it even if it did not load, so callers must check IsLoaded. An
        /// unloaded result is rebuilt on the next read. On an exception it records code 45200 and
        /// returns null.
        /// </summary>
        public HL7DefinitionData VendorDefinition
        {
            get
            {
                try
                {
                    if (this._VendorDefinition != null && this._VendorDefinition.IsLoaded) { return this._VendorDefinition; }

                    this._VendorDefinition = new HL7DefinitionData(this, true);
                    this._VendorDefinition.AllowVendorRefresh = false;
                    return this._VendorDefinition;
                }
                catch (Exception ex)
                {
                    this.LastException.SetException(ex.Message, "LoadVendorDefinition()", 45200);
                    _VendorDefinition = null;
                    return this._VendorDefinition;
                }
            }
        }

        public HL7DefinitionData NewDefinitionDataClass(bool loadFromSchemaTables = true)
        {
            // loadFromSchemaTables is so we don't have to go time after time to the database after the DynamicPLUS
            // class factory is called
            if (!this.IsRunnable) { return null; };
            // Passing false skips the schema-table load, so the caller gets an empty definition to
            // fill.
            return new HL7DefinitionData(this, loadFromSchemaTables);
        }

        public HL7DefinitionData NewDefinitionDataClass(string xmlStringOrFileName)
        {
            if (!this.IsRunnable) { return null; }
            return new HL7DefinitionData(this, xmlStringOrFileName);
        }

        public HL7StringAnalyzer NewHL7StringAnalyzer(HL7MessageEncoder preferredEncoder = null)
        {
            if (!this.IsRunnable) { return null; }
            if (preferredEncoder == null) { return new HL7StringAnalyzer(this, "", this.NewEncoder()); }
            return new HL7StringAnalyzer(this, "", preferredEncoder);
        }

        public HL7StringAnalyzer NewHL7StringAnalyzer(string hl7String, HL7MessageEncoder preferredEncoder = null)
        {
            if (!this.IsRunnable) { return null; }
            if (preferredEncoder == null) { return new HL7StringAnalyzer(this, hl7String, this.NewEncoder()); }
            return new HL7StringAnalyzer(this, hl7String, preferredEncoder);
        }

        /// <summary>
        /// Not gated by IsRunnable. Reading VendorDefinition here may build a definition from the
        /// schema tables.
        /// </summary>
        public HL7MessageEncoder NewEncoder()
        {
            if (this.VendorDefinition.IsLoaded) { return this.VendorDefinition.VendorMessageEncoder; }
            return new HL7MessageEncoder(this);
        }

        /// <summary>
        /// Returns null when the key is not runnable, or records code 41001 on an exception.
        /// Otherwise it copies every connection setting, including credentials and timeouts, into a
        /// connector that also receives this instance.
        /// </summary>
        public SqlServerConnector NewSchemaConnector()
        {
            try
            {
                if (!this.IsRunnable) { return null; }
                SqlServerConnector rv = new SqlServerConnector(this);
                rv.CommandTimeout = this.CommandTimeout;
                rv.ServerName = this.ServerName;
                rv.DatabaseName = this.DatabaseName;
                rv.PortNumber = this.PortNumber;
                rv.SpecifyPortNumber = this.SpecifyPortNumber;
                rv.RequireSSL = this.RequireSSL;
                rv.UseDynamicCommandTimeOut = this.UseDynamicCommandTimeOut;
                rv.UseTrustedConnection = this.UseTrustedConnection;
                rv.SQLPassword = this.SQLPassword;
                rv.SQLUserID = this.SQLUserID;
                rv.ConnectionTimeout = this.ConnectionTimeout;
                return rv;
            }
            catch (Exception ex)
            {
                this.LastException.SetException(ex.Message, "SchemaConnector()", 41001);
                return null;
            }
        }

        public UPSInfo NewSQLSchemaInfo()
        {
            if (!this.IsRunnable) { return null; }
            return new UPSInfo(this);
        }

        public DBSchema NewSchemaNavigator()
        {
            if (!this.IsRunnable) { return null; }
            return new DBSchema(this);
        }

        /// <summary>
        /// The same encoder fallback as the public factories, but internal, so only code in this
        /// assembly creates importers.
        /// </summary>
        internal SQLHL7Importer NewHL7Importer(HL7MessageEncoder preferredEncoder = null)
        {
            if (!this.IsRunnable) { return null; }
            SQLHL7Importer rv;
            if (preferredEncoder == null) { rv = new SQLHL7Importer(this, this.NewEncoder()); }
            else { rv = new SQLHL7Importer(this, preferredEncoder); }
            return rv;
        }

        #endregion

        #region "Private Local Functions"

        internal string DBString(object oDataColumnValue)
        {
            return oVB.StringFromDB(oDataColumnValue);
        }

        /// <summary>
        /// Replaces the current key with the one stored in the prefix's SchemaMaster table. The
        /// current key must be runnable, and the table must return exactly one row. The stored key
        /// is first validated in a separate instance, so an unusable stored key leaves this
        /// instance's settings untouched.
        /// </summary>
        public bool UpdateAPIKey()
        {
            SqlServerConnector oDB = null;
            try
            {
                if (!this.IsRunnable) { return false; }

                oDB = new SqlServerConnector(this);
                string sSQL = "Select APIKey From " + this.SchemaPrefix + "_SchemaMaster";
                // On a connection failure, the connector's exception is copied here before
                // returning.
                if (!oDB.OpenConnection())
                {
                    LastException.SetException(oDB.LastException.Copy());
                    oDB.CloseConnection();
                    return false;
                }
                DataSet ds = oDB.OpenSQLQuery(sSQL, "SCHAMEMASTER", false);
                // With no table returned, the connector's error is copied. If that left no error,
                // a generic message with code 520098 is recorded instead.
                if (ds.Tables.Count == 0)
                {
                    LastException.SetException(oDB.LastException.Copy());
                    if (!this.IsError)
                    {
                        LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520098);
                    }
                    oDB.CloseConnection();
                    return false;
                }

                DataTable dt = ds.Tables[0];

                int iCount = dt.Rows.Count;
                // Zero rows gives code 520091, and more than one row gives 520041. Only exactly
                // one row continues.
                if (iCount != 1)
                {
                    if (iCount < 1)
                    {
                         this.LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520091);
                         oDB.CloseConnection();
                         return false;
                    }

                    if (iCount > 1) 
                    {
                        this.LastException.SetException("Unexpected data returned for the API Key", "UpdateAPIKey()", 520041);
                        oDB.CloseConnection();
                        return false;
                    }

                }

                DataView dv = dt.DefaultView;
                string sAPIKey = this.oVB.StringFromDB(dv[0]["APIKey"]);

                // A throwaway instance. Its constructor runs Refresh and possibly
                // SecondChanceRefresh against the database, so the stored key is accepted only if
                // it is runnable on its own.
                SQLSchemaAPIKey api = new SQLSchemaAPIKey(sAPIKey);
                oDB.CloseConnection();
                if (!api.IsRunnable)
                {
                    this.LastException.SetException("APIKey Value is not runnable!", "UpdateAPIKey()", 51331);
                    return false;
                }

                // Parses the same key text again on this instance. The result of that Refresh is
                // the method's result.
                return this.Refresh(sAPIKey);
            }
            catch (Exception ex)
            {
                if (oDB != null) { oDB.CloseConnection();  }
                LastException.SetException(ex.Message, "UpdateAPIKey()", 60098);
                return false;
            }
        }

        /// <summary>
        /// Writes the outer key XML held in APIKeyValue to fileName. The key must be runnable, and
        /// an existing file is refused when overWrite is false. A missing name and an existing file
        /// both report code 294875.
        /// </summary>
        public bool ExportAPIKey(string fileName, bool overWrite = true)
        {
            try
            {
                if (!this.IsRunnable) { return false; }

                if (string.IsNullOrEmpty(fileName))
                {
                    LastException.SetException("Missing File Name", "ExportAPIKey()", 294875);
                    return false;
                }

                if (!overWrite && File.Exists(fileName))
                {
                    LastException.SetException("File already exists [" + fileName + "]", "ExportAPIKey()", 294875);
                    return false;
                }

                HTXml myApiFile = new HTXml();
                // Re-parses the stored text so HTXml can save it. Refresh can later read the saved
                // file through its file-path branch.
                if (!myApiFile.OpenFromString(this.APIKeyValue))
                {
                    LastException.SetException(myApiFile.LastException);
                    return false;
                }

                return myApiFile.Save(fileName, overWrite);
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "ExportAPIKey()", 177401);
                return false;
            }

        }

        /// <summary>
        /// Returns true only when every step succeeds. On a failure it returns false with a message
        /// and code, and APIKeyValue stays empty, so IsRunnable is false. Fields set before the
        /// failing step keep their new values. A malformed number or boolean attribute throws from
        /// int.Parse or bool.Parse and ends in the catch with code 301120.
        /// </summary>
        public bool Refresh(string APIKeyOrFile)
        {
            this.ClearErrors();

            try
            {
                HTXml myApiFile = new HTXml();
                HTXml secXML = new HTXml();

                // Blanked first so that any early return leaves the instance not runnable.
                this.APIKeyValue = "";

                // Drops the previous vendor definition so it cannot outlive the key it was loaded
                // for.
                if (this._VendorDefinition != null)
                {
                    this._VendorDefinition.Clear();
                    this._VendorDefinition = null;
                }

                System.Xml.XmlElement nodAPIKey;
                string sKey;
                string sCreateDate, sEncKey;
                DateTime dtCreated;

                // Placeholder until CREATED is parsed. It puts ExpiresOn 120 days in the past.
                this.CreatedOn = DateTime.Now.AddDays(-180);


                // An empty string is rejected here. A null argument throws at Length and ends in
                // the catch below.
                if (APIKeyOrFile.Length == 0)
                {
                    this.LastException.SetException("Invalid parameter [APIKeyOrFile]", "Refresh()");
                    return false;
                }

                // NOTE: Test if this is an XML string or a file name reference
                if (APIKeyOrFile.IndexOf("<SQLAPI") == 0)
                {
                    // This branch runs only when the argument begins exactly with "<SQLAPI".
                    // Leading whitespace or an XML declaration sends the text to the file branch
                    // instead.
                    if (!myApiFile.OpenFromString(APIKeyOrFile))
                    {
                        this.LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33111);
                        return false;
                    }
                }
                else
                {
                    // Anything else is treated as a file path. A bad file reports code 33122,
                    // while a bad XML string reports 33111.
                    if (!myApiFile.OpenFromFile(APIKeyOrFile))
                    {
                        this.LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33122);
                        return false;
                    }
                }
                
                if (!myApiFile.IsLoaded)
                {
                    this.LastException.SetException("Unhandled Refresh Error myKeyXML not loaded.", "Refresh()", 33122);
                    return false;
                }

                nodAPIKey = myApiFile.GetRootElement();

                string sVendor = "";
                // Only the first child node is checked. A CYMETIA_VENDOR element in any other
                // position is ignored, and the vendor definition then comes from the schema
                // tables.
                if (nodAPIKey.HasChildNodes == true)
                {
                    var myLoopNode = nodAPIKey.ChildNodes[0];
                    if (myLoopNode.Name == "CYMETIA_VENDOR") { sVendor = myLoopNode.OuterXml; }
                }

                string noKnownValueReturned;

                myApiFile.ClearErrors();
                // KEY holds the encrypted inner block that carries the actual settings.
                sKey = myApiFile.GetAttribute(nodAPIKey, "KEY", "");
                if (myApiFile.LastException.HasException())
                {
                    this.LastException.SetException("XML Error" + myApiFile.LastError(), "Refresh()", 33114);
                    return false;
                }

                myApiFile.ClearErrors();
                // The default "NNN" cannot parse as a date, so a missing CREATED attribute fails
                // at the TryParse below with code 33104.
                sCreateDate = myApiFile.GetAttribute(nodAPIKey, "CREATED", "NNN");
                if (myApiFile.LastException.HasException())
                {
                    this.LastException.SetException("XML Error Parsing date value " + myApiFile.LastError(), "Refresh()", 33114);
                    return false;
                }

                // TryParse and Parse use the current culture, so the CREATED text must be readable
                // under the culture the process runs in.
                if (!DateTime.TryParse(sCreateDate, out dtCreated))
                {
                    this.LastException.SetException("Error Parsing date value: " + sCreateDate, "Refresh()", 33104);
                    return false;
                }
                dtCreated = DateTime.Parse(sCreateDate);

                this.APIKeyID = myApiFile.GetAttribute(nodAPIKey, "ID", "");
                this.InstanceID = myApiFile.GetAttribute(nodAPIKey, "INSTANCE", "");
                // The decryption value is the day, then Make10Chars of the upper-cased ID, then
                // the month, with no leading zeros. For example, CREATED on 7 March with ID "ab12"
                // gives "7" + Make10Chars("AB12") + "3".
                noKnownValueReturned = dtCreated.Day.ToString() + oVB.Make10Chars(this.APIKeyID.ToUpper()) + dtCreated.Month.ToString();
                sEncKey = oVB.SQLAPI_Decrypt(sKey, noKnownValueReturned);
                // A wrong ID, date or KEY yields text that is not XML, which is reported as code
                // 33102.
                if (!secXML.OpenFromString(sEncKey))
                {
                    this.LastException.SetException("Invalid API Key Value", "Refresh()", 33102);
                    return false;
                }

                nodAPIKey = secXML.GetRootElement();
                // The inner INSTANCE must equal the outer one, which ties the encrypted block to
                // this outer file.
                if (secXML.GetAttribute(nodAPIKey, "INSTANCE", "") != this.InstanceID)
                {
                    this.LastException.SetException("Invalid Key XML (Error: 44399)", "Refresh()", 33103);
                    return false;
                }

                // Compared as raw strings, so the same date written in a different format fails
                // with code 33104.
                if (secXML.GetAttribute(nodAPIKey, "APICREATED", "") != sCreateDate)
                {
                    this.LastException.SetException("Invalid Key XML (Error: 44301)", "Refresh()", 33104);
                    return false;
                }

                this.APIProfileID = secXML.GetAttribute(nodAPIKey, "PROFILEID", "");
                this.ProfileName = secXML.GetAttribute(nodAPIKey, "PROFILENAME", "");
                this.SchemaPrefix = secXML.GetAttribute(nodAPIKey, "SCHEMAPREFIX", "");

                // CreatedOn is set only after both consistency checks pass. The IsRunnable window
                // is derived from it.
                this.CreatedOn = DateTime.Parse(sCreateDate);
                this.CheckCreatedOnDateStart = this.CreatedOn.AddDays(-1);
                this.CheckCreatedOnDateEnd = this.CreatedOn.AddDays(65);
                this.ServerName = secXML.GetAttribute(nodAPIKey, "DB_SERVERNAME", "");
                this.DatabaseName = secXML.GetAttribute(nodAPIKey, "DB_DATABASENAME", "");


                this.UseTrustedConnection = bool.Parse(secXML.GetAttribute(nodAPIKey, "DB_TRUSTEDCONNECTION", "true"));
                this.UseAzureConnection = bool.Parse(secXML.GetAttribute(nodAPIKey, "USEALTERNATESQLDRIVER", ""));
                this.StoreSegmentDataInManifest = bool.Parse(secXML.GetAttribute(nodAPIKey, "STORESEGMENTDATA", "False"));
                this.AutoTrain = bool.Parse(secXML.GetAttribute(nodAPIKey, "AUTOTRAIN", "True"));
                this.ForceISAMStorage = bool.Parse(secXML.GetAttribute(nodAPIKey, "FORCEMYISAM", "True"));
                this.SpecifyPortNumber = bool.Parse(secXML.GetAttribute(nodAPIKey, "USEALTERNATEMYSQLPORT", "False"));
                this.RequireSSL = bool.Parse(secXML.GetAttribute(nodAPIKey, "REQUIRESSLFORMYSQL", "False"));
                this.PortNumber = int.Parse(secXML.GetAttribute(nodAPIKey, "MYSQLPORTNUMBER", "3306"));

                // Settings read above stay in place when this check fails.
                this.SchemaType = int.Parse(secXML.GetAttribute(nodAPIKey, "SCHEMATYPE", "-1"));
            if (this.SchemaType != 1)
                {
                    this.LastException.SetException("Invalid API Key. This API is for the MySQL Native connection only", "Refresh()", 86634);
                    return false;
                }
                this.AllowAPIToAlterSchema = bool.Parse(secXML.GetAttribute(nodAPIKey, "ALLOWAPITOALTERSCHEMA", "false"));
                this.SchemaVendorID = secXML.GetAttribute(nodAPIKey, "SCHEMAVENDORID", "");
                // The default "(000) Unknown" is used when VENDORDISPLAYNAME is absent.
                ParseVendorName(secXML.GetAttribute(nodAPIKey, "VENDORDISPLAYNAME", "(000) Unknown"));

                this.ConnectionTimeout = int.Parse(secXML.GetAttribute(nodAPIKey, "DB_CONNECTIONTIMEOUT", "30"));


                // With AutoTrain off, each warning level is an integer attribute cast to the enum,
                // with a default of -1. Report prints no line for a level it has no case for.
                if (!this.AutoTrain)
                {
                    this.DataTruncationWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(secXML.GetAttribute(nodAPIKey, "WARN_DATATRUNCATION", "-1"));
                    this.UnknownSegmentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(secXML.GetAttribute(nodAPIKey, "WARN_UNKNOWNSEGMENT", "-1"));
                    this.UnknownFieldWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(secXML.GetAttribute(nodAPIKey, "WARN_MISSINGFIELDS", "-1"));
                    this.UnknownComponentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(secXML.GetAttribute(nodAPIKey, "WARN_MISSINGCOLUMNS", "-1"));
                }
                else
                {
                    // With AutoTrain on, all four levels become fatal and schema changes are
                    // allowed, overriding the ALLOWAPITOALTERSCHEMA value read above.
                    this.DataTruncationWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    this.UnknownSegmentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    this.UnknownFieldWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    this.UnknownComponentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    this.AllowAPIToAlterSchema = true;
                }
                    this.SchemaEngineVersion = secXML.GetAttribute(nodAPIKey, "SCHEMAENGINEVERSION", "1.0.0.0");

                // A trusted connection blanks the credentials. Otherwise the user ID is read
                // directly, and a non-empty DB_PASSWORD is base64-decoded.
                if (this.UseTrustedConnection) 
                {
                    this.SQLUserID = "";
                    this.SQLPassword = "";
                }
                else
                {
                    this.SQLUserID = secXML.GetAttribute(nodAPIKey, "DB_USERID", "");
                    string asEncoded = secXML.GetAttribute(nodAPIKey, "DB_PASSWORD", "");
                    if (asEncoded.Length == 0) { this.SQLPassword = ""; }
                    else
                    {
                        this.SQLPassword = this.oVB.DecodeBase64(asEncoded);
                    }
                }

                // Build table names
                this.MessageACKSTableName = SchemaPrefix + "_MessageACKS";
                // Each name is the prefix plus a fixed suffix. For example, prefix "hl7" gives
                // hl7_SchemaMaster and hl7_HL7Data.
                this.SchemaMasterTableName = SchemaPrefix + "_SchemaMaster";
                this.MessageManifestTableName = SchemaPrefix + "_MessageManifest";
                this.HL7DataTableName = SchemaPrefix + "_HL7Data";
                this.MessageErrorsTableName = SchemaPrefix + "_MessageErrors";


                // The only assignment of a non-empty key value. Because it comes this late, it
                // marks that every earlier step succeeded.
                this.APIKeyValue = myApiFile.Value;
                // Vendor loading runs after the key is fully set. LoadMyVendorDef clears its own
                // errors, so it does not change the true result.
                this.LoadMyVendorDef(sVendor);

                return true;
            }

            catch (Exception ex2)
            {
                this.LastException.SetException(ex2.Message, "Refresh()", 301120);
                return false;
            }

        }

        public bool IsValidHL7SegmentName(string segmentName)
        {
            return this.oVB.IsValidHL7SegmentName(segmentName);
        }


        /// <summary>
        /// Returns false when the key is not runnable. Otherwise it verifies a connection from
        /// NewSchemaConnector, closes it on success, and copies the connector's exception on
        /// failure.
        /// </summary>
        public bool TestDatabaseConnection()
        {
            try
            {
                if (!this.IsRunnable) { return false; }

                SqlServerConnector dbConn = this.NewSchemaConnector();
                if (dbConn.VerifyConnection())
                {
                    dbConn.CloseConnection();
                    return true;
                }

                this.LastException.SetException(dbConn.LastException);
                return false;
            }
            catch (Exception ex)
            {
                this.LastException.SetException(ex.Message, "TestDatabaseConnection()", 43310);
                return false;
            }
        }


        /// <summary>
        /// Expects text shaped like "(version) name". It splits at the first ")" found by InStr.
        /// The part up to that point, stripped of parentheses and trimmed, becomes
        /// HL7VendorVersion, and the rest, trimmed, becomes HL7VendorName. Every failure path keeps
        /// the full text as VendorDisplayName.
        /// </summary>
        private void ParseVendorName(string sVendor)
        {
            try
            {
                // Values of four characters or fewer, including the empty string, cannot hold both
                // parts and are marked "Error Parsing".
                if (sVendor.Length <= 4)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                int X = this.oVB.InStr(sVendor, ")", false);
                string sLeft = this.oVB.Mid(sVendor, 1, X);
                string sRight = this.oVB.Mid(sVendor, X + 1).Trim();

                sLeft = this.oVB.Replace(sLeft, "(", "");
                sLeft = this.oVB.Replace(sLeft, ")", "");
                sLeft = sLeft.Trim();
                sRight = sRight.Trim();

                // An empty version or an empty name also falls back to "Error Parsing" with
                // version 0.0.0.
                if (sLeft.Length == 0)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                if (sRight.Length == 0)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                this.VendorDisplayName = sVendor;
                this.HL7VendorName = sRight;
                this.HL7VendorVersion = sLeft;

            }
            catch
            {
                this.VendorDisplayName = sVendor;
                this.HL7VendorName = "Error Parsing";
                this.HL7VendorVersion = "0.0.0";
            }

        }

        #endregion

        #region "Public Functions"

        /// <summary>
        /// Builds a text summary of the key and its settings. It reads IsRunnable, which clears
        /// earlier errors, and opens a test connection when the key is runnable. An exception adds
        /// one last line, and the partial report is returned.
        /// </summary>
        public string Report()
        {
            StringBuilder rv = new StringBuilder("");
            try
            {
                rv.AppendLine("--------UltraPort SQL Schema API--------");

                switch (this.APIPlatform)
                {
                    case SQLAPIKeyPlatform.SAP_MicrosoftSQLServer:
                        rv.AppendLine("Platform: Microsoft SQL Server");
                        break;
                    case SQLAPIKeyPlatform.SAP_MySQLServerODBC:
                        rv.AppendLine("Platform: MySQL (ODBC Connection)");
                        break;
                    case SQLAPIKeyPlatform.SAP_MySQLServerNative:
                        rv.AppendLine("Platform: MySQL (Native Connection)");
                        break;
                    default:
                        rv.AppendLine("Platform: Unknown");
                        break;

                }

                // A runnable key gets a live connection check. Otherwise the report shows the
                // reason IsRunnable has just recorded.
                if (this.IsRunnable)
                {
                    rv.AppendLine("IsRunnable: " + oVB.YesNo(this.IsRunnable));

                    SqlServerConnector dbConn = this.NewSchemaConnector();

                    if (dbConn.VerifyConnection())
                    {
                        rv.AppendLine("Database Connection: Verified");
                    }
                    else
                    {
                        rv.AppendLine("Database Connection: Failed - " + dbConn.LastError);
                    }

                    dbConn.CloseConnection();
                }
                else
                {
                    rv.AppendLine("IsRunnable: NO! Some report data may be unavailable.");
                    rv.AppendLine("Last Error: " + this.LastError);
                }


                rv.AppendLine("Key Expires: " + this.ExpiresOn.ToLongDateString());
                rv.AppendLine("Running in MS Windows: " + oVB.YesNo(this.Utils.InMSWindows));

                // Shows the AutoTrain flag instead of the alter-schema flag, because AutoTrain
                // forces alteration on.
                if (this.AutoTrain) { rv.AppendLine("API Is Allowed to AutoTrain Schema Tables: " + oVB.YesNo(this.AutoTrain)); }
                else
                {
                    rv.AppendLine("API Is Allowed to Alter Schema Tables: " + oVB.YesNo(this.AllowAPIToAlterSchema));
                }
                rv.AppendLine("Application Folder: " + this.Utils.ApplicationPath);
                rv.AppendLine("Schema Engine Version: " + this.SchemaEngineVersion);
                rv.AppendLine("Schema Profile Name: " + this.ProfileName);
                rv.AppendLine("Schema Prefix: " + this.SchemaPrefix);
                rv.AppendLine("Server: " + this.ServerName);
                rv.AppendLine("Database: " + this.DatabaseName);
                rv.AppendLine("MySQL Port Number: " + this.PortNumber.ToString());

                // Reading VendorDefinition may build the definition from the schema tables. If it
                // returns null, the exception ends the report at this point.
                rv.AppendLine("Vendor Definition Name: " + this.VendorDefinition.VendorName);
                rv.AppendLine("Vendor Definition Version: " + this.VendorDefinition.VendorVersion);

                rv.AppendLine("");
                rv.AppendLine("----Importing Messages----");
                rv.AppendLine("Check for Duplicate Messages: " + oVB.YesNo(this.CheckForDuplicateMessages));
                rv.AppendLine("Store Segment Data in Message Manifest Table: " + oVB.YesNo(this.StoreSegmentDataInManifest));
                // None of these switches has a default. An unexpected level, such as a cast -1,
                // adds no line.
                switch (this.DataTruncationWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        rv.AppendLine("On Truncation Errors: Do Nothing (Ignore and Truncate Data)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        rv.AppendLine("On Truncation Errors: Place raw field data in the C0 column.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        rv.AppendLine("On Truncation Errors: Truncate Data and log to the MessageErrors table.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        rv.AppendLine("On Truncation Errors: Treat as FATAL.");
                        break;
                }

                switch (this.UnknownComponentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        rv.AppendLine("Unknown Component Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        rv.AppendLine("Unknown Component Detected: Place raw field data in the C0 column.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        rv.AppendLine("Unknown Component Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        rv.AppendLine("Unknown Component Detected: Treat as FATAL.");
                        break;
                }

                // The field and segment switches have no enSQLUseColumnC0 case, so that level
                // prints nothing here.
                switch (this.UnknownFieldWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        rv.AppendLine("Unknown Field Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        rv.AppendLine("Unknown Field Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        rv.AppendLine("Unknown Field Detected: Treat as FATAL.");
                        break;
                }
                switch (this.UnknownSegmentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        rv.AppendLine("Unknown Segment Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        rv.AppendLine("Unknown Segment Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        rv.AppendLine("Unknown Segment Detected: Treat as FATAL.");
                        break;
                }

                rv.AppendLine("----Default Message Encoder----");
                // Reports the vendor's encoder when a definition is loaded, or a default encoder
                // built for this key otherwise.
                HL7MessageEncoder enc = this.NewEncoder();
                rv.Append(enc.Report());

                return rv.ToString();

            }
            catch (Exception ex)
            {
                rv.AppendLine("System Exception: " + ex.Message);
                return rv.ToString();
            }
        }


        #endregion
    }
}
