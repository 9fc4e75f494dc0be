using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using MySql.Data.MySqlClient;
using Xunit;
using MySqlNative = UltraPortMySQLObjects;
using MySqlOdbc = UltraPortMySQLOdbcObjects;
using SqlServerNative = UltraPortSQLObjects;
using SqlServerOdbc = UltraPortMSSQLOdbcObjects;

namespace CSTests
{
    /// <summary>
    /// The SQL import libraries (015-018). No key is made: each test starts behind the key's check,
    /// putting the key object into the state a valid key would give (by reflection).
    /// MariaDB is reached through the UPTEST_* environment variables only.
    /// </summary>
    public class SqlImportTests
    {
        static string Env(string name) => Environment.GetEnvironmentVariable(name) ?? "";
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        internal static T Set<T>(T o, params (string Name, object Value)[] values)
        {
            foreach (var (name, value) in values)
            {
                var p = o.GetType().GetProperty(name, Any);
                if (p != null && p.GetSetMethod(true) != null) p.SetValue(o, value);
                else o.GetType().GetField(name, Any).SetValue(o, value);
            }
            return o;
        }

        // What Refresh sets from a valid key.
        static T BehindTheCheck<T>(T key, int schemaType, string prefix) => Set(key,
            ("APIKeyValue", "<SQLAPI/>"), ("CreatedOn", DateTime.Now), ("CheckCreatedOnDateStart", DateTime.Now.AddDays(-1)),
            ("SchemaType", schemaType), ("SchemaPrefix", prefix), ("AllowAPIToAlterSchema", true), ("AutoTrain", true),
            ("HL7VendorName", "Test Vendor"), ("HL7VendorVersion", "2.3"), ("APIKeyID", "TEST"),
            ("MessageACKSTableName", prefix + "_MessageACKS"), ("SchemaMasterTableName", prefix + "_SchemaMaster"),
            ("MessageManifestTableName", prefix + "_MessageManifest"), ("HL7DataTableName", prefix + "_HL7Data"),
            ("MessageErrorsTableName", prefix + "_MessageErrors"));

        internal static MySqlNative.SQLSchemaAPIKey MySqlKey(string prefix) => Set(BehindTheCheck(new MySqlNative.SQLSchemaAPIKey("<SQLAPI/>"), 1, prefix),
            ("ServerName", Env("UPTEST_DB_HOST")), ("DatabaseName", Env("UPTEST_DB_NAME")), ("SQLUserID", Env("UPTEST_DB_USER")),
            ("SQLPassword", Env("UPTEST_DB_PASSWORD")), ("SpecifyPortNumber", true), ("PortNumber", int.Parse(Env("UPTEST_DB_PORT"))),
            ("UseTrustedConnection", false));

        internal static MySqlOdbc.SQLSchemaAPIKey OdbcKey(string prefix) => Set(BehindTheCheck(new MySqlOdbc.SQLSchemaAPIKey("<SQLAPI/>"), 2, prefix),
            ("DSN", Env("UPTEST_ODBC_DSN")), ("Catalog", Env("UPTEST_DB_NAME")),
            ("UseODBCLogin", true), ("ODBCLogin", Env("UPTEST_DB_USER")), ("ODBCPassword", Env("UPTEST_DB_PASSWORD")));


        internal const string Adt = "MSH|^~\\&|LAB|NORTH|HIS|SOUTH|20240105083000||ADT^A01|MSG00001|P|2.3\r" +
                                    "PID|1||12345^^^MRN||DOE^JOHN||19700101|M\r";

        // A small vendor definition (the DataSet the engine reads from <prefix>_SchemaMaster.VendorDefinition).
        internal static string VendorXml()
        {
            var ds = new DataSet("CYMETIA_VENDOR");
            DataTable T(string name, params string[] cols) { var t = ds.Tables.Add(name); foreach (var c in cols) t.Columns.Add(c); return t; }
            T("HL7_VENDORS", "ItemGUID", "Vendor", "Version", "Description", "Notes", "EncodingChars", "ExtendedChars", "FieldSeparator")
                .Rows.Add("V1", "Test Vendor", "2.3", "", "", "^~\\&", "0B|1C,0D|0D", "|");
            var segs = T("HL7_SEGMENTDEFINITIONS", "Segment", "Description", "ItemGUID", "Notes");
            var els = T("HL7_ELEMENTDEFINITIONS", "Segment", "FieldNumber", "HL7DataType", "Description", "Notes");
            foreach (var (seg, types) in new[] { ("MSH", "ST ST HD HD HD HD TS ST CM ST ID ID"), ("PID", "SI CX CX CX XPN XPN TS IS") })
            {
                segs.Rows.Add(seg, seg, seg, "");
                var list = types.Split(' ');
                for (int i = 0; i < list.Length; i++) els.Rows.Add(seg, i + 1, list[i], seg + "-" + (i + 1), "");
            }
            var dataTypes = T("HL7_DATATYPEDEFINITIONS", "HL7Type", "BaseType", "ItemGUID", "Description", "Notes");
            var comps = T("HL7_DATATYPECOMPONENTS", "HL7TYPE", "Component", "ComponentType", "Description", "Notes");
            foreach (var (type, parts) in new[] { ("ST", 1), ("ID", 1), ("IS", 1), ("SI", 1), ("TS", 1), ("HD", 3), ("CM", 3), ("CX", 4), ("XPN", 3) })
            {
                dataTypes.Rows.Add(type, "ST", type, type, "");
                for (int c = 1; c <= parts; c++) comps.Rows.Add(type, c, "ST", type + "." + c, "");
            }
            T("HL7_LUTABLENAMES", "TableName"); T("HL7_LUTABLES", "TableName"); T("HL7_MSGTYPEDEFINITIONS", "MsgType");
            var sw = new StringWriter();
            ds.WriteXml(sw, XmlWriteMode.WriteSchema);
            return sw.ToString();
        }

        // The shipped schema script, for a test prefix, and the vendor definition in its master table.
        internal static void CreateSchema(string prefix)
        {
            using (var c = new MySqlConnection($"server={Env("UPTEST_DB_HOST")};port={Env("UPTEST_DB_PORT")};database={Env("UPTEST_DB_NAME")};uid={Env("UPTEST_DB_USER")};pwd={Env("UPTEST_DB_PASSWORD")}"))
            {
                c.Open();
                var drop = new List<string>();
                using (var r = new MySqlCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME LIKE @p", c) { Parameters = { new MySqlParameter("@p", prefix + "\\_%") } }.ExecuteReader())
                    while (r.Read()) drop.Add(r.GetString(0));
                foreach (var t in drop) new MySqlCommand("DROP TABLE " + t, c).ExecuteNonQuery();
                string script = File.ReadAllText(Path.Combine(Path.GetDirectoryName(new Uri(typeof(MySqlOdbc.SQLSchemaAPIKey).Assembly.CodeBase).LocalPath), "UltraPortMySQLSchema.sql"));
                new MySqlCommand(script.Replace("HL7_", prefix + "_"), c).ExecuteNonQuery();
                new MySqlCommand($"INSERT INTO {prefix}_SchemaMaster (APIKey, APIKeyModified, VendorDefinition) VALUES ('', NOW(), @v)", c) { Parameters = { new MySqlParameter("@v", VendorXml()) } }.ExecuteNonQuery();
            }
        }

        [Fact]
        public void KeysReportAndRefuseAbsentMalformedAndExpiredKeys()
        {
            string file = Path.Combine(Path.GetTempPath(), "sqlapi-malformed.xml");
            File.WriteAllText(file, "<SQLAPI ID=\"X\" CREATED=\"not a date\" KEY=\"\"/>");
            var fromFile = new MySqlOdbc.SQLSchemaAPIKey(file);
            Assert.False(fromFile.IsRunnable);
            Assert.Equal("Invalid API Key", fromFile.LastError);
            var absent = new MySqlNative.SQLSchemaAPIKey(Path.Combine(Path.GetTempPath(), "no-such-key.xml"));
            Assert.False(absent.IsRunnable);
            Assert.Contains("IsRunnable: NO!", absent.Report());
            Assert.Contains("Database Connection: Verified", MySqlKey("T16").Report());
            Assert.False(new SqlServerNative.SQLSchemaAPIKey("<SQLAPI").IsRunnable);
            Assert.False(new SqlServerOdbc.SQLSchemaAPIKey("").IsRunnable);
            var expired = Set(MySqlKey("T16"), ("CreatedOn", DateTime.Now.AddDays(-61)));
            Assert.False(expired.IsRunnable);
            Assert.StartsWith("This API Key expired on", expired.LastError);
            var wrongPlatform = Set(MySqlKey("T16"), ("SchemaType", 2));
            Assert.False(wrongPlatform.IsRunnable);
            Assert.Null(wrongPlatform.NewSchemaConnector());
        }

        // SQL Server does not run here: port 1 of this machine is closed.
        static SqlServerNative.SQLSchemaAPIKey SqlServerKey() => Set(BehindTheCheck(new SqlServerNative.SQLSchemaAPIKey("<SQLAPI/>"), 0, "T18"),
            ("ServerName", Env("UPTEST_DB_HOST") + ",1"), ("DatabaseName", "uptest"), ("SQLUserID", "sa"), ("SQLPassword", "x"), ("ConnectionTimeout", 5));

        static object New(Type t, params object[] args) => Activator.CreateInstance(t, Any, null, args, null);

        [Fact]
        public void SqlServerLibrariesReportAFailedConnection()
        {
            var c1 = SqlServerKey().NewSchemaConnector();
            Assert.False(c1.VerifyConnection());
            Assert.NotEqual("", c1.LastError);
            Assert.False(Set(c1, ("SQLPassword", "")).VerifyConnection());
            Assert.Contains("Password is missing", c1.LastError);
            var ms2 = Set(BehindTheCheck(new SqlServerOdbc.SQLSchemaAPIKey("<SQLAPI/>"), 3, "T15"), ("DSN", "NoSuchDsn"));
            var c2 = ms2.NewSchemaConnector();
            Assert.False(c2.VerifyConnection());
            Assert.NotEqual("", c2.LastError);
        }

        [Fact]
        public void SqlServerTrainingSuggestsTSql()
        {
            var key = SqlServerKey();
            var trainer = New(typeof(SqlServerNative.SQLSchemaAPIKey).Assembly.GetType("UltraPortSQLObjects.SchemaTrainer"), key, Adt, key.NewEncoder());
            ((SortedList<string, string>)trainer.GetType().GetField("MissingSegmentTables", Any).GetValue(trainer)).Add("ZZZ", "ZZZ");
            var results = (SqlServerNative.SchemaTrainingResults)New(typeof(SqlServerNative.SchemaTrainingResults), trainer, false);
            Assert.StartsWith("CREATE TABLE T18_Segment_ZZZ_A (", results.AddSegmentSuggestions[0]);
            Assert.Contains("ZZZ_F40_C0 Varchar(max) NULL", results.AddSegmentSuggestions[0]);
            Assert.Contains(results.AddSegmentSuggestions, s => s.Contains("T18_Segment_ZZZ_B"));
        }

        [Fact]
        public void SqlServerOdbcTrainingSuggestsTSql()
        {
            var key = Set(BehindTheCheck(new SqlServerOdbc.SQLSchemaAPIKey("<SQLAPI/>"), 3, "T15"), ("DSN", "NoSuchDsn"));
            var asm = typeof(SqlServerOdbc.SQLSchemaAPIKey).Assembly;
            var trainer = New(asm.GetType("UltraPortMSSQLOdbcObjects.SchemaTrainer"), key, Adt, key.NewEncoder());
            ((SortedList<string, string>)trainer.GetType().GetField("MissingSegmentTables", Any).GetValue(trainer)).Add("ZZZ", "ZZZ");
            var table = New(asm.GetType("UltraPortMSSQLOdbcObjects.UPSTable"), null, "T15_Segment_PID_A");
            var column = Set(New(asm.GetType("UltraPortMSSQLOdbcObjects.SchemaTrainerColumn"), key, table, "PID_F9_C0"),
                ("Exists", true), ("Value", new string('x', 600)), ("SuggestedSize", 610L));
            ((System.Collections.IDictionary)trainer.GetType().GetField("MessageDataColumns", Any).GetValue(trainer)).Add("C", column);
            var results = (SqlServerOdbc.SchemaTrainingResults)New(typeof(SqlServerOdbc.SchemaTrainingResults), trainer, false);
            Assert.Contains("ZZZ_F40_C0 Varchar(max) NULL", results.AddSegmentSuggestions[0]);
            Assert.Contains("ALTER TABLE T15_Segment_PID_A ALTER COLUMN PID_F9_C0 Varchar(MAX) NULL;", results.AlterColumnSuggestions[0]);
        }

        [Fact]
        public void HtmlReportsOnSegmentsAndDataTypes()
        {
            var key = SqlServerKey();
            key.GetType().GetMethod("LoadMyVendorDef", Any).Invoke(key, new object[] { VendorXml() });
            var reports = new SqlServerNative.HTMLHL7Reports(key);
            string segments = reports.CreateAllSegmentsReport();
            Assert.Contains("2 Defined Segments", segments);
            Assert.Contains("PID", segments);
            Assert.Contains("XPN", reports.CreateAllDataTypesReport());
            Assert.Contains("<html>", reports.CreateSegmentReport("MSH"));
            // A reload leaves the old segments to the finalizer; a field held from them keeps its type.
            var definition = key.NewDefinitionDataClass(VendorXml());
            var name = definition.GetSegment("PID").Field(5);
            Assert.True(definition.OpenVendor(VendorXml()), definition.LastError);
            GC.Collect();
            GC.WaitForPendingFinalizers();
            Assert.Equal(3, name.ComponentCount);
        }

        [Fact]
        public void AnalyseStringAndFileThenTrainAndImportTheBatch()
        {
            CreateSchema("T16B");
            var key = MySqlKey("T16B");
            string two = Adt + Adt.Replace("MSG00001", "MSG00002").Replace("DOE^JOHN", "ROE^JANE");
            var analyzer = key.NewHL7StringAnalyzer(two);
            Assert.Equal(2, analyzer.Count());
            Assert.All(analyzer.TrainMessages(true), r => Assert.True(r.TrainingWasSuccessful, r.LastError));
            Assert.All(analyzer.ImportMessages(), r => Assert.True(r.OperationWasSuccessful, r.LastError));
            Assert.Equal(2, key.NewSchemaConnector().OpenSQLDataTable("SELECT MessageID FROM T16B_HL7Data", "d").Rows.Count);

            string file = Path.Combine(Path.GetTempPath(), "two-messages.hl7");
            File.WriteAllText(file, two);
            var fileAnalyzer = key.NewFileAnalyzer();
            Assert.True(fileAnalyzer.AnalyzeFile(file), fileAnalyzer.LastError);
            Assert.Equal(2, fileAnalyzer.MessageCount);
            Assert.Equal("MSG00002", fileAnalyzer.GetHL7Message(2).MessageControlID);
            // Characters of more than one byte in the file's encoding, or bytes the system's does not read.
            foreach (var encoding in new[] { new System.Text.UTF8Encoding(false), System.Text.Encoding.GetEncoding(28591) })
            {
                File.WriteAllText(file + encoding.WebName, two.Replace("DOE^JOHN", "MÜLLER^JOSÉ"), encoding);
                Assert.True(fileAnalyzer.AnalyzeFile(file + encoding.WebName), fileAnalyzer.LastError);
                Assert.StartsWith("MSH|", fileAnalyzer.GetRawHL7(2));
                Assert.Equal("MSG00002", fileAnalyzer.GetHL7Message(2).MessageControlID);
            }
        }

        [Fact]
        public void InspectTheSchema()
        {
            CreateSchema("T16S");
            var info = MySqlKey("T16S").NewSQLSchemaInfo();
            Assert.True(info.SchemaIsLoaded, info.LastError);
            Assert.True(info.Validate(), info.LastError);
            Assert.True(info.SegmentExistsInSchema("PID"));
            Assert.False(info.SegmentExistsInSchema("ZZZ"));
            Assert.True(info.GetSchemaTable("T16S_HL7Data").Exists);
            Assert.False(info.GetSchemaTable("T16S_Nothing").Exists);
            CreateSchema("t16l");
            Assert.True(MySqlKey("t16l").NewSQLSchemaInfo().GetUPSHL7SegmentTables("PID").Exists);
        }

        [Fact]
        public void HL7DatesAndTheMessageEncoder()
        {
            var date = MySqlKey("T16").HL7Date("20240105083000");
            Assert.Equal(new DateTime(2024, 1, 5, 8, 30, 0), date.DateValue);
            Assert.StartsWith("20240105083000", date.HL7Value());
            Assert.StartsWith("20240105083000.000", date.HL7Value(MySqlNative.HL7DateTimePrecision.enMilliseconds));
            Assert.False(new MySqlOdbc.HL7DateConverter().ConvertHL7DateString("2024-13-45"));
            Assert.Equal(new DateTime(2024, 1, 5, 8, 30, 0), new MySqlOdbc.HL7DateConverter("20240105083000+0100").DateValue);
            var pid = MySqlKey("T16").NewHL7Message(Adt.Replace("12345^^^MRN", "12345&A&B^^^MRN")).GetSegment(2);
            Assert.Equal(("12345", "A"), (pid.Field(3).GetComponentValue(1), pid.Field(3).GetComponentValue(1, 1, 2)));
            var encoder = new MySqlOdbc.HL7MessageEncoder();
            Assert.True(encoder.IsANSI());
            Assert.True(encoder.SetEncodingCharacters("^~\\&"));
            encoder.FieldDelimiter = "^";
            Assert.False(encoder.Validate());
        }

        [Fact]
        public void ConnectAndRunSqlThroughMySqlData()
        {
            var conn = MySqlKey("T16").NewSchemaConnector();
            Assert.True(conn.VerifyConnection(), conn.LastError);
            Assert.True(conn.ExecuteSQL("DROP TABLE IF EXISTS t16_probe"), conn.LastError);
            Assert.True(conn.RunTransaction(new List<string> { "CREATE TABLE t16_probe (id INT, name VARCHAR(20))", "INSERT INTO t16_probe VALUES (1, 'one')" }), conn.LastError);
            Assert.Equal("one", conn.OpenSQLDataTable("SELECT name FROM t16_probe", "probe").Rows[0]["name"]);
            Assert.Single(conn.OpenSQLQuery("SELECT * FROM t16_probe", "probe").Tables["probe"].Rows);
            Assert.Single(conn.OpenSQLDataTable("SELECT * FROM t16_probe", "probe", true).Rows);
            var two = conn.OpenSQLQueries(new List<MySqlNative.HSQLQueryItem> { new MySqlNative.HSQLQueryItem("SELECT id FROM t16_probe;", "ids"), new MySqlNative.HSQLQueryItem("SELECT name FROM t16_probe;", "names") }, true);
            Assert.Equal(new[] { "ids", "names" }, two.Tables.Cast<DataTable>().Select(t => t.TableName));
            Assert.Equal(("one", 20), ((string)two.Tables["names"].Rows[0]["name"], two.Tables["names"].Columns["name"].MaxLength));
            Assert.False(conn.RunTransaction(new List<string> { "INSERT INTO t16_probe VALUES (2, 'two')", "KILL CONNECTION_ID()" }));
            Assert.NotEqual("", conn.LastError);
            Assert.Single(conn.OpenSQLDataTable("SELECT * FROM t16_probe", "probe").Rows);
            conn.CloseConnection();
            Assert.False(Set(conn, ("SQLPassword", "")).VerifyConnection());
            Assert.Contains("Password is missing", conn.LastError);
        }

        [Fact]
        public void ConnectAndRunSqlThroughOdbc()
        {
            var conn = OdbcKey("T17").NewSchemaConnector();
            Assert.True(conn.VerifyConnection(), conn.LastError);
            Assert.True(conn.ExecuteSQL("DROP TABLE IF EXISTS t17_probe"), conn.LastError);
            Assert.True(conn.RunTransaction(new List<string> { "CREATE TABLE t17_probe (id INT, name VARCHAR(20))", "INSERT INTO t17_probe VALUES (1, 'one')" }), conn.LastError);
            Assert.Equal("one", conn.OpenSQLDataTable("SELECT name FROM t17_probe", "probe").Rows[0]["name"]);
            Assert.Single(conn.OpenSQLQuery("SELECT * FROM t17_probe", "probe").Tables["probe"].Rows);
            Assert.Single(conn.OpenSQLDataTable("SELECT * FROM t17_probe", "probe", true).Rows);
            var one = conn.OpenSQLQueries(new List<MySqlOdbc.HSQLQueryItem> { new MySqlOdbc.HSQLQueryItem("SELECT name FROM t17_probe", "names") }, true);
            Assert.Equal(new[] { "names" }, one.Tables.Cast<DataTable>().Select(t => t.TableName));
            Assert.Equal("one", one.Tables["names"].Rows[0]["name"]);
            Assert.False(conn.RunTransaction(new List<string> { "INSERT INTO t17_probe VALUES (2, 'two')", "KILL CONNECTION_ID()" }));
            Assert.NotEqual("", conn.LastError);
            Assert.Single(conn.OpenSQLDataTable("SELECT * FROM t17_probe", "probe").Rows);
            conn.CloseConnection();
            Assert.False(Set(conn, ("ODBCPassword", "")).VerifyConnection());
            Assert.Contains("Password is missing", conn.LastError);
        }
    
        [Fact]
        public void TrainImportAndReadBackThroughMySqlData()
        {
            CreateSchema("T16I");
            var key = MySqlKey("T16I");
            var msg = key.NewHL7Message(Adt);
            Assert.True(msg.IsLoaded, msg.LastError);
            Assert.Equal(("ADT", "A01", "MSG00001", "LAB"), (msg.MessageType, msg.MessageEvent, msg.MessageControlID, msg.SendingApplication));
            var training = msg.TrainMessage(true);
            Assert.True(training.TrainingWasSuccessful, training.LastError + training.GetReport());
            Assert.True(msg.ImportMessage(), msg.LastError);

            var schema = key.NewSchemaNavigator();
            var info = schema.FindMessage(msg.PartnerAPP, "MSG00001");
            Assert.Equal(msg.MessageID, info.MessageID);
            Assert.Equal(Adt, info.HL7Message);
            Assert.Equal("ADT", schema.GetHL7DataInfo(msg.MessageID).MsgType);
            var manifest = schema.OpenMessage(msg.MessageID);
            Assert.Equal(2, manifest.SegmentCount);
            Assert.True(manifest.SegmentExists("PID"));

            // A reload whose import fails keeps the message loaded before (the schema script names the ACK table T16I_MessageAcks).
            Set(key, ("MessageACKSTableName", "T16I_MessageAcks"));
            Assert.True(key.NewSchemaConnector().ExecuteSQL("CREATE TRIGGER T16I_Refuse BEFORE INSERT ON T16I_Segment_PID_A FOR EACH ROW SIGNAL SQLSTATE '45000'"));
            Assert.False(key.NewHL7Message(Adt).ImportMessage());
            Assert.Equal(Adt, schema.FindMessage(msg.PartnerAPP, "MSG00001").HL7Message);
            Assert.Equal(2, schema.OpenMessage(msg.MessageID).SegmentCount);
        }
    
        [Fact]
        public void WarningLevelsDecideOnTruncationAndUnknownSegmentsFieldsAndComponents()
        {
            CreateSchema("T16W");
            var key = MySqlKey("T16W");
            Assert.True(key.NewHL7Message(Adt).TrainMessage(true).TrainingWasSuccessful);
            string twoPids = Adt.Replace("DOE^JOHN", new string('D', 40) + "^JOHN") + "PID|2||12346^^^MRN||ROE^JANE|" + new string('M', 40) + "\r";
            var suggested = key.NewHL7Message(twoPids).TrainMessage(false);
            Assert.Contains(suggested.AlterColumnSuggestions, s => s.Contains("MODIFY COLUMN PID_F5_C1 Varchar(45)"));
            Assert.Contains(suggested.AddColumnSuggestions, s => s.Contains("ADD PID_F6_C1 Varchar(45)"));
            var log = MySqlNative.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO;
            Set(key, ("AutoTrain", false), ("AllowAPIToAlterSchema", false), ("DataTruncationWarningLevel", log),
                ("UnknownSegmentWarningLevel", log), ("UnknownFieldWarningLevel", log), ("UnknownComponentWarningLevel", log));
            string odd = Adt.Replace("MSG00001", "MSG00009").Replace("DOE^JOHN", new string('D', 40) + "^JOHN^Q") + "ZZZ|1\r";

            var msg = key.NewHL7Message(odd);
            Assert.True(msg.ImportMessage(), msg.LastError);
            var errors = key.NewSchemaConnector().OpenSQLDataTable("SELECT ErrorMessage FROM T16W_MessageErrors WHERE MessageID = '" + msg.MessageID + "'", "e");
            string all = string.Join("\n", errors.Rows.Cast<DataRow>().Select(r => r[0]));
            Assert.Contains("[ZZZ]", all);
            Assert.Contains("truncated to 30 bytes from 45", all);
            Assert.Contains("PID_F5_C3", all);

            var fatal = key.NewHL7Message(odd.Replace("MSG00009", "MSG00010"));
            fatal.UnknownSegmentWarningLevel = MySqlNative.SQL_IMPORTAPIWARNINGLEVEL.enSQLFatal;
            Assert.False(fatal.ImportMessage());
            Assert.Contains("Missing Segment Tables", fatal.LastError);
        }
    }
}
