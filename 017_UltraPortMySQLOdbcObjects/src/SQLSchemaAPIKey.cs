using System;
using System.Data;
using System.Text;
using System.Xml;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// The Schema API.
    /// </summary>
    public class SQLSchemaAPIKey
    {
        /// <summary>
        /// Clears the error buffer and all error related variables.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }

        /// <summary>
        /// True if an exception was captured in the LastException variable and not yet cleared. (Call ClearErrors to reset) 
        /// </summary>
        public bool IsError
        {
            get { return LastException.HasException(); }
            private set { }
        }

        /// <summary>
        /// Returns the last exception message captured. Call ClearErrors to reset.
        /// </summary>
        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }

        /// <summary>
        /// True if the OBDC login credentials provided in the Schema API key should be included with the connection string
        /// </summary>
        public bool UseODBCLogin
        {
            get;
            internal set;
        } = false;

        /// <summary>
        /// Exception handling is performed and stored here
        /// </summary>
        public HTException LastException
        {
            get;
            private set;
        } = new HTException();

        /// <summary>
        /// The APIs ODBC User Login
        /// </summary>
        public string ODBCLogin
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The APIs ODBC User Password
        /// </summary>
        public string ODBCPassword
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// Returns true if this key was enabled to allow CymeTia to update the schema when needed. False if the schema cannot be altered by this component and will throw errrors.
        /// </summary>
        public bool AllowAPIToAlterSchema
        {
            get;
            private set;
        }

        /// <summary>
        /// The profile identifier stored in the API Key.
        /// </summary>
        public string APIProfileID
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets or Sets the padding size used for truncated columns (0 to 15).
        /// </summary>
        public int TruncatedColumnPaddingSize
        {
            get { return UsefulStrings.TruncatedColumnPaddingSize; }
            set
            {
                if (value < 0)
                    UsefulStrings.TruncatedColumnPaddingSize = 0;
                else if (value > 15)
                    UsefulStrings.TruncatedColumnPaddingSize = 15;
                else
                    UsefulStrings.TruncatedColumnPaddingSize = value;
            }
        }

        /// <summary>
        /// The date the API Key expires (60 days after creation).
        /// </summary>
        public DateTime ExpiresOn
        {
            get { return CreatedOn.AddDays(60); }
        }

        /// <summary>
        /// Returns True if the API Key is loaded, valid, not expired and meant for the MySQL ODBC connection.
        /// </summary>
        public bool IsRunnable
        {
            get
            {
                ClearErrors();
                if (APIKeyValue.Length > 0 && DateTime.Now > CheckCreatedOnDateStart && DateTime.Now < ExpiresOn && SchemaType == 2)
                    return true;

                StringBuilder myMessage = new StringBuilder("");
                if (CreatedOn > DateTime.Now)
                {
                    myMessage.Clear();
                    myMessage.Append("This key will not be available until ");
                    myMessage.Append(CreatedOn.ToLongDateString());
                    myMessage.Append(" at " + CreatedOn.ToLongTimeString());
                    LastException.SetException(myMessage.ToString(), "IsRunnable~");
                    return false;
                }

                if (APIKeyValue.Length == 0)
                {
                    LastException.SetException("Invalid API Key", "IsRunnable~");
                    return false;
                }

                if (ExpiresOn < DateTime.Now)
                {
                    LastException.SetException("This API Key expired on " + ExpiresOn.ToLongDateString(), "IsRunnable~");
                    return false;
                }

                if (SchemaType != 2)
                {
                    LastException.SetException("This API is for the MySQL ODBC Connection only. Invalid Schema Type.", "IsRunnable~", 44200);
                    return false;
                }

                LastException.SetException("Unhandled 'IsRunnable' Error", "IsRunnable~");
                return false;
            }
        }

        /// <summary>
        /// Used for quickly creating new Utilities classes
        /// </summary>
        internal VBFunctions oVB = new VBFunctions();

        /// <summary>
        /// An empty database name spot holder. When using ODBC the database name lies within the GUI.
        /// </summary>
        public string Catalog
        {
            get;
            private set;
        } = "";

        private DateTime CheckCreatedOnDateStart
        {
            get;
            set;
        } = DateTime.Now.AddYears(-1);

        private DateTime CheckCreatedOnDateEnd
        {
            get;
            set;
        } = DateTime.Now.AddYears(-1);

        /// <summary>
        /// The identifier of the API Key.
        /// </summary>
        public string APIKeyID
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The XML value of the loaded API Key.
        /// </summary>
        public string APIKeyValue
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// Gets or Sets the desired default command timeout (in seconds) - defaults to 60 seconds if not changed.
        /// </summary>
        public int CommandTimeout
        {
            get;
            set;
        } = 60;

        /// <summary>
        /// The timeout, in seconds, for establishing connections to the SQL Schema. The default value is 30 seconds.
        /// </summary>
        public int ConnectionTimeout
        {
            get;
            internal set;
        } = 30;

        /// <summary>
        /// When the API Key was created
        /// </summary>
        public DateTime CreatedOn
        {
            get;
            private set;
        } = SQLAPIGlobals.UndefinedDateValue;

        /// <summary>
        /// When true, the API will check for duplicate messages First.
        /// </summary>
        public bool CheckForDuplicateMessages
        {
            get;
            set;
        } = true;

        /// <summary>
        /// When true the command timeout is adjusted dynamically by the connector.
        /// </summary>
        public bool UseDynamicCommandTimeOut
        {
            get;
            set;
        } = true;

        /// <summary>
        /// The full name of the SchemaMaster table.
        /// </summary>
        internal string SchemaMasterTableName
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The full name of the MessageManifest table.
        /// </summary>
        internal string MessageManifestTableName
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The full name of the HL7Data table.
        /// </summary>
        internal string HL7DataTableName
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The full name of the MessageErrors table.
        /// </summary>
        internal string MessageErrorsTableName
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The full name of the MessageACKS table.
        /// </summary>
        internal string MessageACKSTableName
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// Controls how data truncation errors are treated while importing messages.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL DataTruncationWarningLevel
        {
            get;
            set;
        } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// Controls how unknown segments are treated while importing messages.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL UnknownSegmentWarningLevel
        {
            get;
            set;
        } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// Controls how unknown fields are treated while importing messages.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL UnknownFieldWarningLevel
        {
            get;
            set;
        } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// Controls how unknown components are treated while importing messages.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL UnknownComponentWarningLevel
        {
            get;
            set;
        } = SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing;

        /// <summary>
        /// Returns the DSN of the ODBC connection used.
        /// </summary>
        public string DatabaseName
        {
            get { return DSN; }
        }

        /// <summary>
        /// The DSN of the ODBC connection used.
        /// </summary>
        public string DSN
        {
            get;
            internal set;
        } = "";

        /// <summary>
        /// Always returns ODBC. The server is defined within the DSN.
        /// </summary>
        public string ServerName
        {
            get { return "ODBC"; }
        }

        /// <summary>
        /// The vendor name parsed from VendorDisplayName. Set at creation of Schema.
        /// </summary>
        public string HL7VendorName
        {
            get;
            private set;
        }

        /// <summary>
        /// The version number parsed from VendorDisplayName. Set at creation of Schema.
        /// </summary>
        public string HL7VendorVersion
        {
            get;
            private set;
        }

        /// <summary>
        /// The instance identifier stored in the API Key.
        /// </summary>
        public string InstanceID
        {
            get;
            private set;
        } = "";

        /// <summary>
        /// The major version of the CymeTia Schema Engine required for running this particular API Key (installer).
        /// </summary>
        public string SchemaEngineVersion
        {
            get;
            private set;
        } = "1.0.0.0";

        /// <summary>
        /// Returns a description of this schema name. Use when you have multiple schemas in a database for clarity.
        /// </summary>
        public string ProfileName
        {
            get;
            private set;
        }

        /// <summary>
        /// When true the database connection will force MyISAM storage engine regardless of platform - invalid option for some MySQL 5.7 and later implementations.
        /// </summary>
        public bool ForceISAMStorage
        {
            get;
            private set;
        }

        /// <summary>
        /// The schema type (platform) this API Key was created for.
        /// </summary>
        public int SchemaType
        {
            get;
            private set;
        }

        /// <summary>
        /// Returns the platform that this API was created for.
        /// </summary>
        public SQLAPIKeyPlatform APIPlatform
        {
            get
            {
                if (SchemaType == 0)
                    return SQLAPIKeyPlatform.SAP_MicrosoftSQLServer;

                if (SchemaType == 1)
                    return SQLAPIKeyPlatform.SAP_MySQLServerNative;

                if (SchemaType == 2)
                    return SQLAPIKeyPlatform.SAP_MySQLServerODBC;

                if (SchemaType == 3)
                    return SQLAPIKeyPlatform.SAP_MSSQLServerODBC;

                return SQLAPIKeyPlatform.SAP_Unknown;
            }
        }

        /// <summary>
        /// The vendor identifier of the schema.
        /// </summary>
        public string SchemaVendorID
        {
            get;
            private set;
        }

        /// <summary>
        /// The prefix used for all tables of the schema.
        /// </summary>
        public string SchemaPrefix
        {
            get;
            private set;
        }

        /// <summary>
        /// The vendor display name in the form "(version) vendor".
        /// </summary>
        public string VendorDisplayName
        {
            get;
            private set;
        }

        /// <summary>
        /// True if a trusted connection should be used.
        /// </summary>
        public bool UseTrustedConnection
        {
            get;
            internal set;
        }

        /// <summary>
        /// True if an Azure connection should be used.
        /// </summary>
        public bool UseAzureConnection
        {
            get;
            internal set;
        }

        /// <summary>
        /// True if segment data is stored in the message manifest table.
        /// </summary>
        public bool StoreSegmentDataInManifest
        {
            get;
            private set;
        }

        /// <summary>
        /// True if the API is allowed to train (extend) the schema tables automatically.
        /// </summary>
        public bool AutoTrain
        {
            get;
            private set;
        }

        #region Properties_SageUpdateVersion1_45

        /// <summary>
        /// When columns map to field numbers that are not known to the vendor, we will populate the C0 column with the field data. Set to false only if you are confident you will not have to manage this issue.
        /// </summary>
        /// <returns></returns>
        internal bool UseC0ColumnsForTruncation()
        {
            if (DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// When true errors caused by mismatched HL7 and table data cause the engine to log the issue to the ERROR table and not copy the message.
        /// </summary>
        /// <returns></returns>
        internal bool LogTruncationToErrors()
        {
            if (DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable)
                return true;
            else
                return false;

        }

        #endregion

        /// <summary>
        /// Returns an SQL Schema API Key class for the APIKeyOrFile provided.
        /// </summary>
        /// <param name="APIKeyOrFile"></param>
        /// <remarks>
        /// An API Key is always required. It is a XML file or string that has been encrypted with Base64.
        /// </remarks>
        public SQLSchemaAPIKey(string APIKeyOrFile)
        {
            Utils = new HTUtilities(oVB);  // Must be after Creating oVB or will cause a NULL exception.
            Refresh(APIKeyOrFile);
            if (IsRunnable == false)
                if (SchemaType == 2)
                    SecondChanceRefresh();
        }

        /// <summary>
        /// If the key is not loaded in the constructor we re-load the schema here and attempt recovery.
        /// </summary>
        private void SecondChanceRefresh()
        {
            try
            {
                if (ServerName.Length == 0) return;
                if (DatabaseName.Length == 0) return;
                if (SchemaPrefix.Length == 0) return;
                SqlServerConnector oTester = new SqlServerConnector();
                oTester.CommandTimeout = CommandTimeout;
                oTester.ServerName = ServerName;
                oTester.DSN = DSN;
                oTester.UseODBCLogin = UseODBCLogin;
                oTester.UseDynamicCommandTimeOut = UseDynamicCommandTimeOut;
                oTester.ODBCPassword = ODBCPassword;
                oTester.ODBCLogin = ODBCLogin;
                oTester.ConnectionTimeout = ConnectionTimeout;
                string sSQL = "Select * From " + SchemaPrefix + "_SchemaMaster;";
                DataTable oData = oTester.OpenSQLDataTable(sSQL, SchemaPrefix + "_SchemaMaster", false);   //NON-STRICT!
                if (oData.Rows.Count > 0)
                {
                    DataView orsLocal = oData.DefaultView;
                    string myTestKey = oVB.StringFromDB(orsLocal[0]["APIKey"]);
                    if (myTestKey.Length > 0) Refresh(myTestKey);
                }
            }
            catch
            {
            }
        }

        #region ClassProperties
        /// <summary>
        /// The helper utilities class - for calling standard utitlies library functions.
        /// </summary>
        public HTUtilities Utils
        {
            get;
            private set;
        }
        #endregion

        #region OTHER_CLASSES - When the API Actions are succinct.
        /// <summary>
        /// Creates and Returns a new HL7Utilities this request is controlled by this API KEY.
        /// </summary>
        /// <returns></returns>
        public HTUtilities NewUtilities()
        {
            return new HTUtilities(oVB);
        }

        #region HL7DateConverter
        /// <summary>
        /// Creates an empty HL7DateConverter.
        /// </summary>
        /// <returns></returns>
        public HL7DateConverter HL7Date()
        {
            return new HL7DateConverter(this);
        }

        /// <summary>
        /// Creates an HL7DateConverter out of a DateTime.
        /// </summary>
        /// <param name="dateValue"></param>
        /// <returns></returns>
        public HL7DateConverter HL7Date(DateTime dateValue)
        {
            return new HL7DateConverter(this, dateValue);
        }

        /// <summary>
        /// Parses the HL7 date value sent here.
        /// </summary>
        /// <param name="dateString"></param>
        /// <returns></returns>
        public HL7DateConverter HL7Date(string dateString)
        {
            HL7DateConverter oRet = new HL7DateConverter(this);
            oRet.ConvertHL7DateString(dateString);
            return oRet;
        }
        #endregion

        /// <summary>
        /// UltraPortBuilder HL7 File Analyzer for parsing HL7 files.
        /// </summary>
        /// <returns></returns>
        public HL7FileAnalyzer NewFileAnalyzer()
        {
            if (IsRunnable == false) return null;
            return new HL7FileAnalyzer(this, NewEncoder());
        }

        /// <summary>
        /// UltraPortBuilder HL7 File Analyzer for parsing HL7 files.
        /// </summary>
        /// <returns></returns>
        /// <remarks>
        /// Use an optional preferredEncoder to provide a custom encoder method for parsing out
        /// </remarks>
        public HL7FileAnalyzer NewFileAnalyzer(HL7MessageEncoder PreferredEncoder)
        {
            if (IsRunnable == false) return null;
            return new HL7FileAnalyzer(this, PreferredEncoder);
        }

        /// <summary>
        /// Returns an HL7Message class instance that uses the same HL7MessageEncoder instance (and therefore the same) as your current vendor mapping definition. Call NewEncoder() to define a message encoder instance without a definition.
        /// </summary>
        /// <returns></returns>
        public HTSQLHL7Message NewHL7Message()
        {
            if (IsRunnable == false) return null;
            HTSQLHL7Message hlOut = new HTSQLHL7Message(this, NewEncoder());
            return hlOut;
        }

        /// <summary>
        /// Returns an HL7Message class instance that uses the same preferredEncoder instance as you specify in this request.
        /// </summary>
        /// <returns></returns>
        public HTSQLHL7Message NewHL7Message(HL7MessageEncoder preferredEncoder)
        {
            if (IsRunnable == false) return null;
            if (preferredEncoder == null)
                return new HTSQLHL7Message(this, NewEncoder());

            HTSQLHL7Message hlOut = new HTSQLHL7Message(this, preferredEncoder);
            return hlOut;
        }

        /// <summary>
        /// Returns an HL7Message class instance that uses the same preferredEncoder instance as you specify in this request. Supply a valid formed HL7 message to load it instantly.
        /// </summary>
        /// <returns></returns>
        public HTSQLHL7Message NewHL7Message(string fullyFormedHL7Message, HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable == false) return null;
            HTSQLHL7Message hlOut;
            if (preferredEncoder == null)
                hlOut = new HTSQLHL7Message(this, NewEncoder());
            else
                hlOut = new HTSQLHL7Message(this, preferredEncoder);

            if (!string.IsNullOrEmpty(fullyFormedHL7Message))
                hlOut.LoadHL7MessageString(fullyFormedHL7Message);

            return hlOut;
        }

        private void LoadMyVendorDef(string vendorXML)
        {
            if (vendorXML.Length > 0)
            {
                _VendorDefinition = new HL7DefinitionData(this, false);
                if (_VendorDefinition.OpenVendorReal(vendorXML))
                {
                    _VendorDefinition.AllowVendorRefresh = false;
                    return;
                }
            }
            var x = VendorDefinition;   // Load current active map if you can..
            ClearErrors();
        }

        private HL7DefinitionData _VendorDefinition;

        /// <summary>
        /// Your Vendor Definition Class.
        /// </summary>
        /// <returns></returns>
        public HL7DefinitionData VendorDefinition
        {
            get
            {
                try
                {
                    if (_VendorDefinition != null)
                        if (_VendorDefinition.IsLoaded)
                            return _VendorDefinition;
                    _VendorDefinition = new HL7DefinitionData(this, true);
                    _VendorDefinition.AllowVendorRefresh = false;  // no auto-update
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

        /// <summary>
        /// Returns an HL7DefinitionData structure loaded from the Schema tables or a completely empty object.
        /// </summary>
        /// <param name="loadFromSchemaTables">When true the values are loaded from the Schema Tables</param>
        /// <returns></returns>
        public HL7DefinitionData NewDefinitionDataClass(bool loadFromSchemaTables = true)
        {
            if (IsRunnable == false) return null;
            return new HL7DefinitionData(this, loadFromSchemaTables);
        }

        /// <summary>
        /// Loads an existing vendor definition from a file.
        /// </summary>
        /// <param name="xmlStringOrFileName"></param>
        /// <returns></returns>
        public HL7DefinitionData NewDefinitionDataClass(string xmlStringOrFileName)
        {
            if (IsRunnable == false) return null;
            return new HL7DefinitionData(this, xmlStringOrFileName);
        }

        /// <summary>
        /// Returns a new HL7StringAnalyzer for use in parsing incoming HL7 messages.
        /// </summary>
        /// <returns></returns>
        public HL7StringAnalyzer NewHL7StringAnalyzer(HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable == false) return null;
            if (preferredEncoder == null)
                return new HL7StringAnalyzer(this, "", NewEncoder());
            else
                return new HL7StringAnalyzer(this, "", preferredEncoder);
        }

        /// <summary>
        /// Instantiates a new HL7StringAnalyzer instance with a preferred encoder (optional) and preinitialized hl7 message (optional)
        /// </summary>
        /// <param name="hl7String"></param>
        /// <param name="preferredEncoder"></param>
        /// <returns></returns>
        public HL7StringAnalyzer NewHL7StringAnalyzer(string hl7String, HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable == false) return null;
            if (preferredEncoder == null)
                return new HL7StringAnalyzer(this, hl7String, NewEncoder());
            else
                return new HL7StringAnalyzer(this, hl7String, preferredEncoder);
        }

        /// <summary>
        /// Returns a new Encoder with the default vendor definition included (regardless of API Options). Use properties HL7DataCompression and HL7DataSource to set behavior.
        /// </summary>
        /// <returns></returns>
        public HL7MessageEncoder NewEncoder()
        {
            if (VendorDefinition.IsLoaded)
                return VendorDefinition.VendorMessageEncoder;
            HL7MessageEncoder vME = new HL7MessageEncoder(this);
            return vME;
        }
        #endregion

        /// <summary>
        /// Returns a new software control object for direct database access.
        /// </summary>
        /// <returns></returns>
        public SqlServerConnector NewSchemaConnector()
        {
            try
            {
                if (IsRunnable == false) return null;
                return new SqlServerConnector(this)
                {
                    CommandTimeout = CommandTimeout,
                    ServerName = ServerName,
                    DSN = DSN,
                    UseODBCLogin = UseODBCLogin,
                    UseDynamicCommandTimeOut = UseDynamicCommandTimeOut,
                    ODBCPassword = ODBCPassword,
                    ODBCLogin = ODBCLogin,
                    ConnectionTimeout = ConnectionTimeout
                };
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SchemaConnector()", 41001);
                return null;
            }
        }

        /// <summary>
        /// Creates a new SQLSchema Info class for interrogating the datasource structure.
        /// </summary>
        /// <returns></returns>
        public UPSInfo NewSQLSchemaInfo()
        {
            if (IsRunnable == false) return null;
            return new UPSInfo(this);
        }

        public DBSchema NewSchemaNavigator()
        {
            if (IsRunnable == false) return null;
            return new DBSchema(this);
        }

        /// <summary>
        /// Returns a new controller class for writing data into the schema.
        /// </summary>
        /// <param name="preferredEncoder">(Optional)declares the CymeTia Data Encoder instance to use for the initial mapping of the message to be writted to the database.</param>
        /// <returns></returns>
        internal SQLHL7Importer NewHL7Importer(HL7MessageEncoder preferredEncoder = null)
        {
            if (IsRunnable == false) return null;
            if (preferredEncoder == null)
                return new SQLHL7Importer(this, NewEncoder());
            else
                return new SQLHL7Importer(this, preferredEncoder);
        }

        /// <summary>
        /// This method is the front line of protection against corrupted database data returning the csDBNull value.
        /// </summary>
        /// <param name="oDataColumnValue"></param>
        /// <returns></returns>
        internal string DBString(object oDataColumnValue)
        {
            return oVB.StringFromDB(oDataColumnValue);
        }
        #region UPDATE_API_KEY_ETC

        /// <summary>
        /// &bull;Returns True if the API Key was successfully updated with the schema profile values of the associated database.
        /// </summary>
        /// <returns></returns>
        public bool UpdateAPIKey()
        {
            SqlServerConnector oSQLCon = null;
            try
            {
                if (IsRunnable == false) return false;

                oSQLCon = new SqlServerConnector(this);
                string sSQL = "Select APIKey From " + SchemaPrefix + "_SchemaMaster";

                if (oSQLCon.OpenConnection() == false)
                {
                    LastException.SetException(oSQLCon.LastException.Copy());
                    oSQLCon.CloseConnection();
                    return false;
                }

                DataSet oDataSet = oSQLCon.OpenSQLQuery(sSQL, "SCHAMEMASTER", false);
                if (oDataSet.Tables.Count == 0)
                {
                    LastException.SetException(oSQLCon.LastException.Copy());
                    if (IsError == false)
                    {
                        LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520098);
                    }
                    oSQLCon.CloseConnection();
                    return false;
                }

                DataTable oTable = oDataSet.Tables[0];
                int rowCount = oTable.Rows.Count;
                if (rowCount != 1)
                {
                    if (rowCount < 1)
                    {
                        LastException.SetException("No data returned for the API Key", "UpdateAPIKey()", 520091);
                        oSQLCon.CloseConnection();
                        return false;
                    }
                    else if (rowCount > 1)
                    {
                        LastException.SetException("Unexpected data returned for the API Key", "UpdateAPIKey()", 520041);
                        oSQLCon.CloseConnection();
                        return false;
                    }
                }

                DataView orsLocal = oTable.DefaultView;
                string sAPIKey = oVB.StringFromDB(orsLocal[0]["APIKey"]);

                SQLSchemaAPIKey oAPIKey = new SQLSchemaAPIKey(sAPIKey);

                oSQLCon.CloseConnection();

                if (oAPIKey.IsRunnable == false)
                {
                    LastException.SetException("APIKey Value is not runnable!", "UpdateAPIKey()", 51331);
                    return false;
                }

                return Refresh(sAPIKey);
            }
            catch (Exception ex)
            {
                if (oSQLCon != null)
                    oSQLCon.CloseConnection();
                LastException.SetException(ex.Message, "UpdateAPIKey()", 60098);
                return false;
            }
        }

        /// <summary>
        /// Exports the API Key to a file.
        /// </summary>
        /// <param name="fileName">The explicit location of the file to create. If the file already exists and overWrite is false then the method fails. Give your file a .keyi extension and keep the file encrypted and safe.</param>
        /// <param name="overWrite">(Optional) Defaults to TRUE. Overwrites an existing file with the same name.</param>
        /// <returns></returns>
        public bool ExportAPIKey(string fileName, bool overWrite = true)
        {
            try
            {
                if (IsRunnable == false) return false;
                if (string.IsNullOrEmpty(fileName))
                {
                    LastException.SetException("Missing File Name", "ExportAPIKey()", 294875);
                    return false;
                }

                if (overWrite == false)
                {
                    if (System.IO.File.Exists(fileName))
                    {
                        LastException.SetException("File already exists [" + fileName + "]", "ExportAPIKey()", 294875);
                        return false;
                    }
                }
                HTXml oXML = new HTXml();
                if (oXML.OpenFromString(APIKeyValue) == false)
                {
                    LastException.SetException(oXML.LastException);
                    return false;
                }
                return oXML.Save(fileName, overWrite);
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "ExportAPIKey()", 177401);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Refreshes all API Key Class items with the keyXML provided.
        /// </summary>
        /// <param name="APIKeyOrFile"></param>
        /// <returns></returns>
        /// <remarks>
        /// APIKeyOrFile can be a XML string or the location of the file to open. Multiple keys cannot be supplied at this time.
        /// </remarks>
        #region SCHEMAAPI

        public bool Refresh(string APIKeyOrFile)
        {
            //'So lets clear some things out
            ClearErrors();
            try
            {
                HTXml oKeyXML = new HTXml();
                HTXml oMyXML = new HTXml();
                APIKeyValue = "";
                if (_VendorDefinition != null)
                {
                    _VendorDefinition.Clear();
                    _VendorDefinition = null;
                }

                //'So lets do it
                CreatedOn = DateTime.Now.AddDays(-180);
                if (APIKeyOrFile.Length == 0)
                {
                    LastException.SetException(
                        "Invalid parameter [APIKeyOrFile]", "Refresh()");
                    return false;
                }

                if (APIKeyOrFile.IndexOf("<SQLAPI") == 0)
                {
                    if (oKeyXML.OpenFromString(APIKeyOrFile) == false)
                    {
                        LastException.SetException(
                            "Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33111);
                        return false;
                    }
                }
                else
                {
                    if (oKeyXML.OpenFromFile(APIKeyOrFile) == false)
                    {
                        LastException.SetException(
                            "Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33122);
                        return false;
                    }
                }

                if (oKeyXML.IsLoaded == false)
                {
                    LastException.SetException(
                        "Unhandled Refresh Error myKeyXML not loaded.", "Refresh()", 33122);
                    return false;
                }

                // Save off the vendor map if there is one..
                XmlElement oElement = oKeyXML.GetRootElement();
                string vendorMapXML = "";

                if (oElement.HasChildNodes)
                {
                    XmlNode oNode = oElement.ChildNodes[0];
                    if (oNode.Name == "CYMETIA_VENDOR")
                        vendorMapXML = oNode.OuterXml;
                }

                oKeyXML.ClearErrors();
                string apiCreationDate;
                string key = oKeyXML.GetAttribute(oElement, "KEY", "");
                if (oKeyXML.LastException.HasException())
                {
                    LastException.SetException("XML Error" + oKeyXML.LastError(), "Refresh()", 33114);
                    return false;
                }
                oKeyXML.ClearErrors();
                string createString = oKeyXML.GetAttribute(oElement, "CREATED", "NNN");
                if (oKeyXML.LastException.HasException())
                {
                    LastException.SetException("XML Error Parsing date value " + oKeyXML.LastError(), "Refresh()", 33114);
                    return false;
                }

                if (DateTime.TryParse(createString, out DateTime myVal) == false)
                {
                    LastException.SetException("Error Parsing date value: " + createString, "Refresh()", 33104);
                    return false;
                }

                myVal = DateTime.Parse(createString);

                APIKeyID = oKeyXML.GetAttribute(oElement, "ID", "");
                InstanceID = oKeyXML.GetAttribute(oElement, "INSTANCE", "");
                apiCreationDate = myVal.Day.ToString() + oVB.Make10Chars(APIKeyID.ToUpper()) +
                    myVal.Month.ToString();

                //'Decrypt 
                string decryptedKey = oVB.SQLAPI_Decrypt(key, apiCreationDate);
                //'Use the decrypted info
                if (oMyXML.OpenFromString(decryptedKey) == false)
                {
                    LastException.SetException(
                        "Invalid API Key Value", "Refresh()", 33102);
                    return false;
                }

                oElement = oMyXML.GetRootElement();
                if (oMyXML.GetAttribute(oElement, "INSTANCE", "") != InstanceID)
                {
                    LastException.SetException("Invalid Key XML (Error: 44399)", "Refresh()", 33103);
                    return false;
                }

                if (oMyXML.GetAttribute(oElement, "APICREATED", "") != createString)
                {
                    LastException.SetException("Invalid Key XML (Error: 44301)", "Refresh()", 33104);
                    return false;
                }

                //'So load in the right values
                // Make sure we're on the right engine!!!
                SchemaEngineVersion = oMyXML.GetAttribute(oElement, "SCHEMAENGINEVERSION", "1.0.0.0");

                CreatedOn = DateTime.Parse(createString);
                DateTime myDate = CreatedOn;
                CheckCreatedOnDateStart = myDate.AddDays(-1);

                myDate = CreatedOn;
                CheckCreatedOnDateEnd = myDate.AddDays(65);

                APIProfileID = oMyXML.GetAttribute(oElement, "PROFILEID", "");
                ProfileName = oMyXML.GetAttribute(oElement, "PROFILENAME", "");
                SchemaPrefix = oMyXML.GetAttribute(oElement, "SCHEMAPREFIX", "");
                SchemaType = int.Parse(oMyXML.GetAttribute(oElement, "SCHEMATYPE", "-1"));
                if (SchemaType != 2)
                {
                    LastException.SetException("Invalid API Key. This API is for the MySQL ODBC connection only", "Refresh()", 86634);
                    return false;
                }

                DSN = oMyXML.GetAttribute(oElement, "DSN", "");
                Catalog = oMyXML.GetAttribute(oElement, "CATALOG", "");

                UseODBCLogin = bool.Parse(oMyXML.GetAttribute(oElement, "USEODBCLOGIN", ""));
                if (UseODBCLogin == false)
                {
                    ODBCLogin = "";
                    ODBCPassword = "";
                }
                else
                {
                    ODBCLogin = oMyXML.GetAttribute(oElement, "ODBCLOGIN", "");
                    string myPass = oMyXML.GetAttribute(oElement, "ODBCPASSWORD", "");
                    if (myPass.Length == 0)
                        ODBCPassword = "";
                    else
                        ODBCPassword = oVB.DecodeBase64(myPass);

                }

                StoreSegmentDataInManifest = bool.Parse(oMyXML.GetAttribute(oElement, "STORESEGMENTDATA", "False"));
                AutoTrain = bool.Parse(oMyXML.GetAttribute(oElement, "AUTOTRAIN", "True"));
                ForceISAMStorage = bool.Parse(oMyXML.GetAttribute(oElement, "FORCEMYISAM", "True"));
                AllowAPIToAlterSchema = bool.Parse(oMyXML.GetAttribute(oElement, "ALLOWAPITOALTERSCHEMA", "false"));
                SchemaVendorID = oMyXML.GetAttribute(oElement, "SCHEMAVENDORID", "");
                ParseVendorName(oMyXML.GetAttribute(oElement, "VENDORDISPLAYNAME", "(000) Unknown"));
                ConnectionTimeout = int.Parse(oMyXML.GetAttribute(oElement, "DB_CONNECTIONTIMEOUT", "30"));

                if (AutoTrain == false)
                {
                    DataTruncationWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(oMyXML.GetAttribute(oElement,
                        "WARN_DATATRUNCATION", "-1"));

                    UnknownSegmentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(oMyXML.GetAttribute(oElement,
                        "WARN_UNKNOWNSEGMENT", "-1"));

                    UnknownFieldWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(oMyXML.GetAttribute(oElement,
                        "WARN_MISSINGFIELDS", "-1"));

                    UnknownComponentWarningLevel = (SQL_IMPORTAPIWARNINGLEVEL)int.Parse(oMyXML.GetAttribute(oElement,
                        "WARN_MISSINGCOLUMNS", "-1"));
                }
                else
                {
                    DataTruncationWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownSegmentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownFieldWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    UnknownComponentWarningLevel = SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
                    AllowAPIToAlterSchema = true;
                }

                MessageACKSTableName = SchemaPrefix + "_MessageACKS";
                SchemaMasterTableName = SchemaPrefix + "_SchemaMaster";
                MessageManifestTableName = SchemaPrefix + "_MessageManifest";
                HL7DataTableName = SchemaPrefix + "_HL7Data";
                MessageErrorsTableName = SchemaPrefix + "_MessageErrors";

                APIKeyValue = oKeyXML.Value;

                LoadMyVendorDef(vendorMapXML);

                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "Refresh()", 301120);
                return false;
            }
        }

        #endregion

        /// <summary>
        /// Returns True if the server connection is active and the Database can be connected to with the provided login credentials.
        /// </summary>
        /// <returns></returns>
        public bool TestDatabaseConnection()
        {
            try
            {
                if (IsRunnable == false) return false;
                SqlServerConnector mySchemaCon = NewSchemaConnector();
                if (mySchemaCon.VerifyConnection())
                {
                    mySchemaCon.CloseConnection();
                    return true;
                }
                LastException.SetException(mySchemaCon.LastException);
                return false;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "TestDatabaseConnection()", 43310);
                return false;
            }

        }

        /// <summary>
        /// &bull;Returns FALSE if the segment name provided is not a valid 3 character segment name.
        /// </summary>
        /// <param name="segmentName"></param>
        /// <returns></returns>
        public bool IsValidHL7SegmentName(string segmentName)
        {
            return oVB.IsValidHL7SegmentName(segmentName);
        }

        /// <summary>
        /// Creates the VendorDisplayName value from the CymeTiaVendorName and VendorVersion after cleaning up and validating the data
        /// </summary>
        private void ParseVendorName(string sVendor)
        {
            try
            {
                if (sVendor.Length <= 4)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }

                int idx = oVB.InStr(sVendor, ")", false);
                string version = oVB.Mid(sVendor, 1, idx);
                string vendor = oVB.Mid(sVendor, idx + 1).Trim();
                version = oVB.Replace(version, "(", "");
                version = oVB.Replace(version, ")", "");
                version = version.Trim();
                vendor = vendor.Trim();

                if (version.Length == 0)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }
                if (vendor.Length == 0)
                {
                    VendorDisplayName = sVendor;
                    HL7VendorName = "Error Parsing";
                    HL7VendorVersion = "0.0.0";
                    return;
                }

                VendorDisplayName = sVendor;
                HL7VendorName = vendor;
                HL7VendorVersion = version;
            }
            catch
            {
                VendorDisplayName = sVendor;
                HL7VendorName = "Error Parsing";
                HL7VendorVersion = "0.0.0";
            }
        }

        /// <summary>
        /// Gathers useful information and returns it as a plain text list of items.
        /// </summary>
        /// <returns></returns>
        public string Report()
        {
            StringBuilder myRet = new StringBuilder("");

            try
            {
                myRet.AppendLine("--------UltraPort SQL Schema API--------");

                switch (APIPlatform)
                {
                    case SQLAPIKeyPlatform.SAP_MicrosoftSQLServer:
                        myRet.AppendLine("Platform: Microsoft SQL Server");
                        break;
                    case SQLAPIKeyPlatform.SAP_MySQLServerODBC:
                        myRet.AppendLine("Platform: MySQL (ODBC Connection)");
                        break;
                    case SQLAPIKeyPlatform.SAP_MySQLServerNative:
                        myRet.AppendLine("Platform: MySQL (Native Connection)");
                        break;
                    default:
                        myRet.AppendLine("Platform: Unknown");
                        break;
                }

                if (IsRunnable)
                {
                    myRet.AppendLine("IsRunnable: " + oVB.YesNo(IsRunnable));
                    SqlServerConnector oTester = NewSchemaConnector();
                    if (oTester.VerifyConnection())
                        myRet.AppendLine("Database Connection: Verified");
                    else
                        myRet.AppendLine("Database Connection: Failed - " + oTester.LastError);

                    oTester.CloseConnection();
                }
                else
                {
                    myRet.AppendLine("IsRunnable: NO! Some report data may be unavailable.");
                    myRet.AppendLine("Last Error: " + LastError);
                }

                myRet.AppendLine("Key Expires: " + ExpiresOn.ToLongDateString());

                myRet.AppendLine("Running in MS Windows: " + oVB.YesNo(Utils.InMSWindows));
                if (AutoTrain == true)
                {
                    myRet.AppendLine("API Is Allowed to AutoTrain Schema Tables: " + oVB.YesNo(AutoTrain));
                }
                else
                {
                    myRet.AppendLine("API Is Allowed to Alter Schema Tables: " + oVB.YesNo(AllowAPIToAlterSchema));
                }

                myRet.AppendLine("Application Folder: " + Utils.ApplicationPath);
                myRet.AppendLine("Schema Engine Version: " + SchemaEngineVersion);
                myRet.AppendLine("Schema Profile Name: " + ProfileName);
                myRet.AppendLine("Schema Prefix: " + SchemaPrefix);
                myRet.AppendLine("Server: ODBC");
                myRet.AppendLine("System DSN: " + DatabaseName);
                myRet.AppendLine("Catalog (Database): " + Catalog);
                myRet.AppendLine("Vendor Definition Name: " + VendorDefinition.VendorName);
                myRet.AppendLine("Vendor Definition Version: " + VendorDefinition.VendorVersion);
                myRet.AppendLine("");
                myRet.AppendLine("----Importing Messages----");
                myRet.AppendLine("Check for Duplicate Messages: " + oVB.YesNo(CheckForDuplicateMessages));
                myRet.AppendLine("Store Segment Data in Message Manifest Table: " + oVB.YesNo(StoreSegmentDataInManifest));

                switch (DataTruncationWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        myRet.AppendLine("On Truncation Errors: Do Nothing (Ignore and Truncate Data)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        myRet.AppendLine("On Truncation Errors: Place raw field data in the C0 column.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        myRet.AppendLine("On Truncation Errors: Truncate Data and log to the MessageErrors table.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        myRet.AppendLine("On Truncation Errors: Treat as FATAL.");
                        break;
                }

                switch (UnknownComponentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        myRet.AppendLine("Unknown Component Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0:
                        myRet.AppendLine("Unknown Component Detected: Place raw field data in the C0 column.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        myRet.AppendLine("Unknown Component Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        myRet.AppendLine("Unknown Component Detected: Treat as FATAL.");
                        break;
                }

                switch (UnknownFieldWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        myRet.AppendLine("Unknown Field Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        myRet.AppendLine("Unknown Field Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        myRet.AppendLine("Unknown Field Detected: Treat as FATAL.");
                        break;
                }

                switch (UnknownSegmentWarningLevel)
                {
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLDoNothing:
                        myRet.AppendLine("Unknown Segment Detected: Do Nothing (Ignore and Move On)");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLAddToWarningTable:
                        myRet.AppendLine("Unknown Segment Detected: Log to the MessageErrors table and move on.");
                        break;
                    case SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal:
                        myRet.AppendLine("Unknown Segment Detected: Treat as FATAL.");
                        break;
                }

                myRet.AppendLine("----Default Message Encoder----");
                HL7MessageEncoder myEncoder = NewEncoder();
                myRet.Append(myEncoder.Report());

                return myRet.ToString();
            }
            catch (Exception ex)
            {
                myRet.AppendLine("System Exception: " + ex.Message);
                return myRet.ToString();
            }
        }
    }
}
