/*
 * Loads an HL7 vendor definition, which is a DataSet read from XML, either from the schema's
 * _SchemaMaster table or from a file or XML string. It checks that the required tables are present
 * and turns the rows into lookup objects. HL7DefinitionData owns three things: the DataSet, an
 * encoder filled from the HL7_VENDORS row, and two indexes keyed by upper-cased name. Data types
 * are loaded first, then segments, whose fields are bound to those shared type objects. A lookup
 * by name or index for an unknown entry returns a placeholder object with IsDefined false. Errors
 * go to LastException, and only a refused refresh throws.
 */
using System;
using System.Collections.Generic;
using System.Data;


using System.Data.Sql;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Serialization;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Holds one vendor definition at a time; every load starts by emptying the previous one, so a
    /// failed load leaves the instance unloaded.
    /// </summary>
    public class HL7DefinitionData
    {
        /// <summary>
        /// Taken from the key in both constructors; all reads of DataRow values go through its
        /// StringFromDB and IntFromDB conversions.
        /// </summary>
        internal VBFunctions oVB;
        /// <summary>
        /// Supplies the runnability check, the schema connector and the table-name prefix used when
        /// loading from the database.
        /// </summary>
        internal readonly SQLSchemaAPIKey myKey;

        /// <summary>
        /// Errors stay recorded until this is called; the load methods do not clear them, but
        /// XMLValue does.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }
        public bool IsError { get { return LastException.HasException(); } private set { } }
        private void SetException(string sErrMsg, string sMethod = "N/A",int iErrorNumber=0 )
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }
        /// <summary>
        /// Emptying the tables makes IsLoaded false. Replacing the encoder makes the delimiter
        /// properties fall back to what a fresh HL7MessageEncoder holds.
        /// </summary>
        internal void Clear()
        {
            
            MyMainDS.Tables.Clear();
            AllSegments.Clear();
            AllDataTypes.Clear();
            MyEncoder = new HL7MessageEncoder();
        }
        /// <summary>
        /// Returns "" on any failure, with the error recorded; the catch reports the method label
        /// "LoadVendorFromFile()".
        /// </summary>
        private string GetXMLFromFile(string fileName)
        {
            try
            {
                HTXml oXML = new HTXml();
                if (!oXML.OpenFromFile(fileName))
                {
                    LastException.SetException(oXML.LastException);
                    return "";
                }
                return oXML.Value;
            }
            catch (Exception e)
            {
                SetException(e.Message, "LoadVendorFromFile()", 402391);
                return "";
            }
        }
        
        /// <summary>
        /// Checks eight required tables in a fixed order and stops at the first one missing, each
        /// with its own number from 320901 to 320908. For example, a set that has the first six
        /// tables but lacks HL7_LUTABLES fails with 320907. A null set lands in the catch with
        /// 429009.
        /// </summary>
        internal bool ValidateVendorDS(DataSet src)
        {
            try
            {
                if (!src.Tables.Contains("HL7_VENDORS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320901);
                    return false;
                }
                if (!src.Tables.Contains("HL7_SEGMENTDEFINITIONS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320902);
                    return false;
                }
                if (!src.Tables.Contains("HL7_ELEMENTDEFINITIONS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320903);
                    return false;
                }
                if (!src.Tables.Contains("HL7_DATATYPECOMPONENTS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320904);
                    return false;
                }
                if (!src.Tables.Contains("HL7_DATATYPEDEFINITIONS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320905);
                    return false;
                }
                if (!src.Tables.Contains("HL7_LUTABLENAMES"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320906);
                    return false;
                }
                if (!src.Tables.Contains("HL7_LUTABLES"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320907);
                    return false;
                }
                if (!src.Tables.Contains("HL7_MSGTYPEDEFINITIONS"))
                {
                    SetException("Invalid Vendor Definition", "ValidateVendor()", 320908);
                    return false;
                }
                // A missing CHANGESMADE table is not an error. It is added to the caller's
                // DataSet, so the set passed in is changed, and later reads of LastModified and
                // XMLValue see the added table.
                if(!src.Tables.Contains("CHANGESMADE"))
                {
                    AddChangesMadeTable(src);
                }
                return true;
            }
            catch (Exception e)
            {
                SetException(e.Message, "ValidateVendor()",429009);
                return false;
            }
        }
        /// <summary>
        /// Builds a one-row CHANGESMADE table. Created is set to now, and LastModified to twenty
        /// years before now, both as a DateTime and as its UniversalDateString text. A definition
        /// without this table therefore reports itself as old. Any exception is swallowed, so the
        /// table may be left absent.
        /// </summary>
        private void AddChangesMadeTable(DataSet src)
        {
            
            try
            {
                if(!src.Tables.Contains("CHANGESMADE"))
                {
                    DataTable dt = BlankUpdatesTable();
                    DataRow dw = dt.NewRow();
                    DateTime dMinDate = DateTime.Now.AddYears(-20);
                    dw["Created"] = DateTime.Now;
                    dw["LastModified"] = dMinDate;
                    dw["LastModifiedString"] = oVB.UniversalDateString(dMinDate);
                    dt.Rows.Add(dw);
                    dt.AcceptChanges();
                    src.Tables.Add(dt.Copy());
                        
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Column types are resolved by name with throwOnError and ignoreCase both true.
        /// </summary>
        private DataTable BlankUpdatesTable()
        {
            return new DataTable
            {
                TableName = "CHANGESMADE",
                Columns =
                {
                    { "LastModified",          System.Type.GetType("System.DateTime",true,true)},
                    { "Created",          System.Type.GetType("System.DateTime",true,true)},
                    { "LastModifiedString",          System.Type.GetType("System.String",true,true)}
                }
            };
        }
        /// <summary>
        /// On an unloaded instance MyMainDS has no tables, so this fails at the first check with
        /// 320901.
        /// </summary>
        public bool ValidateVendor()
        {
            return ValidateVendorDS(MyMainDS);
        }
        /// <summary>
        /// When the definition is not loaded, this records 331001 and returns null. When it is
        /// loaded but the named table is absent, it returns a new empty table that is not added to
        /// MyMainDS, so callers see zero rows instead of an error.
        /// </summary>
        internal DataTable InternalTable(string strTableName)
        {
            if (!IsLoaded)
            {
                SetException("Definition is not loaded", "HL7DefinitionData~", 331001);
                return null;
            }
            if (MyMainDS.Tables.Contains(strTableName))
            {
                return MyMainDS.Tables[strTableName];
            }
            return new DataTable(strTableName);
        }
        /// <summary>
        /// Returns the table's DefaultView, which is one object per table. A RowFilter or Sort set
        /// by one caller, as Fill does, stays in place for the next caller. If InternalTable
        /// returned null, reading DefaultView throws, and the catch replaces error 331001 with
        /// 50043 and returns null.
        /// </summary>
        internal DataView InternalTableView(string strTableName)
        {
            try
            {
                return InternalTable(strTableName).DefaultView;
            }
            catch (Exception e) { LastException.SetException(e.Message, "InternalTableView()", 50043); return null; }
        }
        #region Public Properties
        public HTException LastException { get; private set; } = new HTException();
        public string VendorVersion { get; internal set; } = "";
        public string VendorName { get; internal set; } = "";
        public string VendorDescription { get; internal set; } = "";
        public string Notes { get; internal set; } = "";
        public string VendorID { get; internal set; } = "";
        /// <summary>
        /// Refilled from the HL7_VENDORS row on each successful open and replaced by Clear; the
        /// delimiter properties below all read it.
        /// </summary>
        private HL7MessageEncoder MyEncoder = new HL7MessageEncoder();
        #endregion
        #region Internal Properties
        /// <summary>
        /// Table count alone decides IsLoaded.
        /// </summary>
        private DataSet MyMainDS = new DataSet();
        /// <summary>
        /// Keys are upper-cased names, so lookups ignore case, and positions used by the index
        /// overloads follow key order.
        /// </summary>
        private SortedList<string, HL7DataSegmentDef> AllSegments = new SortedList<string, HL7DataSegmentDef>();
        private SortedList<string, HL7DataTypeDef> AllDataTypes = new SortedList<string, HL7DataTypeDef>();
        /// <summary>
        /// Gates only the public LoadVendor and OpenVendor; the internal ...Real methods skip the
        /// check.
        /// </summary>
        internal bool AllowVendorRefresh = true;
        #endregion
        #region Constructors
        /// <summary>
        /// With autoLoad, loads from the database through LoadVendor. A failed load is not thrown
        /// but leaves the instance unloaded, with the reason in LastException.
        /// </summary>
        internal HL7DefinitionData(SQLSchemaAPIKey oKey, bool autoLoad = true)
        {
            myKey = oKey;
            oVB = myKey.oVB;
            if(autoLoad)
            {
                LoadVendor();
            }
        }
        /// <summary>
        /// A null or empty argument leaves the instance unloaded without recording an error.
        /// </summary>
        internal HL7DefinitionData(SQLSchemaAPIKey oKey, string xmlStringOrFileName)
        {
            myKey = oKey;
            oVB = myKey.oVB;
            if (!string.IsNullOrEmpty(xmlStringOrFileName))
            {
                OpenVendor(xmlStringOrFileName);
            }
        }
        #endregion
        #region PublicProperties
        /// <summary>
        /// Clears earlier errors first and returns "" when validation fails, which includes the
        /// unloaded case. Validation may add CHANGESMADE, so the XML returned then contains that
        /// table.
        /// </summary>
        public string XMLValue
        {
            get
            {
                try
                {
                    ClearErrors();
                    if(!ValidateVendor())
                    {
                        return "";
                    }
                    return oVB.DataSetToXML(MyMainDS);
                }
                catch(Exception e) { SetException(e.Message, "XMLValue~", 332011); return ""; }
            }
        }
        /// <summary>
        /// For example, version "2.5" and name "Lab" give "[2.5] Lab".
        /// </summary>
        public string VendorDisplayName
        {
            get
            {
                if (!IsLoaded) return "";
                return "[" + VendorVersion + "] " + VendorName;
            }
        }
        /// <summary>
        /// These delimiter properties read the current encoder directly, so after Clear or a failed
        /// open they show a fresh encoder's values, not the last vendor's.
        /// </summary>
        public string FieldDelimiter
        {
            get { return MyEncoder.FieldDelimiter; }
        }
        public string BOM
        {
            get { return MyEncoder.BOM; }
        }
        public string EOM
        {
            get { return MyEncoder.EOM; }
        }
        public string SegmentDelimiter
        {
            get { return MyEncoder.SegmentDelimiter; }
        }
        public string EncodingCharacters
        {
            get { return MyEncoder.EncodingCharacters; }
        }
        public string ComponentDelimiter
        {
            get { return MyEncoder.ComponentDelimiter; }
        }
        public string SubComponentDelimiter
        {
            get { return MyEncoder.SubComponentDelimiter; }
        }
        public string RepeatDelimiter
        {
            get { return MyEncoder.RepeatDelimiter; }
        }
        public string EscapeDelimiter
        {
            get { return MyEncoder.EscapeDelimiter; }
        }
        /// <summary>
        /// True as soon as MyMainDS holds any table. Clear and the failure paths of OpenVendorReal
        /// empty it.
        /// </summary>
        public bool IsLoaded
        {
            get { return (MyMainDS.Tables.Count > 0); }

        }
        public int NumberOfDataTypes
        {
            get { return AllDataTypes.Count; } 
        }
        public int NumberOfSegments
        {
            get { return AllSegments.Count; } 
        }
        /// <summary>
        /// Returns a new list in key order; the segment objects in it are the same ones held in
        /// AllSegments.
        /// </summary>
        public List<HL7DataSegmentDef> GetAllSegments()
        {
            return new List<HL7DataSegmentDef>(AllSegments.Values);
        }
        public List<HL7DataTypeDef> GetAllDataTypes()
        {
            return new List<HL7DataTypeDef>(AllDataTypes.Values);
        }
        /// <summary>
        /// An unloaded instance gives now minus one year, which moves with the clock. A missing
        /// CHANGESMADE table is added first, so such a definition reports twenty years back. A
        /// DBNull in the first row reads as a null DateTime? and falls back to now minus one year.
        /// </summary>
        public DateTime LastModified
        {
            get
            {
                if (!IsLoaded)
                {
                    return DateTime.Now.AddYears(-1);
                }
                if(! MyMainDS.Tables.Contains("CHANGESMADE"))
                {
                    AddChangesMadeTable(MyMainDS);
                }
                DateTime? maybeDate = InternalTable("CHANGESMADE").Rows[0].Field<DateTime?>("LastModified");
                if (maybeDate.HasValue)
                {
                    return maybeDate.Value;
                } 
                return DateTime.Now.AddYears(-1);
            }
        }
        /// <summary>
        /// Hands out MyEncoder.Copy() rather than the field itself.
        /// </summary>
        public HL7MessageEncoder VendorMessageEncoder
        {
            get { return MyEncoder.Copy(); }
        }
        #endregion
        #region PublicMethods
        /// <summary>
        /// Throws a plain Exception when refresh is not allowed; every other failure returns false
        /// with the reason in LastException.
        /// </summary>
        public bool LoadVendor()
        {
            if (!AllowVendorRefresh)
                throw new Exception("Access Denied: You are not authorized to refresh this class instance.");
            return LoadVendorReal();
        }
        /// <summary>
        /// Runs Clear first, so any failure leaves the instance unloaded. Only the first row of the
        /// query result is read. For example, SchemaPrefix "HL7" gives "Select VendorDefinition
        /// From HL7_SchemaMaster;".
        /// </summary>
        internal bool LoadVendorReal()
        {
            try
            {
                Clear();
                if (!myKey.IsRunnable )
                {
                    LastException.SetException(myKey.LastException);
                    return false;
                }
                SqlServerConnector oSS = myKey.NewSchemaConnector() ;
                string sqlSelector = "Select VendorDefinition From " + myKey.SchemaPrefix + "_SchemaMaster;";
                DataTable dt = oSS.OpenSQLDataTable(sqlSelector, "", false);
                if (oSS.IsError)
                {
                    oSS.CloseConnection();
                    LastException.SetException(oSS.LastException);
                    return false;
                }
                if (dt.Rows.Count == 0)
                {
                    oSS.CloseConnection();
                    LastException.SetException("Fatal Error - No SchemaMaster table data", "LoadVendor()", 676640);
                    return false;
                }
                DataView dataView = dt.DefaultView;
                string xmlValue = oVB.StringFromDB(dataView[0]["VendorDefinition"]);
                if (xmlValue.Length == 0)
                {
                    oSS.CloseConnection();
                    LastException.SetException("Fatal Error - No Vendor Definition is in the SchemaMaster Table", "LoadVendor()", 673340);
                    return false;
                }
                // The connection is closed on every handled return path before the XML is passed
                // on. Going through OpenVendor applies AllowVendorRefresh again. It also applies
                // the length rule there, so a stored value under 1024 characters would be treated
                // as a file name.
                oSS.CloseConnection();
                return OpenVendor(xmlValue);
            }
            catch (Exception e)
            {
                SetException(e.Message, "LoadVendor()",576653);
                return false;
            }
        }
        public bool OpenVendor(string xmlStringOrFileName)
        {
            if (!AllowVendorRefresh)
                throw new Exception("Access Denied: You are not authorized to refresh this class instance.");
            return OpenVendorReal(xmlStringOrFileName);
        }
        /// <summary>
        /// The steps are: clear, check the key, get the XML, validate it, then adopt it. After that
        /// it reads the vendor header and encoder settings and finally builds the data type and
        /// segment indexes.
        /// </summary>
        internal bool OpenVendorReal(string xmlStringOrFileName)
        {

            try
            {
                string sXML;
                Clear();
                if(!myKey.IsRunnable )
                {
                    LastException.SetException(myKey.LastException);
                    return false;
                }
                if (string.IsNullOrEmpty(xmlStringOrFileName))
                {
                    return false;
                }
                // The argument is classified by length only. For example, "defs/v25.xml" (12
                // characters) is opened as a file, while a 50,000-character XML string is parsed
                // directly.
                if(xmlStringOrFileName.Length < 1024)
                {
                    sXML = GetXMLFromFile(xmlStringOrFileName);
                }
                else
                {
                    sXML = xmlStringOrFileName;
                }
                DataSet newDS = oVB.XMLToDataSet(sXML);
                // Validation runs on the new set before it replaces MyMainDS, but Clear has
                // already emptied the old one, so a failure here leaves nothing loaded.
                if (!ValidateVendorDS(newDS))
                {
                    return false;
                }
                MyMainDS = newDS.Copy();
                // Header values come from the first HL7_VENDORS row. An empty table makes dw[0]
                // throw, which ends in the catch below.
                DataView dw = InternalTableView("HL7_VENDORS");
                VendorID = oVB.StringFromDB(dw[0]["ItemGUID"]);
                VendorName = oVB.StringFromDB(dw[0]["Vendor"]);
                VendorVersion = oVB.StringFromDB(dw[0]["Version"]);
                VendorDescription = oVB.StringFromDB(dw[0]["Description"]);
                Notes = oVB.StringFromDB(dw[0]["Notes"]);
                MyEncoder.SetEncodingCharacters(oVB.StringFromDB(dw[0]["EncodingChars"]));
                // Commas in ExtendedChars become hyphens, then the text is split on '|'. Parts 0,
                // 1 and 2 become BOM, EOM and the segment delimiter through FromAsciiHexString,
                // and any further parts are ignored. Fewer than three parts throws an
                // IndexOutOfRangeException, which is caught as 520043.
                string extendedChars = oVB.Replace(oVB.StringFromDB(dw[0]["ExtendedChars"]), ",", "-");
                string[] xxx = extendedChars.Split(oVB.FirstChar("|"));
                MyEncoder.BOM = oVB.FromAsciiHexString(xxx[0]);
                MyEncoder.EOM = oVB.FromAsciiHexString(xxx[1]);
                MyEncoder.SegmentDelimiter = oVB.FromAsciiHexString(xxx[2]);
                MyEncoder.FieldDelimiter = oVB.StringFromDB(dw[0]["FieldSeparator"]);
                // Data types must be loaded before segments. Each field built by the segment
                // constructor calls GetHL7DataType; in the reverse order, every field would get an
                // undefined placeholder type with no components.
                if (!LoadAllDataTypes())
                {
                    // Discards the partly built tables and indexes so IsLoaded is false after a
                    // failed step.
                    Clear();
                    return false;
                }
                if (!LoadAllSegments())
                {
                    Clear();
                    return false;
                }
                return true;
            }
            catch (Exception e )
            {
                SetException(e.Message, "OpenVendor()",520043);
                // Emptying the tables is enough to make IsLoaded false; the two index lists were
                // already emptied by Clear at the start.
                MyMainDS.Tables.Clear();
                return false;
            }
        }
        /// <summary>
        /// Skips rows whose Segment is empty. Each other row builds its fields from
        /// HL7_ELEMENTDEFINITIONS. Two names that are equal after upper-casing make SortedList.Add
        /// throw, which returns false with 758801.
        /// </summary>
        private bool LoadAllSegments()
        {
            try
            {
                AllSegments.Clear();
                DataView dw = InternalTableView("HL7_SEGMENTDEFINITIONS");
                DataTable elementDefTable = InternalTable("HL7_ELEMENTDEFINITIONS");
                for (int k = 0; k < dw.Count; k++)
                {
                    string segmentName = oVB.StringFromDB(dw[k]["Segment"]);
                    string Description = oVB.StringFromDB(dw[k]["Description"]) ;
                    string itemguid = oVB.StringFromDB(dw[k]["ItemGUID"]);
                    string notes = oVB.StringFromDB(dw[k]["Notes"]);
                    if (segmentName.Length > 0)
                    {
                        HL7DataSegmentDef newPair = new HL7DataSegmentDef(this, segmentName, elementDefTable ,Description,notes,itemguid, true);
                        AllSegments.Add(newPair.SegmentName.ToUpper(), newPair);
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                SetException(e.Message, "LoadAllSegments()",758801);
                return false;
            }
        }
        /// <summary>
        /// Returns -1 when unloaded, when the name is null or empty, or when it is unknown.
        /// Otherwise it returns the position that matches AllSegments.Values, so "pid" finds the
        /// entry stored as "PID".
        /// </summary>
        private int SegmentNameIndex(string segmentName)
        {
            try
            {
                if(!IsLoaded)
                {
                    return -1;
                }
                if (string.IsNullOrEmpty(segmentName))
                {
                    return -1;
                }
                return AllSegments.IndexOfKey(segmentName.ToUpper());
            }
            catch
            {
                return -1;
            }
        }
        public bool SegmentIsDefined(string segmentName)
        {
            return SegmentNameIndex(segmentName) >= 0;
        }
        public string SegmentDescription(string segmentName)
        {
            int n = SegmentNameIndex(segmentName);
            if (n >= 0)
            {
                return AllSegments.Values[n].Description;
            }
            return "Undefined";
        }
        /// <summary>
        /// fieldNumber is 1-based and goes through HL7DataSegmentDef.Field. An unknown segment
        /// gives a placeholder with no fields, so the result is then "Undefined Field".
        /// </summary>
        public string FieldDescription(string segmentName, int fieldNumber)
        {
            if(string.IsNullOrEmpty(segmentName))
            {
                return "Undefined";
            }
            HL7DataSegmentDef seg = GetSegment(segmentName);
            if(seg == null)
            {
                return "Undefined";
            }
            return seg.Field(fieldNumber).Description;
        }
        /// <summary>
        /// An unknown name gives a new placeholder segment on every call, with IsDefined false and
        /// no fields. It is never stored in AllSegments. Null or empty names become "???".
        /// </summary>
        public HL7DataSegmentDef GetSegment(string segmentName)
        {
            int n = SegmentNameIndex(segmentName);
            if (n >= 0)
            {
                return AllSegments.Values[n];
            }
            string sName = segmentName;
            if(string.IsNullOrEmpty(segmentName))
            {
                sName = "???";
            }
            return new HL7DataSegmentDef(this, sName);
        }
        /// <summary>
        /// The index is 0-based in key order. For example, with MSH, PID and EVN loaded, index 0 is
        /// EVN. Out-of-range or empty-list cases give a "???" placeholder.
        /// </summary>
        public HL7DataSegmentDef GetSegment(int segmentIndex)
        {
            string sName = "";
            if (AllSegments.Count > 0)
            {
                if ( segmentIndex < 0  || segmentIndex >= AllSegments.Count)
                {
                    sName = "???";
                }
                else
                {
                    return AllSegments.Values[segmentIndex];
                }
            }
            else
            {
                sName = "???";
            }
            return new HL7DataSegmentDef(this, sName);
        }
        /// <summary>
        /// Builds one definition per HL7_DATATYPEDEFINITIONS row, fills its components, and keys it
        /// by upper-cased HL7Type. Unlike segments, empty names are not skipped. Duplicate keys
        /// make Add throw, which returns false with 755301.
        /// </summary>
        private bool LoadAllDataTypes()
        {
            try
            {
                AllDataTypes.Clear();
                DataView dw = InternalTableView("HL7_DATATYPEDEFINITIONS");
                for (int k = 0; k < dw.Count; k++)
                {
                    HL7DataTypeDef newHL7Type = new HL7DataTypeDef(this)
                    {
                        IsDefined = true,
                        Notes = oVB.StringFromDB(dw[k]["Notes"]),
                        Category = oVB.StringFromDB(dw[k]["BaseType"]),
                        ItemGUID = oVB.StringFromDB(dw[k]["ItemGUID"]),
                        DataTypeName = oVB.StringFromDB(dw[k]["HL7Type"]),
                        Description = oVB.StringFromDB(dw[k]["Description"]),
                    };
                    // Fill runs before Add, so a row named "*" is not yet in AllDataTypes when it
                    // is filled. It therefore gets the single TX placeholder component from Fill
                    // instead of rows from HL7_DATATYPECOMPONENTS.
                    newHL7Type.Fill(this);
                    AllDataTypes.Add(newHL7Type.DataTypeName.ToUpper(), newHL7Type);
                }
                // When no row defines "*", a built-in entry is added with one ST component
                // numbered 1, so lookups of "*" always resolve after a successful load.
                if(AllDataTypes.IndexOfKey("*") < 0)
                {
                    HL7DataTypeDef extra = new HL7DataTypeDef(this)
                    {
                        DataTypeName = "*",
                        Description = "Special - Can contain ANY data type",
                        ItemGUID = "Special",
                        Category = "Special",
                        Notes = "Special - Can be any HL7 data type. Refer to your HL7 documentation for more information.",
                        IsDefined = true
                    };
                    HL7DataTypeComponentDef extraComp = new HL7DataTypeComponentDef(this)
                    {
                        ParentDataTypeName = "*",
                        Notes = "Special place holder for * data type component(s)",
                        ComponentNumber = 1,
                        ComponentTypeName = "ST",
                        IsDefined=true
                    };
                    extra.ComponentList.Add(extraComp);
                    AllDataTypes.Add("*", extra);
                }
                return true;
            }
            catch (Exception e)
            {
                SetException( e.Message, "LoadAllDataTypes()",755301);
                return false;

            }
        }
        private int DataTypeIndex(string dataTypeName)
        {
            if (string.IsNullOrEmpty(dataTypeName))
            {
                return -1;
            }
            return AllDataTypes.IndexOfKey(dataTypeName.ToUpper());
        }
        public bool IsDataType(string dataTypeName)
        {
            return (DataTypeIndex(dataTypeName) >= 0);
        }
        /// <summary>
        /// An unknown name gives a new placeholder on every call, not stored. It has zero
        /// components, and DataTypeName is exactly the argument, so a null name stays null.
        /// </summary>
        public HL7DataTypeDef GetHL7DataType(string dataTypeName)
        {
            try
            {
                int n = DataTypeIndex(dataTypeName);
                if (n < 0)
                {
                    return new HL7DataTypeDef(this)
                    {
                        IsDefined = false,
                        Notes = "Undefined",
                        DataTypeName = dataTypeName,
                        ItemGUID = "",
                        Category = "Undefined",
                        Description = "Undefined"
                    };
                }
                return AllDataTypes.Values[n];
            }
            catch (Exception e)
            {
                SetException(e.Message, "GetHL7DataType()", 532409);
                return null;
            }
        }
        /// <summary>
        /// The index is 0-based in key order; out-of-range or empty-list cases give a "???"
        /// placeholder with zero components.
        /// </summary>
        public HL7DataTypeDef GetHL7DataType(int dataTypeNameIndex)
        {
            try
            {
                string sName = "";
                if (AllDataTypes.Count > 0)
                {
                    if (dataTypeNameIndex < 0  || dataTypeNameIndex >= AllDataTypes.Count)
                    {
                        sName = "???";

                    }
                    else
                    {
                        return AllDataTypes.Values[dataTypeNameIndex];
                    }
                }
                else
                {
                    sName = "???";
                }
                return new HL7DataTypeDef(this)
                {
                    IsDefined = false,
                    Notes = "Undefined",
                    DataTypeName = sName,
                    ItemGUID = "",
                    Category = "Undefined",
                    Description = "Undefined"
                };
            }
            catch (Exception e)
            {
                SetException(e.Message, "GetHL7DataType()", 532409);
                return null;
            }
        }
        /// <summary>
        /// Unknown, null or empty names all give "Undefined string data".
        /// </summary>
        public string DataTypeDescription(string dataTypeName)
        {
            try
            {
                int n = DataTypeIndex(dataTypeName);
                if (n < 0)
                {
                    return "Undefined string data";
                }
                return AllDataTypes.Values[n].Description;
            }
            catch
            {
                return "Undefined string data";
            }
        }
        #endregion
    }
    /// <summary>
    /// One segment's fields, kept in the order the element-definition view sorts them by
    /// FieldNumber.
    /// </summary>
    public class HL7DataSegmentDef
    {
        internal HL7DefinitionData ParentDef;
        #region PublicProperties
        internal string ItemGUID { get; set; } = "";
        public string Description { get; internal set; } = "Undefined";
        public string Notes { get; internal set; } = "";
        public string SegmentName { get; internal set; } = "";
        public int DefinedFieldCount {get { return Fields.Count; }}
        public string FieldDescription(int index)
        {
             return Field(index).Description;
        }

        /// <summary>
        /// index is a 1-based position in Fields, not a match on FieldNumber. With stored field
        /// numbers 1, 2 and 4, Field(3) returns the field numbered 4 and Field(4) returns a
        /// placeholder. A placeholder is built fresh each call and its HL7DataType is left null.
        /// </summary>
        public HL7DataFieldDef Field (int index)
        {
            if(index >= 1 && index <= DefinedFieldCount)
            {
                return Fields[index - 1];
            }
            HL7DataFieldDef newFld = new HL7DataFieldDef(ParentDef);
            newFld.IsDefined = false;
            newFld.FieldNumber = index;
            newFld.DataTypeName = "Unknown";
            newFld.Description = "Undefined Field";
            newFld.SegmentName = SegmentName;
            newFld.Notes = "Field #" + index.ToString() + " is not defined in this HL7 Vendor Definition for Segment ["+SegmentName+"]";
            return newFld;
        }
        #endregion
        #region Internal Properties
        internal List<HL7DataFieldDef> Fields = new List<HL7DataFieldDef>();
        #endregion
        #region Constructors
        /// <summary>
        /// Placeholder constructor; Description ends up "" rather than the "Undefined" initializer
        /// value.
        /// </summary>
        internal HL7DataSegmentDef(HL7DefinitionData oParent, string segName,bool defined=false)
        {
            ParentDef = oParent;
            this.SegmentName = segName;
            IsDefined = defined;
            Notes = "";
            Description = "";
            ItemGUID = "";
        }
        /// <summary>
        /// Selects this segment's rows from the element table through its own DataView, so the
        /// table's DefaultView is left unchanged. Fields are added in FieldNumber sort order.
        /// FieldNumber falls back to k+1 when the stored value does not convert.
        /// </summary>
        internal HL7DataSegmentDef(HL7DefinitionData oParent,string segName, DataTable dt, string sDesc, string sNotes, string itemguid, bool defined = false)
        {
            ParentDef = oParent;
            this.SegmentName = segName;
            this.Description = sDesc;
            this.Notes = sNotes;
            this.ItemGUID = itemguid;
            IsDefined = defined;
            VBFunctions oVB = oParent.oVB;
            DataView dwDim = new DataView(dt)
            {
                RowFilter = "Segment = " + oVB.SQuote(SegmentName),
                Sort = "FieldNumber"
            };
            // No matching rows leaves Fields empty, so every Field(n) call then returns a
            // placeholder.
            if (dwDim.Count == 0) return;
            for (int k =0; k <dwDim.Count;k++)
            {
                HL7DataFieldDef newField = new HL7DataFieldDef(ParentDef)
                {
                    IsDefined = true,
                    SegmentName = SegmentName,
                    Notes = oVB.StringFromDB(dwDim[k]["Notes"]),
                    Description = oVB.StringFromDB(dwDim[k]["Description"]),
                    FieldNumber = oVB.IntFromDB(dwDim[k]["FieldNumber"], k + 1),
                    DataTypeName = oVB.StringFromDB(dwDim[k]["HL7DataType"]),
                };
                // The type object comes from the parent's AllDataTypes, so every field using the
                // same type shares one instance. An unknown type gives an unshared placeholder.
                newField.HL7DataType = oParent.GetHL7DataType(newField.DataTypeName);
                Fields.Add(newField);
            }
        }
        /// <summary>
        /// The finalizer empties only this segment's own field list. The data types its fields
        /// point to are shared with the parent's AllDataTypes and are left untouched.
        /// </summary>
        ~HL7DataSegmentDef()
        {
            Clear();
        }
        #endregion
        #region PublicProperties
        public bool IsDefined { get; internal set; }
        #endregion
        #region InternalMethods
        internal void Clear()
        {
            Fields.Clear();
        }
        #endregion
    }
    public class HL7DataFieldDef
    {
        internal HL7DefinitionData ParentDef;
        #region PublicProperties
        public string SegmentName { get; internal set; } = "";
        internal string ItemGUID { get; set; } = "";
        public string DataTypeName { get; internal set; } = "Undefined";
        public string Description { get; internal set; } = "Undefined";
        public string Notes { get; internal set; } = "";
        #endregion
        #region Constructors
        internal HL7DataFieldDef(HL7DefinitionData oParent)
        {
            ParentDef = oParent;
        }
        /// <summary>
        /// Only drops the reference; the shared type object in the parent's index is not touched.
        /// </summary>
        ~HL7DataFieldDef()
        {
            Clear();
        }
        #endregion
        #region PublicProperties
        public bool IsDefined { get; internal set; }
        public HL7DataTypeDef HL7DataType { get; internal set; }
        internal int RecordID { get; set; }
        public int FieldNumber { get; internal set; }
        /// <summary>
        /// This and ComponentCount dereference HL7DataType without a check. Placeholder fields from
        /// Field() have it null, so test IsDefined before reading either.
        /// </summary>
        public string DataTypeDescription
        {
            get { return HL7DataType.Description; }
        }
        public int ComponentCount
        {
            get { return HL7DataType.NumberOfComponents; }
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// componentNumber is 1-based. For a type with three components, 3 reads ComponentList[2],
        /// while 0 or 4 give "Undefined String Data".
        /// </summary>
        public string ComponentDescription(int componentNumber)
        {
            if (!IsDefined)
            {
                return "Undefined String Data";
            }
            if (HL7DataType == null)
            {
                return "Undefined String Data";
            }
            if (componentNumber < 1)
            {
                return "Undefined String Data";
            }
            if (componentNumber > HL7DataType.NumberOfComponents)
            {
                return "Undefined String Data";
            }
            return HL7DataType.ComponentList[componentNumber - 1].Description;
        }
        /// <summary>
        /// The copy gets its own type and component objects through HL7DataType.Copy(), so changing
        /// it does not reach the shared AllDataTypes entry. HL7DataType must be non-null here.
        /// </summary>
        public HL7DataFieldDef Copy()
        {
            return new HL7DataFieldDef(ParentDef)
            {
                HL7DataType = HL7DataType.Copy(),
                DataTypeName = DataTypeName,
                Description = Description,
                FieldNumber = FieldNumber,
                IsDefined = IsDefined,
                ItemGUID = ItemGUID,
                Notes = Notes,
                RecordID = RecordID,
                SegmentName = SegmentName,
            };
        }
        #endregion
        #region Internal Methods
        internal void Clear()
        {
            if (HL7DataType != null)
            {
                HL7DataType = null;
            }
        }
        #endregion
    }
    /// <summary>
    /// One data type and its ordered components, as filled from HL7_DATATYPECOMPONENTS.
    /// </summary>
    public class HL7DataTypeDef
    {
        internal HL7DefinitionData ParentDef;
        #region PublicProperties
        internal string ItemGUID { get; set; } = "";
        public string DataTypeName { get; internal set; } = "";
        public string Description { get; internal set; } = "Undefined";
        public string Notes { get; internal set; } = "";
        public string Category { get; internal set; } = "";
        #endregion
        #region Internal Properties
        /// <summary>
        /// Order is the order Fill added components; Component(n) and ComponentDescription read it
        /// by position.
        /// </summary>
        internal List<HL7DataTypeComponentDef> ComponentList = new List<HL7DataTypeComponentDef>();
        #endregion
        #region Constructors
        internal HL7DataTypeDef(HL7DefinitionData oParent)
        {
            ParentDef = oParent;
        }
        ~HL7DataTypeDef()
        {
            ComponentList.Clear();
        }
        #endregion
        #region Public Properties
        public bool IsDefined { get; internal set; }
        #endregion
        #region Public Properties
        public int NumberOfComponents
        {
            get { return ComponentList.Count; }
        }
        /// <summary>
        /// A type that went through a normal Fill holds at least one component, even if only a
        /// placeholder. Placeholder types from GetHL7DataType hold none, so both report false.
        /// </summary>
        public bool HasMultipleComponents
        {
            get { return (NumberOfComponents > 1); }
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// index is 1-based. For example, with two components, Component(2) returns
        /// ComponentList[1], while 0 or 3 return a new undefined ST placeholder numbered as asked.
        /// </summary>
        public HL7DataTypeComponentDef Component( int index)
        {
            int n = index - 1;
            if (ComponentList.Count == 0)
            {
                return new HL7DataTypeComponentDef(ParentDef)
                {
                    IsDefined = false,
                    ComponentNumber = index,
                    ComponentTypeName = "ST",
                    Description = "Undefined",
                    Notes = "Undefined Component",
                    ParentDataTypeName = DataTypeName
                };
            }
            if (index < 1 || index > ComponentList.Count)
            {
                return new HL7DataTypeComponentDef(ParentDef)
                {
                    IsDefined = false,
                    ComponentNumber = index,
                    ComponentTypeName = "ST",
                    Description = "Undefined",
                    Notes = "Undefined Component",
                    ParentDataTypeName = DataTypeName
                };
            }
            return ComponentList[n];
        }
        internal void Clear()
        {
            ComponentList.Clear();
        }
        /// <summary>
        /// Each component is copied through its own Copy. Those copies still point at the same
        /// MyType and ParentDef objects.
        /// </summary>
        public HL7DataTypeDef Copy()
        {
            HL7DataTypeDef newType = new HL7DataTypeDef(ParentDef)
            {
                IsDefined = IsDefined,
                DataTypeName = DataTypeName, 
                ItemGUID = ItemGUID, 
                Description = Description, 
                Notes = Notes,
                Category = Category
            };
            if(ComponentList.Count > 0)
            {
                for(int k=0;k<ComponentList.Count;k++)
                {
                    newType.ComponentList.Add(ComponentList[k].Copy());
                }    
            }
            return newType;
        }
        #endregion
        #region InternalMethods
        /// <summary>
        /// Rebuilds the component list from HL7_DATATYPECOMPONENTS rows whose HL7TYPE matches,
        /// sorted by Component. Any exception is swallowed, which can leave the list partly filled.
        /// </summary>
        internal void Fill(HL7DefinitionData oDef)
        {
            try
            {
                VBFunctions oVB = oDef.oVB;
                ComponentList.Clear();
                // "*" gets one TX placeholder component unless the parent already indexes a "*"
                // type.
                if (DataTypeName == "*" && (!ParentDef.IsDataType("*")))
                {
                    HL7DataTypeComponentDef extra = new HL7DataTypeComponentDef(ParentDef)
                    {
                        IsDefined = false,
                        ParentDataTypeName = DataTypeName,
                        ComponentNumber = 1,
                        ComponentTypeName = "TX",
                        Notes = "Refer to your HL7 documentation for the specific instructions on how to process this field.",
                        Description = "SPECIAL can be ANY HL7 data type."
                    };
                    ComponentList.Add(extra);
                    return;
                }
                DataView lookup = oDef.InternalTableView("HL7_DATATYPECOMPONENTS");
                // These settings go on the table's shared DefaultView and remain after Fill
                // returns, so the next caller of InternalTableView for this table sees the last
                // filter.
                lookup.RowFilter = "HL7TYPE = " + oVB.SQuote(DataTypeName);
                lookup.Sort = "Component";
                // A type with no component rows still gets one undefined ST component, so it
                // counts as a single-component type.
                if(lookup.Count == 0)
                {
                    HL7DataTypeComponentDef one = new HL7DataTypeComponentDef(ParentDef)
                    {
                        IsDefined = false,
                        ParentDataTypeName = DataTypeName,
                        ComponentNumber = 1,
                        ComponentTypeName = "ST",
                        Notes = "",
                        Description = "Undefined String Data.",
                    };
                    ComponentList.Add(one);
                    return;
                }
                for (int k=0;k<lookup.Count;k++)
                {
                    HL7DataTypeComponentDef comp = new HL7DataTypeComponentDef(ParentDef)
                    {
                        IsDefined = true,
                        Description = oVB.StringFromDB(lookup[k]["Description"]),
                        Notes = oVB.StringFromDB(lookup[k]["Notes"]),
                        ComponentTypeName = oVB.StringFromDB(lookup[k]["ComponentType"]),
                        ComponentNumber = k+1,
                        ParentDataTypeName = DataTypeName
                    };
                    ComponentList.Add(comp);
                }
            }
            catch
            {

            }
        }
        #endregion
    }
    /// <summary>
    /// One component of a data type; its own type is resolved lazily by name through the parent
    /// definition.
    /// </summary>
    public class HL7DataTypeComponentDef
    {
        internal HL7DefinitionData ParentDef;
        /// <summary>
        /// Filled on first read of DataTypeDescription and reused afterwards.
        /// </summary>
        internal HL7DataTypeDef MyType;
        #region PublicProperties
        public string ParentDataTypeName { get; internal set; } = "";
        public string Description { get; internal set; } = "";
        /// <summary>
        /// Looks up the upper-cased ComponentTypeName once and caches the result, even an unknown
        /// name's "Undefined" placeholder. Any exception, such as a null ComponentTypeName or
        /// ParentDef, yields "Error-Unknown".
        /// </summary>
        public string DataTypeDescription
        {
            get
            {
                try
                {
                    if(MyType == null)
                    {
                        MyType = ParentDef.GetHL7DataType(ComponentTypeName.ToUpper());
                    }
                    return MyType.Description;
                }
                catch
                {
                    return "Error-Unknown";
                }
            }
        }
        public int ComponentNumber { get; internal set; } = 0;
        public bool IsDefined { get; internal set; }
        public string ComponentTypeName { get; internal set; } = "ST";
        public string DataValue { get; internal set; } = "";
        public string Notes { get; internal set; } = "";
        #endregion

        #region Constructors
        internal HL7DataTypeComponentDef(HL7DefinitionData oParent)
        {
            ParentDef = oParent;
        }
        #endregion
        /// <summary>
        /// MyType and ParentDef are assigned as references, so the copy shares them with the
        /// original.
        /// </summary>
        public HL7DataTypeComponentDef Copy()
        {
            return new HL7DataTypeComponentDef(ParentDef)
            {
                ParentDef = ParentDef,
                MyType = MyType,
                ParentDataTypeName = ParentDataTypeName,
                Description = Description,
                ComponentNumber = ComponentNumber,
                DataValue = DataValue,
                Notes = Notes,
                IsDefined = IsDefined,
                ComponentTypeName = ComponentTypeName,
        };
        }
    }
}
