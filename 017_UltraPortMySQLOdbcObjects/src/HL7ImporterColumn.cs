/*
 * Tracks one column of an HL7 segment occurrence against its database column size, and produces
 * SQL scripts when a column is missing or too narrow. SetValue stores a value and, if it is longer
 * than the column, records it as the offending value and raises SuggestedSize. TruncatedValue cuts
 * the value to ColumnSize for insertion. HasTruncationIssues, AddColumnSQL and AlterTableSQL then
 * read SuggestedSize and OffendingValue to build commented ALTER TABLE statements. The statement
 * syntax depends on whether the key's platform is SAP_MSSQLServerODBC.
 */
using System;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    class HL7ImporterColumn : UPSColumn
    {
        /// <summary>
        /// Backing store for SuggestedSize; it is written only through that property's setter, so
        /// it never exceeds int.MaxValue.
        /// </summary>
        private long _SuggestedSize { get; set; } = 0;
        public string MessageID
        {
            get;
            internal set;
        } = "";

        public string Value
        {
            get;
            internal set;
        } = "";

        /// <summary>
        /// Holds the last value that exceeded both ColumnSize and the SuggestedSize at that time,
        /// so it is the longest offending value seen; AlterTableSQL shows it in its report.
        /// </summary>
        internal string OffendingValue { get; set; } = "";
        internal HL7ImporterColumn(SQLSchemaAPIKey oKey, UPSTable oParent, string columnName, int segmentIndex)
            :base(oKey, oParent, columnName)
        {
            // SuggestedSize starts equal to the column size, so HasTruncationIssues stays false
            // until a longer value arrives.
            SuggestedSize = ColumnSize;
            SegmentIndex = segmentIndex;
        }

        internal HL7ImporterColumn(UPSColumn oSource, int segmentIndex)
            :base(oSource)
        {
            SuggestedSize = ColumnSize;
            SegmentIndex = segmentIndex;
        }

        internal int SegmentIndex { get; set; }

        /// <summary>
        /// Prefixing the segment index keeps the same column distinct across repeated segments,
        /// e.g. index 2 gives "2." followed by Key.
        /// </summary>
        public string ColumnKey
        {
            get { return SegmentIndex.ToString() + "." + Key; }
        }

        public long SuggestedSize
        {
            get { return _SuggestedSize; }
            // The value is capped at int.MaxValue because AddColumnSQL and AlterTableSQL cast
            // SuggestedSize to int.
            set
            {//some algos don't detect the value for truncation correctly - so this is the catch-all
                if(value > int.MaxValue)
                {
                    _SuggestedSize = int.MaxValue;
                    return;
                }
                _SuggestedSize = value;
            }
        }

        internal bool IsC0Column { get; set; } = false;

        /// <summary>
        /// Null or empty input stores "" and leaves the sizes alone. Example: ColumnSize 20,
        /// SuggestedSize 20 and a 35-character value set OffendingValue to that value and
        /// SuggestedSize to 35 plus the padding. A later 30-character value then changes neither of
        /// them.
        /// </summary>
        public void SetValue(string sVal)
        {
            if(string.IsNullOrEmpty(sVal))
            {
                Value = "";
                return;
            }

            Value = sVal;
            if(Value.Length > ColumnSize)
            {
                if(Value.Length > SuggestedSize)
                {
                    OffendingValue = Value;
                    SuggestedSize = OffendingValue.Length + UsefulStrings.TruncatedColumnPaddingSize;
                }
            }
        }

        public string TruncatedValue
        {
            // Reading this property can raise SuggestedSize, but it never sets OffendingValue. An
            // over-long value is returned cut to its first ColumnSize characters.
            get
            {
                if (string.IsNullOrEmpty(Value)) return "";
                if(Value.Length > ColumnSize)
                {
                    if(Value.Length > SuggestedSize)
                    {
                        SuggestedSize = Value.Length + UsefulStrings.TruncatedColumnPaddingSize;
                    }
                    return Value.Substring(0, (int) ColumnSize);
                }

                return Value;
            }
        }

        /// <summary>
        /// Columns that do not exist never report truncation, because AddColumnSQL handles them
        /// instead.
        /// </summary>
        public bool HasTruncationIssues()
        {
            if (!Exists) return false;
            if (SuggestedSize > ColumnSize) return true;
            return false;
        }

        /// <summary>
        /// Runs only for missing columns. The size is the larger of SuggestedSize and ColumnSize,
        /// with a floor of 30; e.g. 12 and 0 give Varchar(30). Above 512, an unbounded text type is
        /// used instead. Any exception is returned as an SQL comment rather than thrown.
        /// </summary>
        internal string AddColumnSQL()
        {
            try
            {
                if (Exists) return "";
                int iSugg = (int) SuggestedSize;
                if(SuggestedSize < ColumnSize)
                {
                    iSugg = (int) ColumnSize;
                }

                if (iSugg < 30) iSugg = 30;
                StringBuilder sb = new StringBuilder("");
                string nl = Environment.NewLine;

                string sALTERSt;

                if (iSugg > 512)
                {
                    sALTERSt = "ALTER TABLE " + TableName + " ADD " + ColumnName + (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " Varchar(MAX) Null;" : " longtext Null;");
                }
                else
                {
                    sALTERSt = "ALTER TABLE " + TableName + " ADD " + ColumnName +
                        " Varchar(" + iSugg.ToString() + ") Null;";
                }


                sb.Append("/*" + nl);
                sb.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] is missing." + nl);
                sb.Append("-" + nl);
                sb.Append("---------------Suggested Fix------------------" + nl);
                sb.Append("*/" + nl + nl);
                sb.Append(sALTERSt + nl + nl);
                return sb.ToString();

            }
            catch (Exception ex)
            {
                return "/* Error: " + ex.Message + "*/";
            }
        }

        internal string AlterTableSQL()
        {
            try
            {
                if (!Exists) return "";
                if (! HasTruncationIssues()) return "";
                // No script is produced unless the current value or the offending value is
                // actually longer than the column.
                if (ColumnSize >= Value.Length && ColumnSize >= OffendingValue.Length) return "";
                int iSugg = (int) SuggestedSize;
                if (SuggestedSize < ColumnSize) return "";
                StringBuilder sb = new StringBuilder("");
                string nl = Environment.NewLine;

                string sALTERSt = "ALTER TABLE " + TableName + (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " ALTER COLUMN " : " MODIFY COLUMN ") + ColumnName;
                if (iSugg > 512)
                {
                    sALTERSt += MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " Varchar(MAX) NULL;" : " longtext NULL;";
                }
                else
                {
                    sALTERSt += " Varchar(" + iSugg.ToString() + ") NULL;";
                }


                sb.Append("/*" + nl);
                string sVal = TruncatedValue;

                string sOsVal = OffendingValue;
                // Long offending values are shortened for the report. An 80-character value
                // becomes its first 50 characters, as returned by TruncateTo, followed by "...[+30
                // more characters]".
                if(sOsVal.Length > 50)
                {
                    sOsVal = oVB.TruncateTo(OffendingValue, 50) + "...[+" + (OffendingValue.Length - 50).ToString() + " more characters]";
                }

                sb.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] " + "a truncation issue was detected." + nl);
                sb.Append("-Value Detected: " + sOsVal + nl);
                sb.Append("-Value Size: " + SuggestedSize.ToString() + " characters." + nl);
                sb.Append("-Would be Truncated to " + ColumnSize.ToString() + " characters." + nl);
                sb.Append("---------------Suggested Fix------------------" + nl);
                sb.Append("*/" + nl + nl);
                sb.Append(sALTERSt + nl + nl);
                return sb.ToString();

            }
            catch (Exception ex)
            {
                return "/* Error: " + ex.Message + "*/";
            }
        }
    }
}
