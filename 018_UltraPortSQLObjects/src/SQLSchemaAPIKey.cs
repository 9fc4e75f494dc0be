/*
 * Loads a licensed API key for the Microsoft SQL schema engine and acts as the gate and factory
 * for the rest of the API. Refresh reads the key XML from a string or file, decrypts its inner
 * payload, checks that payload against the outer attributes, and fills the connection,
 * schema-prefix, vendor and warning-level settings. IsRunnable then decides, from the key value,
 * the creation date, the 60-day window and the platform, whether the factory methods hand out
 * analyzers, messages, connectors and importers or return null. Errors go into the shared
 * LastException rather than being thrown, so callers read LastError after a false or null result.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Xml;




namespace UltraPortSQLObjects
{
    /// <summary>
    /// Most public calls catch their own exceptions and report through LastException. Because
    /// IsRunnable clears that exception on every read, the error left behind is the one from the
    /// last gated call.
    /// </summary>
    public class SQLSchemaAPIKey
    {       
        #region Private Member variables and Private Functions

        /// <summary>
        /// Backing store for VendorDefinition. Refresh clears and drops it so a new key never keeps
        /// the old vendor. LoadMyVendorDef may fill it from XML embedded in the key before the
        /// getter would load one itself.
        /// </summary>
        private HL7DefinitionData _VendorDefinition;

        #endregion



        #region Public Member Variables

        /// <summary>
        /// Empties the shared LastException. IsRunnable, Refresh and several factory methods call
        /// this first, so any earlier error is lost once they run.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// Reflects whatever LastException holds at the moment. The setter discards its value, so
        /// IsError can only change through LastException.
        /// </summary>
        public bool IsError
        {
            get { return LastException.HasException(); }
            private set { return; }
        }
 

        /// <summary>
        /// Message text of the current LastException. Read it after a false or null result from any
        /// member of this class.
        /// </summary>
        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }

        /// <summary>
        /// Unique identifier assigned to the profile
        /// </summary>
        public string APIProfileID { get; private set; }



        /// <summary>
        /// How many extra characters would you like to pad with when trunctating data fields?
        /// Add this many trailing characters to denote an imported record was truncated.
        /// To turn off, set to Zero.
        /// </summary>
        public int TruncatedColumnPaddingSize
        {
            get
            {
                return UsefulStrings.TruncatedColumnPaddingSize;
            }
            // Clamps to the range 0 to 15 before storing, so 20 becomes 15 and -3 becomes 0. The
            // value lives on UsefulStrings rather than on this instance, so any other code that
            // reads UsefulStrings.TruncatedColumnPaddingSize sees the same setting.
            set
            {
                if (value < 0)
                {
                    UsefulStrings.TruncatedColumnPaddingSize = 0;
                }
                else
                {
                    if (value > 15)
                    {
                        UsefulStrings.TruncatedColumnPaddingSize = 15;
                    }
                    else
                    {
                        UsefulStrings.TruncatedColumnPaddingSize = value;
                    }
                }
            }
        }



        /// <summary>
        /// Return the date/time when the API key will expire. This is driven by 
        /// the ultraport licensing so setting it doen't matter. 
        /// APIs are created with 60 day keys. Send us an updated
        /// key every 60 days to ensure uninterrupted operation.
        /// </summary>
        public System.DateTime ExpiresOn
        {
            // Always CreatedOn plus 60 days; nothing in the key can lengthen it. After a failed
            // Refresh, CreatedOn is 180 days back, so this reports a date 120 days in the past.
            get
            {
                return CreatedOn.AddDays((double)60);
            }
        }



        /// <summary>
        /// Returns true if the API was loaded up successfully and isn't expired, otherwise false.
        /// </summary>
        public bool IsRunnable
        {
            get
            {
                // Reading this property wipes any earlier error before it records its own reason,
                // so an error from a previous call is gone after the next IsRunnable check.
                ClearErrors();

                // The runnable window opens at CheckCreatedOnDateStart, which is CreatedOn minus
                // one day. A key created at day D therefore already passes from D-1 and stops at
                // D+60. SchemaType must be 0, and APIKeyValue is only non-empty after a Refresh
                // that ran to completion.
                if (APIKeyValue.Length > 0 && System.DateTime.Now > CheckCreatedOnDateStart && System.DateTime.Now < ExpiresOn && SchemaType == 0)
                {
                    return true;
                }

                StringBuilder sb = new StringBuilder("");

                // The reasons below are tested in a fixed order, and only the first match is
                // recorded. Because the window above opens a day early, this message appears only
                // when the current time is before CreatedOn and also no later than one day before
                // it.
                if (CreatedOn > System.DateTime.Now)
                {
                    sb.Clear();
                    sb.Append("This key will not be available until ");
                    sb.Append(CreatedOn.ToLongDateString());
                    sb.Append(" at " + CreatedOn.ToLongTimeString());

                    LastException.SetException(sb.ToString(), "IsRunnable~");

                    return false;
                }

                // APIKeyValue is cleared at the start of Refresh and set only at its end. Any
                // Refresh that failed partway therefore lands here, even if CreatedOn and the
                // other fields were already set.
                if (APIKeyValue.Length == 0)
                {
                    LastException.SetException("Invalid API Key", "IsRunnable~");

                    return false;
                }

                if (ExpiresOn < System.DateTime.Now)
                {
                    LastException.SetException("This API Key expired on " + ExpiresOn.ToLongDateString(), "IsRunnable~");

                    return false;
                }

                if (SchemaType != 0)
                {
                    LastException.SetException("This API is for Microsoft SQL only. Invalid Schema Type.", "IsRunnable~", 44200);

                    return false;
                }

                // Reached only when no listed cause matches, for example when the current time
                // equals ExpiresOn to the tick, because the window test uses strict comparisons.
                LastException.SetException("Unhandled 'IsRunnable' Error", "IsRunnable~");

                return false;
            }
        }



        /// <summary>
        /// The Name of the Vendor Definition this API key is registered for.
        /// </summary>
        public string HL7VendorName { get; private set; }



        /// <summary>
        /// The Version Number of the Vendor Definition this API Key was built for
        /// </summary>
        public string HL7VendorVersion { get; private set; }



        /// <summary>
        /// The name of the User Defined Profile that this API key was built for
        /// </summary>
        public string ProfileName { get; private set; }



        /// <summary>
        /// Connection Platform. Only Microsoft SQL is supported by the V1.x SQL API/Engine
        /// </summary>
        public int SchemaType { get; private set; }

        /// <summary>
        /// Maps the numeric SchemaType read by Refresh: 0, 1 and 2 become the three named
        /// platforms, and any other number becomes SAP_Unknown. Refresh itself rejects every value
        /// except 0.
        /// </summary>
        public SQLAPIKeyPlatform APIPlatform
        {
            get
            {
                if (SchemaType == 0)
                {
                    return SQLAPIKeyPlatform.SAP_MicrosoftSQLServer;
                }
                else 
                {
                    if (SchemaType == 1)
                    {
                        return SQLAPIKeyPlatform.SAP_MySQLServerNative;
                    }
                    else
                    {
                        if (SchemaType == 2)
                        {
                            return SQLAPIKeyPlatform.SAP_MySQLServerODBC;
                        }
                        else
                        {
                            return SQLAPIKeyPlatform.SAP_Unknown;
                        }
                    }
                }
            }
        }



        /// <summary>
        /// Schema ID ... specifically for multi-tenant profiles.
        /// </summary>
        public string SchemaVendorID { get; private set; }



        /// <summary>
        /// On a multi-tenant database server, the common prefix for all tables, etc.
        /// </summary>
        public string SchemaPrefix { get; private set; }



        /// <summary>
        /// The formatted Vendor Name for display purposes only.
        /// </summary>
        public string VendorDisplayName { get; private set; }



        /// <summary>
        /// If True, use windows authentication to connect to SQL Server.
        /// When connecting to MySQL using the Native driver, 'Trusted' connections
        /// are not supported.
        /// </summary>
        public bool UseTrustedConnection { get; internal set; } = false;



        /// <summary>
        /// Set by API Keys to indicate if the server requires
        /// an encrypted connection to access data. Mandatory for MySQL platform.
        /// Optional for MS SQL networks.
        /// </summary>
        public bool UseEncryption { get; internal set; } = false;
           
        
        
        /// <summary>
        /// Expert Users Only!!
        /// This is a 2 part switch. THis value forces connections to use the Microsoft.Data.SqlClient .NET Managed Library instead of the standard 
        /// System.Data.SqlClient library (if MS SQL) or MySQL.Data for native MySQL connections. THis switch should ONLY BE ENABLED when connecting to a 
        /// SQL databse hosted on an Azure Data Service because the standard drivers have dependcy issues with SSL that cannot be resolved. NOTE: This switch
        /// has absolutely nothing to do with ODBC connectivity.
        /// </summary>
        public bool UseAzureConnection { get; internal set; }



        /// <summary>
        /// Read from the key's STORESEGMENTDATA attribute during Refresh. Report shows it in the
        /// import section.
        /// </summary>
        public bool StoreSegmentDataInManifest { get; private set; }



        /// <summary>
        /// Read from the key's AUTOTRAIN attribute. When true, Refresh ignores the key's warning
        /// levels, sets all four to enSQLFatal, and forces AllowAPIToAlterSchema to true.
        /// </summary>
        public bool AutoTrain { get; private set; }



        /// <summary>
        /// True only when DataTruncationWarningLevel is exactly enSQLUseColumnC0. Every other
        /// level, including enSQLFatal, returns false.
        /// </summary>
        internal bool UseC0ColumnsForTruncation()
        {
            if (DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0)
            {
                return true;
            }

            return false;
        }



        /// <summary>
        /// True only for enSQLAddToWarningTable, so this and UseC0ColumnsForTruncation can never
        /// both be true at once.
        /// </summary>
        internal bool LogTruncationToErrors()
        {
            if (DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable)
            {
                return true;
            }

            return false;
        }



        /// <summary>
        /// Single helper instance shared with Utils, with every NewUtilities result, and with all
        /// string, decoding and decryption calls made in this class.
        /// </summary>
        internal VBFunctions oVB = new VBFunctions();



        /// <summary>
        /// Shared error holder for this key. IsError and LastError read it, and the Set/Clear calls
        /// throughout the class write it.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();



        /// <summary>
        /// Lower bound of the IsRunnable window. Before any Refresh reaches the date step it is one
        /// year before construction time; Refresh then resets it to CreatedOn minus one day.
        /// </summary>
        private DateTime CheckCreatedOnDateStart { get; set; } = DateTime.Now.AddYears(-1);



        private DateTime CheckCreatedOnDateEnd { get; set; } = DateTime.Now.AddYears(-1);



        /// <summary>
        /// Defaults to true when the key has no ALLOWAPITOALTERSCHEMA attribute. AutoTrain forces
        /// it back to true whatever the key says.
        /// </summary>
        public bool AllowAPIToAlterSchema { get; private set; } = true;



        /// <summary>
        /// Copied into each SqlServerConnector at the moment it is built. Changing it later does
        /// not affect connectors that already exist.
        /// </summary>
        public int CommandTimeout { get; set; } = 60;



        /// <summary>
        /// Overwritten by every successful Refresh from DB_CONNECTIONTIMEOUT, with "30" as the
        /// fallback, so a value set from inside the assembly lasts only until the next Refresh.
        /// </summary>
        public int ConnectionTimeout { get; internal set; } = 30;



        /// <summary>
        /// Placeholder until Refresh runs. Refresh first moves it 180 days into the past, then to
        /// the parsed CREATED value once the key checks out.
        /// </summary>
        public DateTime CreatedOn { get; private set; } = SQLAPIGlobals.UndefinedDateValue;


        /// <summary>
        /// Unique Number assigned to the API Key
        /// </summary>
        public string APIKeyID { get; private set; } = "";


        public bool CheckForDuplicateMessages { get; set; } = true;

        /// <summary>
        /// The Database Name that the API uses to connection to the database with
        /// </summary>
        public string DatabaseName { get; internal set; } = "";



        /// <summary>
        /// Taken from the outer key's INSTANCE attribute. The decrypted payload must carry the same
        /// value or Refresh fails.
        /// </summary>
        public string InstanceID { get; private set; } = "";



        public string SchemaEngineVersion { get; private set; } = "1.0.0.0";



        /// <summary>
        /// The API Key - treat it securely! It will look like a base64 string. Do not modify this string!
        /// </summary>
        public string APIKeyValue { get; private set; } = "";

        /// <summary>
        /// The Network Name of the Server the API uses to connection to the database with
        /// </summary>
        public string ServerName { get; internal set; } = "";


        /// <summary>
        /// The SQL User ID to connect with
        /// </summary>
        public string SQLUserID { get; internal set; } = "";



        /// <summary>
        /// The SQL Password for the SQL User ID to connect with
        /// </summary>
        public string SQLPassword { get; internal set; } = "";



        /// <summary>
        /// If true, use an asynchronous connection where you time out if the 
        /// SQL server doesn't respond within the CommmandTimeOut value you specify.
        /// Otherwise, commands will wait for the SQL server to respond indefinitely.
        /// 
        /// When DynamicCommandTimeouts are on, the API will watch for a batch insert that
        /// creates timeouts. It will re-adjust the batch sizes and re-attempt inserting the
        /// import messages.
        /// </summary>
        public bool UseDynamicCommandTimeOut { get; set; } = true;



        /// <summary>
        /// The table name that stores the SchemaType, VendorDefinition, etc for this instance of the API.
        /// </summary>
        internal string SchemaMasterTableName { get; private set; } = "";



        /// <summary>
        /// The name of the table that that stores the baseline information about each message you import.
        /// </summary>
        internal string MessageManifestTableName { get; private set; } = "";



        /// <summary>
        /// The table name where all data field values are stored.
        /// </summary>
        internal string HL7DataTableName { get; private set; } = "";



        /// <summary>
        /// The name of the table that stores import error and warning messages
        /// </summary>
        internal string MessageErrorsTableName { get; private set; } = "";



        /// <summary>
        /// The name of the table that stores acknowledgement messages
        /// </summary>
        internal string MessageACKSTableName { get; private set; } = "";

        /// <summary>
        /// These four levels are public and settable, but each Refresh replaces them, either from
        /// the key's WARN_ attributes or with enSQLFatal when AutoTrain is on.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL DataTruncationWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownSegmentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownFieldWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        public SQL_IMPORTAPIWARNINGLEVEL UnknownComponentWarningLevel { get; set; } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        #endregion



        #region Public Functions

        /// <summary>
        /// Never throws for a bad key. On failure the object still exists, with IsRunnable false
        /// and LastError explaining why, and every gated factory method returns null.
        /// </summary>
        public SQLSchemaAPIKey(string APIKeyOrFile)
        {

            // Utils is created before Refresh so it exists even when the key fails to load.
            Utils = new HTUtilities(this.oVB);


            Refresh(APIKeyOrFile);

            // A key that decrypted far enough to set SchemaType to 0 but is not runnable, for
            // example because it has expired, gets one attempt to replace itself with the key
            // stored in the database. SchemaType defaults to 0, so this branch also runs when
            // Refresh failed before reading it.
            if (!IsRunnable)
            {
                //If this is a SQL Server connection, try to recover by reading the Schema_Master data
                if (SchemaType == 0)
                {
                    SecondChanceRefresh();
                }

            }


        }


        /// <summary>
        /// Uses the server, database and prefix already parsed from the current key to read the
        /// APIKey column of the &lt;prefix&gt;_SchemaMaster table, then runs Refresh on that value.
        /// It builds the connector directly instead of calling NewSchemaConnector, because that
        /// method returns null while IsRunnable is false. Any failure is swallowed, leaving the
        /// first Refresh result in place.
        /// </summary>
        void SecondChanceRefresh()
        {
            try
            {
                // These three fields are set only if Refresh got past decryption, so an empty
                // value means there is nothing to connect with and the recovery is skipped.
                if (ServerName.Length == 0)
                    return;

                if (DatabaseName.Length == 0)
                    return;

                if (SchemaPrefix.Length == 0)
                    return;

                //Create a DB connection to get API key data?
                SqlServerConnector DB = new SqlServerConnector();
                DB.CommandTimeout = CommandTimeout;
                DB.ServerName = ServerName;
                DB.DatabaseName = DatabaseName;
                DB.UseAzureConnection = UseAzureConnection;
                DB.UseDynamicCommandTimeOut = UseDynamicCommandTimeOut;
                DB.UseTrustedConnection = UseTrustedConnection;
                DB.SQLPassword = SQLPassword;
                DB.SQLUserID = SQLUserID;
                DB.ConnectionTimeout = ConnectionTimeout;


                // The table name is built from SchemaPrefix. A prefix of ABC reads
                // ABC_SchemaMaster, the same name Refresh stores in SchemaMasterTableName.
                string SQL = "Select * From " + SchemaPrefix + "_SchemaMaster;";

                DataTable DT = DB.OpenSQLDataTable(SQL, SchemaPrefix + "_SchemaMaster", false);

                // Only the first row is used here, unlike UpdateAPIKey, which insists on exactly
                // one row.
                if (DT.Rows.Count > 0)
                {
                    DataView DV = DT.DefaultView;

                    string key =  oVB.StringFromDB(DV[0]["APIKey"]);

                    if (key.Length > 0)
                    {
                        // A non-empty stored key fully replaces the current settings through
                        // Refresh. If that key is also bad, the object ends in the failed state
                        // that Refresh leaves.
                        Refresh(key);
                    }

                }

            }
            catch (Exception e)
            {
                //Unable to complete second chance recovery!
                ;
            }
        }

        /// <summary>
        /// The HTUtilities class of the API instance. Has helper functions.
        /// </summary>
        public HTUtilities Utils { get; private set; } 



        /// <summary>
        /// Returns a fresh HTUtilities built on the same oVB helper, separate from the shared Utils
        /// instance.
        /// </summary>
        public HTUtilities NewUtilities()
        {
            return new HTUtilities(this.oVB);
        }



        /// <summary>
        /// Date converters are not gated by IsRunnable, so they work even with an unusable key.
        /// </summary>
        public HL7DateConverter HL7Date()
        {
            return new HL7DateConverter(this);
        }



        public HL7DateConverter HL7Date(DateTime dateValue)
        {
            return new HL7DateConverter(this, dateValue);
        }




        /// <summary>
        /// Builds the converter and then parses the string. A parse failure is left on the returned
        /// converter rather than on this key.
        /// </summary>
        public HL7DateConverter HL7Date(string dateString)
        {
            HL7DateConverter returnValue = new HL7DateConverter(this);

            returnValue.ConvertHL7DateString(dateString);

            return returnValue;
        }



        /// <summary>
        /// Like every factory below, this returns null when IsRunnable is false, and the reason is
        /// then in LastError. The encoder comes from NewEncoder, so it follows the loaded vendor
        /// definition when there is one.
        /// </summary>
        public HL7FileAnalyzer NewFileAnalyzer()
        {
            if (IsRunnable)
            {
                return new HL7FileAnalyzer(this, NewEncoder());
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// A null PreferredEncoder is passed through unchanged here; the other overloads replace
        /// null with NewEncoder.
        /// </summary>
        public HL7FileAnalyzer NewFileAnalyzer(HL7MessageEncoder PreferredEncoder)
        {
            if (IsRunnable)
            {
                return new HL7FileAnalyzer(this, PreferredEncoder);
            }
            else
            {
                return null;
            }
        }



        public HTSQLHL7Message NewHL7Message()
        {
            if (IsRunnable)
            {
                return new HTSQLHL7Message(this, NewEncoder());
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// A null preferredEncoder falls back to NewEncoder.
        /// </summary>
        public HTSQLHL7Message NewHL7Message(HL7MessageEncoder preferredEncoder)
        {
            if (IsRunnable)
            {
                ClearErrors();

                if (preferredEncoder == null)
                {
                    return new HTSQLHL7Message(this, NewEncoder());
                }
                else
                {
                    return new HTSQLHL7Message(this, preferredEncoder);
                }
                
            }
            else
            {
                return null;
            }

        }



        /// <summary>
        /// The string is loaded only when it is non-empty, so null or "" yields an empty message
        /// object. ClearErrors runs afterwards, so a failed load does not mark this key as in
        /// error; TestHL7Message shows where that failure is reported instead.
        /// </summary>
        public HTSQLHL7Message NewHL7Message(string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable)
            {
                HTSQLHL7Message hm;

                if (preferredEncoder == null)
                {
                    hm = new HTSQLHL7Message(this, NewEncoder());
                }
                else
                {
                    hm = new HTSQLHL7Message(this, preferredEncoder);
                }


                if (!String.IsNullOrEmpty(fullyFormedHL7Message))
                {
                    hm.LoadHL7MessageString(fullyFormedHL7Message);
                }

                ClearErrors();

                return hm;

            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// Prefers the vendor definition embedded in the key XML. If there is none, or it fails to
        /// open, reading VendorDefinition builds one with the constructor flag set to true, the
        /// argument NewDefinitionDataClass names loadFromSchemaTables. ClearErrors at the end means
        /// a vendor-loading problem never makes Refresh look failed.
        /// </summary>
        void LoadMyVendorDef(string vendorXML)
        {


            if (vendorXML.Length > 0)
            {

                _VendorDefinition = new HL7DefinitionData(this, false);

                // On success the definition is locked against refresh and the getter below will
                // keep returning it, since it reports IsLoaded.
                if (_VendorDefinition.OpenVendorReal(vendorXML))
                {
                    _VendorDefinition.AllowVendorRefresh = false;

                    return;
                }

            }

            // The local variable is not used; reading the property is what triggers the load, and
            // it replaces a definition that failed to open.
            HL7DefinitionData hd = this.VendorDefinition;

            ClearErrors();

        }



        /// <summary>
        /// Lazily builds the definition with the constructor flag true when no loaded one is
        /// cached. If the new object does not report IsLoaded, the next read builds yet another. On
        /// an exception it records error 45200 and returns null.
        /// </summary>
        public HL7DefinitionData VendorDefinition
        {
            get
            {
                try
                {
                    if (_VendorDefinition != null)
                    {
                        if (_VendorDefinition.IsLoaded)
                        {
                            return _VendorDefinition;
                        }
                    }

                    _VendorDefinition = new HL7DefinitionData(this, true);
                    _VendorDefinition.AllowVendorRefresh = false;

                    return _VendorDefinition;

                }
                catch (Exception e)
                {
                    LastException.SetException(e.Message, "LoadVendorDefinition()", 45200);

                    _VendorDefinition = null;

                    return _VendorDefinition;

                }

            }

        }



        /// <summary>
        /// The constructor flag defaults to true, matching what the VendorDefinition getter passes.
        /// </summary>
        public HL7DefinitionData NewDefinitionDataClass(bool loadFromSchemaTables = true)
        {
            if (IsRunnable)
            {
                return new HL7DefinitionData(this, loadFromSchemaTables);
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// The parameter name says it accepts XML text or a file name; it is passed to
        /// HL7DefinitionData as is.
        /// </summary>
        public HL7DefinitionData NewDefinitionDataClass(string xmlStringOrFileName)
        {
            if (IsRunnable)
            {
                return new HL7DefinitionData(this, xmlStringOrFileName);
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// Starts the analyzer with an empty string; the overload below supplies the text up front.
        /// </summary>
        public HL7StringAnalyzer NewHL7StringAnalyzer(HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable)
            {

                if (preferredEncoder == null)
                {
                    return new HL7StringAnalyzer(this, "", NewEncoder());
                }
                else
                {
                    return new HL7StringAnalyzer(this, "", preferredEncoder);
                }
            }

            //Not runnable
            return null;
        }


        public HL7StringAnalyzer NewHL7StringAnalyzer(string hl7String, HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable)
            {
                if (preferredEncoder == null)
                {
                    return new HL7StringAnalyzer(this, hl7String, NewEncoder());
                }
                else
                {
                    return new HL7StringAnalyzer(this, hl7String, preferredEncoder);
                }
            }

            //Not runnable
            return null;
        }



        /// <summary>
        /// Not gated by IsRunnable. When the vendor definition is loaded, its VendorMessageEncoder
        /// is returned; otherwise a plain encoder bound to this key is created. Reading
        /// VendorDefinition here can itself trigger a load.
        /// </summary>
        public HL7MessageEncoder NewEncoder()
        {
            if (VendorDefinition.IsLoaded)
            {
                return VendorDefinition.VendorMessageEncoder;
            }
            else
            {
                return new HL7MessageEncoder(this);
            }
        }



        /// <summary>
        /// Builds an unopened connector carrying the key's server, database, credential and timeout
        /// settings. SecondChanceRefresh copies the same nine settings, so a new connection setting
        /// has to be added in both places.
        /// </summary>
        public SqlServerConnector NewSchemaConnector() 
        {
            try
            {
                if (IsRunnable)
                {
                    //Create a DB connection to get schema data information
                    SqlServerConnector DB = new SqlServerConnector(this);

                    DB.CommandTimeout = CommandTimeout;
                    DB.ServerName = ServerName;
                    DB.DatabaseName = DatabaseName;
                    DB.UseAzureConnection = UseAzureConnection;
                    DB.UseDynamicCommandTimeOut = UseDynamicCommandTimeOut;
                    DB.UseTrustedConnection = UseTrustedConnection;
                    DB.SQLPassword = SQLPassword;
                    DB.SQLUserID = SQLUserID;
                    DB.ConnectionTimeout = ConnectionTimeout;

                    return DB;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "SchemaConnector()", 41001);

                return null;
            }

        }


        /// <summary>
        /// Gated like the other factories and returns null when the key is not runnable.
        /// </summary>
        public UPSInfo NewSQLSchemaInfo()
        {
            if (IsRunnable)
            {
                return new UPSInfo(this);
            }
            else
            {
                return null;
            }
        }



        public DBSchema NewSchemaNavigator()
        {
            if (IsRunnable)
            {
                return new DBSchema(this);
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// A null encoder falls back to NewEncoder. Errors are cleared before the trainer is built,
        /// so LastError afterwards reflects only the trainer's setup.
        /// </summary>
        internal SchemaTrainer NewHL7SchemaTrainer(string fullyFormedHL7Message, HL7MessageEncoder encoder = null)
        {
            if (IsRunnable)
            {
                ClearErrors();

                HL7MessageEncoder Encode = encoder;

                if (encoder == null)
                {
                    Encode = NewEncoder();
                }

                return new SchemaTrainer(this, fullyFormedHL7Message, Encode);

            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Thin wrapper so other classes in the assembly convert database column values through the
        /// same oVB helper.
        /// </summary>
        internal string DBString(Object oDataColumnValue)
        {
            return oVB.StringFromDB(oDataColumnValue);
        }


        /// <summary>
        /// A null preferredEncoder falls back to NewEncoder, as in the other factories.
        /// </summary>
        internal SQLHL7Importer NewHL7Importer(HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable)
            {
                SQLHL7Importer returnValue;

                if (preferredEncoder == null)
                {
                    returnValue = new SQLHL7Importer(this, NewEncoder());
                }
                else
                {
                    returnValue = new SQLHL7Importer(this, preferredEncoder);
                }

                return returnValue;
            }
            else
            {
                return null;
            }

        }



        /// <summary>
        /// Opens the SQL Schema Data from the configured table in the Master Schema Table
        /// and update this API Key (also on disk) with a new APIKeyValue. This function makes it 
        /// possible to update your API keys remotely. Once this returns successfully, 
        /// existing API and Engine instances in memory are updated.
        /// </summary>
        public bool UpdateAPIKey()
        {

            // Declared outside the try so the catch block can close the connection if an exception
            // is thrown after it was created.
            SqlServerConnector DB = null;

            try
            {
                if (IsRunnable)
                {

                    DB = new SqlServerConnector(this);

                    // Reads only the APIKey column from the current prefix's SchemaMaster table,
                    // so the replacement key must live in the same database this key already
                    // points to.
                    string SQL = "Select APIKey From " + SchemaPrefix + "_SchemaMaster";

                    if (!DB.OpenConnection())
                    {
                        LastException.SetException(DB.LastException.Copy());
                        DB.CloseConnection();
                        return false;
                    }

                    DataSet DS = DB.OpenSQLQuery(SQL, "SCHAMEMASTER", false);

                    // If the connector recorded no exception of its own, error 520098 is set so
                    // that a false return always comes with a message.
                    if (DS.Tables.Count == 0)
                    {
                        LastException.SetException(DB.LastException.Copy());

                        if (!IsError)
                        {
                            LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520098);
                        }

                        DB.CloseConnection();

                        return false;
                    }

                    // Exactly one row is required: zero rows gives error 520091, and two or more
                    // gives 520041.
                    if (DS.Tables[0].Rows.Count != 1)
                    {
                        if (DS.Tables[0].Rows.Count < 1)
                        {
                            LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520091);

                            DB.CloseConnection();

                            return false;
                        }
                        else
                        {
                            if (DS.Tables[0].Rows.Count > 1)
                            {
                                LastException.SetException("Unexpected data returned for the API Key", "UpdateAPIKey()", 520041);

                                DB.CloseConnection();

                                return false;

                            }

                        }
                    }

                    DataTable DT = DS.Tables[0];
                    DataView DV = DT.DefaultView;


                    string APIKeyB64 =  oVB.StringFromDB(DV[0]["APIKey"]);

                    // The stored key is first validated on a separate instance. Refresh clears
                    // APIKeyValue and the vendor definition before it checks anything, so
                    // refreshing this instance with a bad value would leave it unusable. The trial
                    // instance may itself run SecondChanceRefresh.
                    SQLSchemaAPIKey k = new SQLSchemaAPIKey(APIKeyB64);

                    DB.CloseConnection();

                    if (!k.IsRunnable)
                    {
                        LastException.SetException("APIKey Value is not runnable!", "UpdateAPIKey()", 51331);

                        return false;
                    }

                    // Only now is this instance reloaded. The result is Refresh's own success
                    // flag, and its errors are left in LastException.
                    return Refresh(APIKeyB64);
                }
                else
                {
                    return false;
                }

            }
            catch (Exception e)
            {
                if (DB != null)
                {
                    DB.CloseConnection();
                }

                LastException.SetException(e.Message, "UpdateAPIKey()", 60098);

                return false;
            }
        }



        /// <summary>
        /// Export the current API content to a file
        /// </summary>
        public bool ExportAPIKey(string fileName, bool overWrite = true)
        {
            // Writes the whole outer key XML held in APIKeyValue, not the decrypted payload, so
            // the file can be passed back to the constructor as a file name.
            try
            {
                if (IsRunnable)
                {
                    if (String.IsNullOrEmpty(fileName))
                    {
                        LastException.SetException("Missing File Name", "ExportAPIKey()", 294875);

                        return false;
                    }

                    // With overWrite false, an existing file stops the export. With true, the
                    // decision is left to HTXml.Save through the same flag.
                    if ((!overWrite) && System.IO.File.Exists(fileName))
                    {
                        LastException.SetException("File already exists [" + fileName + "]", "ExportAPIKey()", 294875);

                        return false;
                    }

                    HTXml ax = new HTXml();

                    if (!ax.OpenFromString(APIKeyValue))
                    {
                        LastException.SetException(ax.LastException);

                        return false;
                    }

                    return ax.Save(fileName, overWrite);

                }
                else
                {
                    return false;
                }


            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "ExportAPIKey()", 177401);

                return false;
            }
        }



        /// <summary>
        /// Starts by clearing APIKeyValue and the vendor definition, so once it has begun, any
        /// failure leaves the key not runnable. It then checks attributes in order, and each failed
        /// check returns false with its own error code. The steps are: load the XML, read KEY and
        /// CREATED, decrypt, match INSTANCE and APICREATED, then read the settings. APIKeyValue is
        /// set last, which is what lets IsRunnable succeed. Exceptions from int.Parse or
        /// Boolean.Parse on bad attribute text end up in the catch with code 301120.
        /// </summary>
        public bool Refresh(string APIKeyOrFile)
        {
            ClearErrors();

            try
            {

                HTXml myKeyXML = new HTXml();
                HTXml myDecryptedKey = new HTXml();
                XmlElement root;
                string vendorXML;

                APIKeyValue = "";

                // The old definition is cleared and dropped so the vendor of a previous key cannot
                // outlive the new one.
                if (_VendorDefinition != null)
                {
                    _VendorDefinition.Clear();
                    _VendorDefinition = null;
                }

                string keystring;

                string sEncrypted;
                string sDate;
                System.DateTime keyDate;
                string sPHrase;

                //This will be way back after refresh...used to prevent IsRunnable from
                //reading out that the key is not valid
                CreatedOn = DateTime.Now.AddDays(-180);

                // A null argument throws here instead, which the catch reports as error 301120.
                if (APIKeyOrFile.Length == 0)
                {
                    LastException.SetException("Invalid parameter [APIKeyOrFile]", "Refresh()");
                    return false;
                }

                // Only text that begins exactly with "<SQLAPI" at position 0 is parsed as XML.
                // Anything else, including XML with leading whitespace, is treated as a file path.
                if (APIKeyOrFile.IndexOf("<SQLAPI") == 0)
                {
                    if (!myKeyXML.OpenFromString(APIKeyOrFile))
                    {
                        LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33111);
                        return false;
                    }
                }
                else
                {
                    if (!myKeyXML.OpenFromFile(APIKeyOrFile))
                    {
                        LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33122);
                        return false;
                    }
                }

                if (!myKeyXML.IsLoaded)
                {
                    LastException.SetException("Unhandled Refresh Error myKeyXML not loaded.", "Refresh()", 33122);
                    return false;
                }


                //Read XML Data after making sure all nodes are found
                root = myKeyXML.GetRootElement();

                vendorXML = "";

                // Only the first child element is examined. The embedded vendor XML is used only
                // when that element is named CYMETIA_VENDOR, and any later children are ignored.
                if (root.HasChildNodes)
                {
                    XmlNode n = root.ChildNodes[0];

                    if (n.Name == "CYMETIA_VENDOR") //Updated to match ULTRAPORT definition file structure
                    {
                        vendorXML = n.OuterXml;
                    }
                }

                // The errors of myKeyXML are cleared before each attribute read so that
                // HasException reflects only that read.
                myKeyXML.ClearErrors();
                keystring = myKeyXML.GetAttribute(root, "KEY");
                if (myKeyXML.LastException.HasException())
                {
                    LastException.SetException("XML Error" + myKeyXML.LastError(), "Refresh()", 33114);
                    return false;
                }

                myKeyXML.ClearErrors();
                sDate = myKeyXML.GetAttribute(root, "CREATED", "NNN");
                if (myKeyXML.LastException.HasException())
                {
                    LastException.SetException("XML Error Parsing date value " + myKeyXML.LastError(), "Refresh()", 33114);
                    return false;
                }

                DateTime dataValue;

                // This guard means the later DateTime.Parse calls on the same sDate, for keyDate
                // and CreatedOn, cannot fail.
                if (!DateTime.TryParse(sDate, out dataValue))
                {
                    LastException.SetException("Error Parsing date value: " + sDate, "Refresh()", 33104);
                    return false;
                }


                //Parse key info
                keyDate = DateTime.Parse(sDate);
                // APIKeyID and InstanceID are stored before decryption succeeds, so they can hold
                // values from a key that is later rejected.
                APIKeyID =  myKeyXML.GetAttribute(root, "ID");


                //Instance 
                InstanceID = myKeyXML.GetAttribute(root, "INSTANCE");




                // The decryption phrase is derived from the CREATED date's day and month around
                // the upper-cased ID passed through oVB.Make10Chars. A key whose CREATED or ID
                // attribute has been changed therefore produces a different phrase, and its
                // payload will not open as XML.
                sPHrase = keyDate.Day.ToString() + oVB.Make10Chars(APIKeyID.ToUpper()) + keyDate.Month.ToString();
                sEncrypted = oVB.SQLAPI_Decrypt(keystring, sPHrase);


                if (!myDecryptedKey.OpenFromString(sEncrypted))
                {
                    LastException.SetException("Invalid API Key Value", "Refresh()", 33102);
                    return false;
                }

                root = myDecryptedKey.GetRootElement();

                // Binds the encrypted payload to the outer key: its INSTANCE must equal the outer
                // INSTANCE, and APICREATED must equal the outer CREATED text exactly as a string,
                // not as a parsed date.
                if (myDecryptedKey.GetAttribute(root, "INSTANCE") != InstanceID)
                {
                    LastException.SetException("Invalid Key XML (Error: 44399)", "Refresh()", 33103);
                    return false;
                }


                if (myDecryptedKey.GetAttribute(root, "APICREATED") != sDate)
                {
                    LastException.SetException("Invalid Key XML (Error: 44301)", "Refresh()", 33104);
                    return false;
                }

                APIProfileID = myDecryptedKey.GetAttribute(root, "PROFILEID");

                ProfileName = myDecryptedKey.GetAttribute(root, "PROFILENAME");
                SchemaPrefix = myDecryptedKey.GetAttribute(root, "SCHEMAPREFIX");


                // From here on, IsRunnable uses this date. The window starts one day before it,
                // and ExpiresOn is 60 days after it.
                CreatedOn = System.DateTime.Parse(sDate);
                CheckCreatedOnDateStart = CreatedOn.AddDays((double)-1);
                CheckCreatedOnDateEnd = CreatedOn.AddDays((double)65);

                SchemaEngineVersion = myDecryptedKey.GetAttribute(root, "SCHEMAENGINEVERSION", "1.0.0.0");



                // A key without SCHEMATYPE gets the "-1" fallback and is rejected at the next
                // check, so only keys that explicitly say 0 load.
                SchemaType = int.Parse(myDecryptedKey.GetAttribute(root, "SCHEMATYPE", "-1"));

                if (SchemaType != 0)
                {
                    LastException.SetException("Invalid API Key. This API is for the Microsoft SQL Server native connection only", "Refresh()", 86634);
                    return false;
                }

                //Save all the Database Information
                ServerName = myDecryptedKey.GetAttribute(root, "DB_SERVERNAME");
                DatabaseName = myDecryptedKey.GetAttribute(root, "DB_DATABASENAME");
                // Boolean.Parse accepts "True" or "False" in any letter case. Any other text
                // throws and fails the whole Refresh through the catch.
                UseTrustedConnection = Boolean.Parse(myDecryptedKey.GetAttribute(root, "DB_TRUSTEDCONNECTION", "False"));

                UseEncryption = Boolean.Parse(myDecryptedKey.GetAttribute(root, "REQUIRESSLFORMYSQL", "False"));

                UseAzureConnection = Boolean.Parse(myDecryptedKey.GetAttribute(root, "USEALTERNATESQLDRIVER", "False"));


                StoreSegmentDataInManifest = Boolean.Parse(myDecryptedKey.GetAttribute(root, "STORESEGMENTDATA", "False"));

                AutoTrain = Boolean.Parse(myDecryptedKey.GetAttribute(root, "AUTOTRAIN", "False"));


                // Taken from the key first, but the AutoTrain branch below can override it.
                AllowAPIToAlterSchema = Boolean.Parse(myDecryptedKey.GetAttribute(root, "ALLOWAPITOALTERSCHEMA", "true"));

                SchemaVendorID = myDecryptedKey.GetAttribute(root, "SCHEMAVENDORID", "");

                // Splits the display text into HL7VendorName and HL7VendorVersion; the "(000)
                // Unknown" fallback shows the expected "(version) name" shape.
                ParseVendorName(myDecryptedKey.GetAttribute(root, "VENDORDISPLAYNAME", "(000) Unknown"));

                ConnectionTimeout = int.Parse(myDecryptedKey.GetAttribute(root, "DB_CONNECTIONTIMEOUT", "30"));


                // Without AutoTrain, each level is the integer from the key cast to the enum, with
                // "-1" as the fallback. With AutoTrain, every level becomes enSQLFatal, whatever
                // the key holds.
                if (AutoTrain == false)
                {
                    DataTruncationWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(myDecryptedKey.GetAttribute(root, "WARN_DATATRUNCATION", "-1"));
                    UnknownSegmentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(myDecryptedKey.GetAttribute(root, "WARN_UNKNOWNSEGMENT", "-1"));
                    UnknownFieldWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(myDecryptedKey.GetAttribute(root, "WARN_MISSINGFIELDS", "-1"));
                    UnknownComponentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(myDecryptedKey.GetAttribute(root, "WARN_MISSINGCOLUMNS", "-1"));
                }
                else
                {
                    DataTruncationWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownSegmentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownFieldWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownComponentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    AllowAPIToAlterSchema = true;
                }


                // A trusted connection blanks the SQL credentials, so stale values from an earlier
                // key cannot be sent along with Windows authentication.
                if (UseTrustedConnection)
                {
                    SQLUserID = "";
                    SQLPassword = "";
                }
                else
                {
                    SQLUserID = myDecryptedKey.GetAttribute(root, "DB_USERID", "");
                    // An empty password stays empty; anything else is stored in SQLPassword only
                    // after passing through oVB.DecodeBase64.
                    string sPass = myDecryptedKey.GetAttribute(root, "DB_PASSWORD", "");

                    if (sPass.Length == 0)
                    {
                        SQLPassword = "";
                    }
                    else
                    {
                        SQLPassword = oVB.DecodeBase64(sPass);
                    }
                }


                // All table names share the decrypted prefix. For a prefix ABC they are
                // ABC_MessageACKS, ABC_SchemaMaster, ABC_MessageManifest, ABC_HL7Data and
                // ABC_MessageErrors.
                MessageACKSTableName = SchemaPrefix + "_MessageACKS";

                SchemaMasterTableName = SchemaPrefix + "_SchemaMaster";

                MessageManifestTableName = SchemaPrefix + "_MessageManifest";
                HL7DataTableName = SchemaPrefix + "_HL7Data";
                MessageErrorsTableName = SchemaPrefix + "_MessageErrors";


                // Set only after every check above has passed. IsRunnable treats an empty value as
                // an invalid key.
                APIKeyValue = myKeyXML.Value;


                // Runs after APIKeyValue is set, so vendor loading sees a key that is already
                // complete. Its errors are cleared and never affect the true result.
                LoadMyVendorDef(vendorXML);

                return true;

            }
            catch (Exception e)
            {
                // Catches parse failures of the numeric and boolean attributes and any XML access
                // failure. The state set before the throw remains, but APIKeyValue is still empty.
                LastException.SetException(e.Message, "Refresh()", 301120);

                return false;
            }
        }



        /// <summary>
        /// Not gated by IsRunnable; it only forwards to oVB.
        /// </summary>
        public bool IsValidHL7SegmentName(string segmentName)
        {
            return oVB.IsValidHL7SegmentName(segmentName);
        }



        /// <summary>
        /// Parses the message without importing it. LastException ends up holding either the reason
        /// the key is not runnable or the message's own load error, copied across from the message
        /// object.
        /// </summary>
        public bool TestHL7Message(string fullyFormedHL7String, HL7MessageEncoder preferredEncoder = null)
        {
            try 
            {
                ClearErrors();

                if (!IsRunnable)
                { 
                    return false; 
                }

                HL7MessageEncoder encoder;

                if (preferredEncoder == null)
                {
                    encoder = NewEncoder();
                }
                else
                {
                    encoder = preferredEncoder;
                }

                HTSQLHL7Message m = new HTSQLHL7Message(this, encoder);

                // The message keeps its own LastException, so it is copied here. That is the only
                // way a load failure reaches this key, since NewHL7Message(string) clears it.
                if (!m.LoadHL7MessageString(fullyFormedHL7String))
                {
                    LastException.SetException(m.LastException);
                    
                    return false;
                }

                return true;

            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "TestHL7Message()", 10039);

                return false;
            }

        }



        /// <summary>
        /// Expects the text in the form "(version) name". The version is the part through the first
        /// ")" as returned by oVB.Mid, with both brackets removed and trimmed; the name is the
        /// trimmed rest. Text of four characters or fewer, an empty version or name, or any
        /// exception leaves VendorDisplayName as the input, sets the name to "Error Parsing" and
        /// sets the version to "0.0.0".
        /// </summary>
        private void ParseVendorName(string sVendor)
        {
            try
            {
                //Split the display string and get out the Vendor's name and the version
                if (sVendor.Length <= 4)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }

                // The position from oVB.InStr drives both oVB.Mid calls, so the version and name
                // split on the first ")" only.
                int index = oVB.InStr(sVendor, ")");

                string sVer = oVB.Mid(sVendor, 1, index);
                string sName = oVB.Mid(sVendor, index + 1).Trim();

                sVer = oVB.Replace(sVer, "(", "");
                sVer = oVB.Replace(sVer, ")", "");

                sVer = sVer.Trim();
                sName = sName.Trim();

                // An empty version or an empty name after trimming falls back to the same error
                // values as the short-input case.
                if (sVer.Length == 0)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }

                if (sName.Length == 0)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }

                VendorDisplayName = sVendor;
                HL7VendorName = sName;
                HL7VendorVersion = sVer;

            }
            catch 
            { 
                VendorDisplayName = sVendor;
                HL7VendorName = "Error Parsing";
                HL7VendorVersion = "0.0.0";
            }


        }



        /// <summary>
        /// Builds a connector through NewSchemaConnector, so a non-runnable key returns false with
        /// IsRunnable's reason in LastError. The connector's error is copied on failure.
        /// </summary>
        public bool TestDatabaseConnection()
        {
            try
            {
                if (IsRunnable)
                {
                    SqlServerConnector DB = NewSchemaConnector();

                    // The connection is closed only on the success path; on failure the
                    // connector's error is copied instead.
                    if (DB.VerifyConnection())
                    {
                        DB.CloseConnection();
                        return true;
                    }
                    else
                    {
                        LastException.SetException(DB.LastException);

                        return false;
                    }
                }
                else
                {
                    return false;
                }


            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "TestDatabaseConnection()", 43310);

                return false;
            }

        }



        /// <summary>
        /// Produces a multi-line text summary. If anything throws, the lines gathered so far are
        /// returned, followed by a "System Exception" line, instead of an error result.
        /// </summary>
        public string Report()
        {
            StringBuilder sb = new StringBuilder("");

            try
            {
                sb.AppendLine("--------UltraPort SQL Schema API--------");

                    //Target SQL Platform
                switch (APIPlatform)
                {
                    // The case for SAP_MSSQLServerODBC cannot be reached from APIPlatform as
                    // written, because APIPlatform never returns that value.
                    case SQLAPIKeyPlatform.SAP_MicrosoftSQLServer:
                        {
                            sb.AppendLine("Platform: Microsoft SQL Server");
                            break;
                        }
                    case SQLAPIKeyPlatform.SAP_MySQLServerODBC:
                        {
                            sb.AppendLine("Platform: MySQL (ODBC Connection)");
                            break;
                        }
                    case SQLAPIKeyPlatform.SAP_MySQLServerNative:
                        {
                            sb.AppendLine("Platform: MySQL (Native Connection)");
                            break;
                        }
                    case SQLAPIKeyPlatform.SAP_MSSQLServerODBC:
                        {
                            sb.AppendLine("Platform: Microsoft SQL Server (ODBC Connection)");
                            break;
                        }
                    default:
                        {
                            sb.AppendLine("Platform: Unknown");
                            break;
                        }
                }



                // For a runnable key this section makes a real connection attempt through
                // VerifyConnection and reports its outcome. A non-runnable key skips the attempt
                // and prints IsRunnable's reason instead.
                if (IsRunnable)
                {
                    sb.AppendLine("IsRunnable: " + oVB.YesNo(IsRunnable));

                    SqlServerConnector mydb = this.NewSchemaConnector();

                    if (mydb.VerifyConnection())
                    {
                        sb.AppendLine("Database Connection: Verified");
                    }
                    else
                    {
                        sb.AppendLine("Database Connection: Failed - " + mydb.LastError);
                    }

                    mydb.CloseConnection();

                }
                else
                {
                    sb.AppendLine("IsRunnable: NO! Some report data may be unavailable.");
                    sb.AppendLine("Last Error: " + LastError);
                }



                // Always printed, even for a key that failed to load. In that case it shows the
                // 120-days-past date left by Refresh.
                sb.AppendLine("Key Expires: " + ExpiresOn.ToLongDateString());




                sb.AppendLine("Running in MS Windows: " + oVB.YesNo(Utils.InMSWindows));



                if (AutoTrain)
                {
                    sb.AppendLine("API Is Allowed to AutoTrain Schema Tables: " + oVB.YesNo(AutoTrain));
                }
                else
                {
                    sb.AppendLine("API Is Allowed to Alter Schema Tables: " + oVB.YesNo(AllowAPIToAlterSchema));
                }



                sb.AppendLine("Application Folder: " + this.Utils.ApplicationPath);

                sb.AppendLine("Schema Engine Version: " + SchemaEngineVersion);

                sb.AppendLine("Schema Profile Name: " + ProfileName);
                sb.AppendLine("Schema Prefix: " + SchemaPrefix);
                sb.AppendLine("Server: " + ServerName);
                sb.AppendLine("Database: " + DatabaseName);

                // Reading VendorDefinition here can trigger a vendor load, and it throws if that
                // getter returns null; the catch then ends the report.
                sb.AppendLine("Vendor Definition Name: " + this.VendorDefinition.VendorName);
                sb.AppendLine("Vendor Definition Version: " + this.VendorDefinition.VendorVersion);





                sb.AppendLine("");
                sb.AppendLine("----Importing Messages----");

                sb.AppendLine("Check for Duplicate Messages: " + oVB.YesNo(CheckForDuplicateMessages));

                sb.AppendLine("Store Segment Data in Message Manifest Table: " + oVB.YesNo(StoreSegmentDataInManifest));

                // A level with no matching case, such as an integer from the key outside the
                // enum's named values, adds no line for that setting.
                switch (DataTruncationWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        {
                            sb.AppendLine("On Truncation Errors: Do Nothing (Ignore and Truncate Data)");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        {
                            sb.AppendLine("On Truncation Errors: Place raw field data in the C0 column.");
                            break;
                        }

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        {
                            sb.AppendLine("On Truncation Errors: Truncate Data and log to the MessageErrors table.");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        {
                            sb.AppendLine("On Truncation Errors: Treat as FATAL.");
                            break;
                        }
                }



                switch (UnknownComponentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        {
                            sb.AppendLine("Unknown Component Detected: Do Nothing (Ignore and Move On)");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        {
                            sb.AppendLine("Unknown Component Detected: Place raw field data in the C0 column.");
                            break;
                        }

                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        {
                            sb.AppendLine("Unknown Component Detected: Log to the MessageErrors table and move on.");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        {
                            sb.AppendLine("Unknown Component Detected: Treat as FATAL.");
                            break;
                        }
                }



                // Unlike the truncation and component switches, this one and the segment switch
                // have no enSQLUseColumnC0 case, so that level prints nothing for fields or
                // segments.
                switch (UnknownFieldWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        {
                            sb.AppendLine("Unknown Field Detected: Do Nothing (Ignore and Move On)");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        {
                            sb.AppendLine("Unknown Field Detected: Log to the MessageErrors table and move on.");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        {
                            sb.AppendLine("Unknown Field Detected: Treat as FATAL.");
                            break;
                        }
                }




                switch (UnknownSegmentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        {
                            sb.AppendLine("Unknown Segment Detected: Do Nothing (Ignore and Move On)");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        {
                            sb.AppendLine("Unknown Segment Detected: Log to the MessageErrors table and move on.");
                            break;
                        }
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        {
                            sb.AppendLine("Unknown Segment Detected: Treat as FATAL.");
                            break;
                        }
                }

                sb.AppendLine("");

                // The encoder's own report is appended last; it follows the loaded vendor
                // definition when there is one.
                HL7MessageEncoder enc = NewEncoder();

                sb.Append(enc.Report());

                return sb.ToString();

            }
            catch (Exception e)
            {
                sb.AppendLine("System Exception: " + e.Message);
                return sb.ToString();
            }
        }

        #endregion



    }


}
