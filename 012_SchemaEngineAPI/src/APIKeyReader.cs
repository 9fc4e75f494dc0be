/*
 * Loads an API key, given either as XML text starting with "<SQLAPI" or as a path to an XML file,
 * and exposes the settings it carries as read-only properties. The constructor loads nothing
 * unless the controller's EULA flag is set; otherwise it calls Refresh. Refresh takes the root's
 * first child as vendor definition XML and decrypts the root's KEY attribute into a profile, using
 * a pass key built from the CREATED date and the ID. It then checks the profile against the outer
 * key and copies its settings. SchemaType drives APIPlatform and IsReadable, which gate
 * GetVendorDefinition and Report. Failures are recorded in LastException rather than thrown, so
 * callers check IsError after each call.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using UltraPortHL7FW462;

namespace SchemaEngineAPI
{
    public class APIKeyReader
    {
        /// <summary>
        /// Resets the message, method and number of the shared LastException record.
        /// </summary>
        public void ClearErrors() { this.LastException.Clear(); }
        /// <summary>
        /// True only while LastException holds a non-empty message; a number or method on its own
        /// does not count as an error.
        /// </summary>
        public Boolean IsError { get { return (this.LastException.HasException()); } private set { } }
        public String LastError { get { return (this.LastException.ExceptionMessage); } }
        /// <summary>
        /// One record for the reader's lifetime, overwritten by each failure; a successful Refresh
        /// clears it before returning true.
        /// </summary>
        public APIException LastException { get; private set; } = new APIException();

        /// <summary>
        /// Helper instance used for the key decryption and encryption, the string handling in
        /// ParseVendorName and the Yes/No and path text in Report.
        /// </summary>
        internal VBSFunctions oVB = new VBSFunctions();

        /// <summary>
        /// Outer XML of the key root's first child; it stays empty when the root has no children or
        /// Refresh fails before reaching that step.
        /// </summary>
        public String VendorDefinitionXML { get; private set; } = "";
        public String ProfileXML { get; private set; } = "";
        public String APIKeyID { get; private set; } = "";
        /// <summary>
        /// Starts as true and is replaced by the profile's ALLOWAPITOALTERSCHEMA value; the
        /// auto-training rewrite in Refresh does not change this property.
        /// </summary>
        public Boolean AllowAPIToAlterSchema { get; private set; } = true;
        /// <summary>
        /// Key XML as held after Refresh, including a re-encrypted KEY attribute when the
        /// auto-training rewrite ran.
        /// </summary>
        public String APIKeyValue { get; private set; } = "";
        public String InstanceID { get; private set; } = "";
        public String APIProfileID { get; private set; }
        public String ServerName { get; private set; }
        public String DatabaseName { get; private set; }
        public String DSN { get; private set; }
        public String SchemaEngineVersion { get; private set; } = "1.0.0.0";
        /// <summary>
        /// -1 until a profile supplies a value; the catch path in Refresh resets it to -1.
        /// </summary>
        public int SchemaType { get; private set; } = -1;
        public String HL7VendorName { get; private set; }
        public String HL7VendorVersion { get; private set; }
        public String SchemaVendorID { get; private set; }
        public String ProfileName { get; private set; }
        public String SchemaPrefix { get; private set; }
        public String VendorDisplayName { get; private set; }
        public Boolean AutoTrain { get; private set; }
        /// <summary>
        /// Maps SchemaType 0 to 3 onto a platform, e.g. 2 gives SAP_MySQLServerODBC; any other
        /// value gives SAP_Unknown.
        /// </summary>
        public APIKeyPlatform APIPlatform
        {
            get
            {
                if (this.SchemaType == 0) return APIKeyPlatform.SAP_MicrosoftSQLServer;
                if (this.SchemaType == 1) return APIKeyPlatform.SAP_MySQLServerNative;
                if (this.SchemaType == 2) return APIKeyPlatform.SAP_MySQLServerODBC;
                if (this.SchemaType == 3) return APIKeyPlatform.SAP_MSSQLServerODBC;

                return APIKeyPlatform.SAP_Unknown;
            }
        }

        /// <summary>
        /// Refresh's bool result is not passed on, so callers learn the outcome from IsError or
        /// IsReadable.
        /// </summary>
        public APIKeyReader(string ApiKeyOrFileName, UltraPortHL7Controller oController)
        {
            // Without the EULA flag, error 430040 is set and no key is read, so SchemaType stays
            // -1 and IsReadable is false.
            if(!oController.IAgreeToTheEULA)
            {
                LastException.SetException("Invalid object settings.", "Constructor~", 430040);
                return;
            }
            this.Refresh(ApiKeyOrFileName);
        }

        /// <summary>
        /// Set only as the last step of a successful Refresh; it is null before that and after any
        /// failed Refresh.
        /// </summary>
        public HL7DefinitionData VendorDefinition { get; private set; }

        /// <summary>
        /// Depends only on SchemaType being 0 to 3. An early-return failure in Refresh leaves
        /// SchemaType at its previous value, whereas the catch path resets it.
        /// </summary>
        public Boolean IsReadable
        {
            get
            {
                if (this.APIPlatform == APIKeyPlatform.SAP_Unknown) return false;

                return true;
            }
        }
        
        /// <summary>
        /// Builds a new HL7DefinitionData from the stored XML on each call, separate from the
        /// instance held in VendorDefinition.
        /// </summary>
        public HL7DefinitionData GetVendorDefinition()
        {
            
            if(!IsReadable)
            {
                this.LastException.SetException("API Key is not readable", "VendorDefinition()", 43300);
                return null;
            }

            return new HL7DefinitionData(this, this.VendorDefinitionXML);
        }

        public HL7MessageEncoder NewEncoder()
        {
            // Reuses the encoder of the definition built by Refresh when that definition reports
            // IsLoaded; otherwise it creates a fresh encoder tied to this reader.
            if (this.VendorDefinition != null && this.VendorDefinition.IsLoaded) return this.VendorDefinition.VendorMessageEncoder;

            return new HL7MessageEncoder(this);
        }
          

        internal Boolean Refresh(String APIKeyOrFile)
        {
            ///<summary>
            ///--------------------------------------------
            ///This method loads an XML API Key or a Key File.
            ///Either send the XML API Key starting with the tag [SQLAPI]
            ///or send a KeyFile = Full path to the XML file holding the key.
            ///--------------------------------------------
            /// if the parameter is empty an error is returned.
            ///--------------------------------------------
            /// this method loads the parameters from the key and set class variables accordingly
            /// </summary>

            try
            {
                ///Clear out all the old loaded values.
                this.VendorDefinition = null;
                // Cleared first so that a failure later in this method leaves no vendor definition
                // from an earlier load.
                this.VendorDefinitionXML = "";

                APIXml myKeyXML = new APIXml();
                APIXml myProfileXML = new APIXml();
                // A null argument throws at the Length check below, and the catch then records
                // error 55002.
                this.APIKeyValue = "";

                // --------------------------------------------
                // Determine if you are loading a file or string
                // --------------------------------------------
                if (APIKeyOrFile.Length == 0)
                {
                    this.LastException.SetException("Invalid parameter [APIKeyOrFile]", "Refresh()");
                    return false;
                }

                // Only text that begins exactly with "<SQLAPI" is parsed as XML. A value with
                // leading whitespace is treated as a file name, and unless such a file exists it
                // fails with 33122.
                if (APIKeyOrFile.IndexOf("<SQLAPI") == 0) // You are sending an XML Key
                {
                    if (!myKeyXML.OpenFromString(APIKeyOrFile))
                    {
                        this.LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33111);
                        return false;
                    }
                }
                else if (!myKeyXML.OpenFromFile(APIKeyOrFile))
                {
                    this.LastException.SetException("Invalid XML parameter [APIKeyOrFile]", "Refresh()", 33122);
                    return false;
                }

                // Both open methods set IsLoaded on success, so this branch only fires if they
                // returned true without loading.
                if (!myKeyXML.IsLoaded)
                {
                    this.LastException.SetException("Unhandled Refresh Error myKeyXML not loaded.", "Refresh()", 33122);
                    return false;
                }

                // -------------
                // load variables
                // -------------
                XmlElement xRoot = myKeyXML.GetRootElement();

                // Only the first child is kept as the vendor definition; any further children of
                // the root are ignored.
                if (xRoot.HasChildNodes)
                {
                    XmlNode iNode = xRoot.ChildNodes[0];
                    this.VendorDefinitionXML = iNode.OuterXml;
                }

                // Errors are cleared before each read so that the check after it sees only a
                // failure from that read. A missing attribute is not a failure; GetAttribute
                // simply returns the default.
                myKeyXML.ClearErrors();

                String sKey = myKeyXML.GetAttribute(xRoot, "KEY", "");

                if (myKeyXML.LastException.HasException())
                {
                    this.LastException.SetException("XML Error" + myKeyXML.LastError(), "Refresh()", 33114); return false;
                }

                myKeyXML.ClearErrors();

                // A missing CREATED yields "NNN", which fails TryParse below with error 33104.
                String sCreated = myKeyXML.GetAttribute(xRoot, "CREATED", "NNN");
                
                if (myKeyXML.LastException.HasException())
                {
                    this.LastException.SetException("XML Error Parsing date value " + myKeyXML.LastError(), "Refresh()", 33114); return false;
                }
                DateTime dtCreated;

                // Parsed with the current culture; the parsed date feeds only the pass key, while
                // the raw text is used for the APICREATED check.
                if (!DateTime.TryParse(sCreated, out dtCreated))
                {
                    this.LastException.SetException("Error Parsing date value: " + sCreated, "Refresh()", 33104); return false;
                }

                dtCreated = DateTime.Parse(sCreated);

                this.APIKeyID = myKeyXML.GetAttribute(xRoot, "ID", "");
                this.InstanceID = myKeyXML.GetAttribute(xRoot, "INSTANCE", "");

                // The pass key is the day number, then Make10Chars of the upper-cased ID, then the
                // month number. For day 5 and month 3 it is "5" + that text + "3", with no leading
                // zeros because int ToString is used.
                String sPassKey = dtCreated.Day.ToString() + oVB.Make10Chars(APIKeyID.ToUpper()) + dtCreated.Month.ToString();

                String sProfileValue = this.oVB.SQLAPI_Decrypt(sKey, sPassKey);

                // A KEY that does not decrypt to well-formed XML under this pass key fails here
                // with 33102.
                if (!myProfileXML.OpenFromString(sProfileValue))
                {
                    this.LastException.SetException("Invalid API Key Value", "Refresh()", 33102); return false;
                }

                xRoot = myProfileXML.GetRootElement();

                // Exact, case-sensitive string comparison ties the decrypted profile to the outer
                // key's INSTANCE; a missing attribute compares as empty.
                if (myProfileXML.GetAttribute(xRoot, "INSTANCE", "") != this.InstanceID)
                {
                    this.LastException.SetException("Invalid Key XML (Error: 44399)", "Refresh()", 33103); return false;
                }

                // Compared against the raw CREATED text, not the parsed date, so both attributes
                // must be written identically.
                if (myProfileXML.GetAttribute(xRoot, "APICREATED", "") != sCreated)
                {
                    this.LastException.SetException("Invalid Key XML (Error: 44301)", "Refresh()", 33104); return false;
                }

                this.ServerName = myProfileXML.GetAttribute(xRoot, "DB_SERVERNAME", "");
                this.DatabaseName = myProfileXML.GetAttribute(xRoot, "DB_DATABASENAME", "");
                this.DSN = myProfileXML.GetAttribute(xRoot, "DSN", "");
                this.APIProfileID = myProfileXML.GetAttribute(xRoot, "PROFILEID", "");
                // bool.Parse accepts only "True" or "False" in any letter case; other text throws
                // and ends in the catch with 55002. int.Parse for SCHEMATYPE below behaves the
                // same way.
                this.AutoTrain = bool.Parse(myProfileXML.GetAttribute(xRoot, "AUTOTRAIN", "True"));
                this.AllowAPIToAlterSchema = bool.Parse(myProfileXML.GetAttribute(xRoot, "ALLOWAPITOALTERSCHEMA", "true"));
                this.ProfileName = myProfileXML.GetAttribute(xRoot, "PROFILENAME", "");
                this.SchemaPrefix = myProfileXML.GetAttribute(xRoot, "SCHEMAPREFIX", "");
                this.SchemaEngineVersion = myProfileXML.GetAttribute(xRoot, "SCHEMAENGINEVERSION", "1.0.0.0");
                this.SchemaType = int.Parse(myProfileXML.GetAttribute(xRoot, "SCHEMATYPE", "-1"));
                this.SchemaVendorID = myProfileXML.GetAttribute(xRoot, "SCHEMAVENDORID", "");

                // ParseVendorName never throws; unparseable text sets the vendor name to "Error
                // Parsing" and the version to "0.0.0".
                ParseVendorName(myProfileXML.GetAttribute(xRoot, "VENDORDISPLAYNAME", "(000) Unknown"));

                // SchemaType is stored before this check, so after an out-of-range value
                // APIPlatform is SAP_Unknown and IsReadable is false.
                if (this.SchemaType < 0 || this.SchemaType > 3)
                {
                    LastException.SetException("Invalid Schema Platform (" + this.SchemaType.ToString() +")", "Refresh()", 30039); return false;
                }
                //---------------------
                // When auto training is enabled, the key in memory is rewritten so that the API is allowed to alter the schema tables.
                // --------------------
                if (this.AutoTrain && !this.AllowAPIToAlterSchema)
                {
                    // The change goes only into the serialized data: the profile is re-encrypted
                    // with the same pass key and written back into the outer key's KEY. ProfileXML
                    // and APIKeyValue below therefore carry "True", while the
                    // AllowAPIToAlterSchema property keeps the false value read above.
                    myProfileXML.SetAttribute(xRoot, "ALLOWAPITOALTERSCHEMA", "True");
                    string bkey = oVB.SQLAPI_Encrypt(myProfileXML.Value, sPassKey);
                    XmlElement iRoot = myKeyXML.GetRootElement();
                    myKeyXML.SetAttribute(iRoot, "KEY", bkey);
                }

                // ProfileXML holds the decrypted profile as plain XML.
                ProfileXML = myProfileXML.Value;
                APIKeyValue = myKeyXML.Value;
                // The definition is built last so that it exists only when every earlier check has
                // passed.
                this.VendorDefinition = new HL7DefinitionData(this, this.VendorDefinitionXML);
                this.ClearErrors();

                return true;
            }
            catch (System.Exception oErr)
            {
                // Resetting SchemaType makes the reader unreadable after any unexpected exception,
                // including the parse failures above.
                this.LastException.SetException(oErr.Message, "Refresh()", 55002);
                this.SchemaType = -1;
                return false;
            }
        }

        /// <summary>
        /// Expects text of the form "(version) name". It splits at the first ")", strips the
        /// parentheses from the left part to get the version and trims the right part to get the
        /// name. The default "(000) Unknown" gives version "000" and name "Unknown".
        /// </summary>
        private void ParseVendorName(String sVendor)
        {
            /*Shows: (2.3.1) HL7-Edge - Test Transactions*/
            try
            {
                // Text of four characters or fewer, such as "(1)", is too short to hold both parts
                // and gets the fallback values.
                if (sVendor.Length <= 4)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                int iPF = oVB.InStr(sVendor, ")", false); // finds the first ) in the parenthesis so to be expected (x.x.x) - Name
                string ver = oVB.Mid(sVendor, 1, iPF);
                string name = oVB.Mid(sVendor, iPF + 1).Trim();

                ver = oVB.Replace(ver, "(", "");
                ver = oVB.Replace(ver, ")", "");
                ver = ver.Trim();
                name = name.Trim();

                // Empty parentheses, as in "() Name", leave no version and get the fallback
                // values.
                if (ver.Length == 0)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                // Text with nothing after the ")", as in "(2.3.1)", leaves no name and gets the
                // fallback values.
                if (name.Length == 0)
                {
                    this.VendorDisplayName = sVendor;
                    this.HL7VendorName = "Error Parsing";
                    this.HL7VendorVersion = "0.0.0";
                    return;
                }

                this.VendorDisplayName = sVendor;
                this.HL7VendorName = name;
                this.HL7VendorVersion = ver;

            }
            catch
            {
                // In every path VendorDisplayName keeps the raw input; only the name and version
                // fall back.
                this.VendorDisplayName = sVendor;
                this.HL7VendorName = "Error Parsing";
                this.HL7VendorVersion = "0.0.0";
            }
        }

        /// <summary>
        /// Returns readable text describing the loaded key, followed by the encoder's own report;
        /// exceptions are caught and their message is appended to the text instead of being thrown.
        /// </summary>
        public String Report()
        {
            StringBuilder SBuilder = new StringBuilder("");

            try
            {
                if(!IsReadable)
                {
                    SBuilder.AppendLine("Your API Key was not readable. Verify your SQL Schema API Key and try again.");
                    return SBuilder.ToString();
                }

                SBuilder.AppendLine("--------UltraPort SQL Schema API--------");
                switch(this.APIPlatform)
                {
                    case APIKeyPlatform.SAP_MicrosoftSQLServer: SBuilder.AppendLine("Platform: Microsoft SQL Server"); break;
                    case APIKeyPlatform.SAP_MySQLServerODBC: SBuilder.AppendLine("Platform: MySQL (ODBC Connection)"); break;
                    case APIKeyPlatform.SAP_MySQLServerNative: SBuilder.AppendLine("Platform: MySQL (Native Connection)"); break;
                    case APIKeyPlatform.SAP_MSSQLServerODBC: SBuilder.AppendLine("Platform: Microsoft SQL Server (ODBC Connection)"); break;
                    default: SBuilder.AppendLine("Platform: Unknown"); break;
                }

                SBuilder.AppendLine("API Is Allowed to Alter Schema Tables: " + oVB.YesNo(this.AllowAPIToAlterSchema));
                SBuilder.AppendLine("Application Folder: " + oVB.ApplicationPath());
                SBuilder.AppendLine("Schema Engine Version: " + this.SchemaEngineVersion);
                SBuilder.AppendLine("Schema Profile Name: " + this.ProfileName);
                SBuilder.AppendLine("Schema Prefix: " + this.SchemaPrefix);

                // ODBC platforms show the DSN in place of the database name.
                if(this.APIPlatform == APIKeyPlatform.SAP_MSSQLServerODBC || this.APIPlatform == APIKeyPlatform.SAP_MySQLServerODBC)
                {
                    SBuilder.AppendLine("Server: ODBC" + this.ServerName);
                    SBuilder.AppendLine("DSN: " + this.DSN);
                }
                else
                {
                    SBuilder.AppendLine("Server: " + this.ServerName);
                    SBuilder.AppendLine("Database: " + this.DatabaseName);
                }

                SBuilder.AppendLine("Vendor Definition Name: " + this.VendorDefinition.VendorName);
                SBuilder.AppendLine("Vendor Definition Version: " + this.VendorDefinition.VendorVersion);

                SBuilder.AppendLine("");
                SBuilder.AppendLine("");
                // NewEncoder reuses the loaded definition's encoder when there is one, so the
                // appended report matches the loaded vendor definition.
                HL7MessageEncoder oMsgEncoder = this.NewEncoder();
                SBuilder.Append(oMsgEncoder.Report());
                return SBuilder.ToString();
            }
            catch (System.Exception oErr)
            {
                SBuilder.AppendLine("System Exception: " + oErr.Message);
                return SBuilder.ToString();
            }
        }
    }
}
