using System;
using System.IO;
using System.Reflection;
using SchemaEngineAPI;
using UltraPortHL7FW462;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// The API-key reader (012). No key is made: the reader refuses without the EULA, and the tests
    /// go on behind that check (reflection), as a valid key would leave the reader.
    /// </summary>
    public class KeyReaderTests
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        static APIKeyReader Reader() => new APIKeyReader("<SQLAPI/>", new UltraPortHL7Controller("TEST"));

        static bool Refresh(APIKeyReader r, string keyOrFile) => (bool)typeof(APIKeyReader).GetMethod("Refresh", Any).Invoke(r, new object[] { keyOrFile });

        [Fact]
        public void ReaderRefusesWithoutTheEulaAndOnBadKeys()
        {
            var reader = Reader();
            Assert.Equal("Invalid object settings.", reader.LastError);
            Assert.False(reader.IsReadable);
            Assert.StartsWith("Your API Key was not readable.", reader.Report());
            Assert.Null(reader.GetVendorDefinition());

            Assert.False(Refresh(reader, "<SQLAPI"));
            Assert.Equal(33111, reader.LastException.ExceptionNumber);
            Assert.False(Refresh(reader, Path.Combine(Path.GetTempPath(), "no-such-key.xml")));
            Assert.Equal(33122, reader.LastException.ExceptionNumber);
            Assert.False(Refresh(reader, "<SQLAPI ID=\"X\" CREATED=\"not a date\" KEY=\"\"/>"));
            Assert.Equal(33104, reader.LastException.ExceptionNumber);
        }

        [Fact]
        public void ReaderReportsPlatformAndVendor()
        {
            var reader = Reader();
            SqlImportTests.Set(reader, ("SchemaType", 2), ("ProfileName", "Lab"), ("SchemaPrefix", "HL7"), ("DSN", "UPTEST"),
                ("VendorDefinition", Activator.CreateInstance(typeof(HL7DefinitionData), Any, null, new object[] { reader, SqlImportTests.VendorXml() }, null)));
            Assert.Equal(APIKeyPlatform.MySQLOdbc, reader.APIPlatform);
            Assert.Equal(APIKeyPlatform.enMySQLODBC, (APIKeyPlatform)reader.SchemaType);
            Assert.True(reader.VendorDefinition.IsLoaded);
            string report = reader.Report();
            Assert.Contains("Platform: MySQL (ODBC Connection)", report);
            Assert.Contains("DSN: UPTEST", report);
            Assert.Contains("Vendor Definition Name: Test Vendor", report);
            Assert.Equal("|", reader.NewEncoder().FieldDelimiter);
        }
    }
}
