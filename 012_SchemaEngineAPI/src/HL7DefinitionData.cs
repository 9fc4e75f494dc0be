using System;
using System.Data;

namespace SchemaEngineAPI
{
    /// <summary>
    /// The vendor definition an API key carries (its CYMETIA_VENDOR node), read as the engine's
    /// HL7DefinitionData reads it: the HL7_VENDORS row names the vendor and sets the message encoder.
    /// </summary>
    public class HL7DefinitionData
    {
        private readonly HL7MessageEncoder MyEncoder;

        public bool IsLoaded { get; private set; }
        public string VendorName { get; private set; } = "";
        public string VendorVersion { get; private set; } = "";

        /// <summary>
        /// Returns a copy, so changing it never alters this definition's delimiters.
        /// </summary>
        public HL7MessageEncoder VendorMessageEncoder
        {
            get { return MyEncoder.Copy(); }
        }

        internal HL7DefinitionData(APIKeyReader oKey, string xmlValue)
        {
            VBSFunctions oVB = oKey.oVB;
            MyEncoder = new HL7MessageEncoder(oKey);
            try
            {
                DataSet ds = oVB.XMLToDataSet(xmlValue);
                if (!ds.Tables.Contains("HL7_VENDORS") || ds.Tables["HL7_VENDORS"].Rows.Count == 0) return;
                DataRow dr = ds.Tables["HL7_VENDORS"].Rows[0];
                VendorName = oVB.StringFromDB(dr["Vendor"]);
                VendorVersion = oVB.StringFromDB(dr["Version"]);
                MyEncoder.SetEncodingCharacters(oVB.StringFromDB(dr["EncodingChars"]));
                string[] extended = oVB.Replace(oVB.StringFromDB(dr["ExtendedChars"]), ",", "-").Split('|');
                MyEncoder.BOM = oVB.FromAsciiHexString(extended[0]);
                MyEncoder.EOM = oVB.FromAsciiHexString(extended[1]);
                MyEncoder.SegmentDelimiter = oVB.FromAsciiHexString(extended[2]);
                MyEncoder.FieldDelimiter = oVB.StringFromDB(dr["FieldSeparator"]);
                IsLoaded = true;
            }
            catch (Exception)
            {
                IsLoaded = false;
            }
        }
    }
}
