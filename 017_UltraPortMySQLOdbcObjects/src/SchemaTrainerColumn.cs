/*
 * Models a column checked against sample data: it measures a value against the column's width and
 * writes a commented SQL script suggesting how to add or widen the column. SuggestedSize is the
 * shared state; both constructors start it at ColumnSize, and reading TruncatedValue raises it
 * when Value is longer. HasTruncationIssues compares SuggestedSize with ColumnSize, and the two
 * SQL builders return text only for the case that applies. AddColumnSQL handles missing columns
 * and AlterTableSQL existing ones, so TruncatedValue should be read with Value set before
 * AlterTableSQL is called.
 */
using System;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    internal class SchemaTrainerColumn : UPSColumn
    {

        /// <summary>
        /// Value is the sample that TruncatedValue measures; OffendingValue is only echoed in the
        /// AlterTableSQL report.
        /// </summary>
        public string Value { get; internal set; } = "";
        internal string OffendingValue { get; set; } = "";

        internal SchemaTrainerColumn(SQLSchemaAPIKey oKey, UPSTable oParent, string columnName) : base(oKey, oParent, columnName)
        {
            // Starting at ColumnSize means no truncation is reported until a longer value has been
            // measured.
            SuggestedSize = ColumnSize;
        }

        internal SchemaTrainerColumn(UPSColumn oSource) : base(oSource)
        {
            SuggestedSize = ColumnSize;
        }
        public long SuggestedSize { get; internal set; }
        internal bool IsC0Column { get; set; }
        /// <summary>
        /// The getter has a side effect: with ColumnSize 20 and a 35-character Value, SuggestedSize
        /// becomes 35 plus the padding constant and the first 20 characters are returned.
        /// SuggestedSize only grows, because it is raised only when the length exceeds the current
        /// suggestion.
        /// </summary>
        public string TruncatedValue
        {
            get
            {
                if (string.IsNullOrEmpty(Value))
                {
                    return "";
                }
                if (Value.Length > ColumnSize)
                {
                    if (Value.Length > SuggestedSize)
                    {
                        SuggestedSize = (Value.Length + UsefulStrings.TruncatedColumnPaddingSize);
                    }
                    return Value.Substring(0, (int)ColumnSize);
                }
                return Value;
            }
        }

        /// <summary>
        /// Missing columns never count as truncated, since there is no existing width to compare
        /// against.
        /// </summary>
        public bool HasTruncationIssues()
        {
            if (Exists == false)
            {
                return false;
            }

            if (SuggestedSize > ColumnSize)
            {
                return true;
            }

            return false;
        }

        internal string AddColumnSQL()
        {
            try
            {
                if (Exists)
                {
                    return ""; // no tricks with existing COLUMNS!!
                }
                // Takes the larger of SuggestedSize and ColumnSize, then applies a floor of 30;
                // for example, 10 and 20 give 20, which is raised to 30.
                long nSize = SuggestedSize;
                if (SuggestedSize < ColumnSize)
                {
                    nSize = ColumnSize;
                }

                if (nSize < 30) // you can't create a column sooo small, stupid mysql added a new rule
                {
                    nSize = 30; // arbitry value, maybe we should set the min at 64 bytes. 
                }

                StringBuilder oSB = new StringBuilder("");
                string vbCrLf = System.Environment.NewLine;
                string sSQL;
                // The MSSQL platform gets Varchar(MAX) here and other platforms get longtext; the
                // Varchar branch below is the same for both.
                if (nSize > 512) // mysql dies when creating varchar, jus the longest value, lets just move it to longtext
                {
                    sSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " Varchar(MAX) Null;" : " longtext Null;");
                }
                else
                {
                    sSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + " Varchar(" + nSize.ToString() + ") Null;";
                }


                // The description sits inside a block comment so the whole result can run as a
                // script.
                oSB.Append("/*" + vbCrLf);
                oSB.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] is missing." + vbCrLf);
                oSB.Append("-" + vbCrLf);
                oSB.Append("---------------Suggested Fix------------------" + vbCrLf);
                oSB.Append("*/" + vbCrLf + vbCrLf);
                oSB.Append(sSQL + vbCrLf + vbCrLf);

                return oSB.ToString();
            }
            catch (Exception ex)
            {
                // Failures come back as an SQL comment instead of throwing, so a batch of
                // suggestions can still be concatenated.
                return "/* Error: " + ex.Message + "*/";
            }
        }

        internal string AlterTableSQL()
        {
            try
            {
                if (Exists == false)
                {
                    return ""; // now tricks with missing COLUMNS!!
                }

                if (HasTruncationIssues() == false)
                {
                    return ""; // now tricks with columns we dont need to fix
                }

                // Returns nothing when SuggestedSize already fits the column.
                if (ColumnSize >= SuggestedSize)
                {
                    return ""; // now tricks with columns we dont need to fix, they are already fixed
                }
                long nSize = SuggestedSize;
                if (SuggestedSize < ColumnSize)
                {
                    return ""; // we wont decrease the size!!
                }

                StringBuilder oSB = new StringBuilder("");
                string vbCrLf = System.Environment.NewLine;
                // The MSSQL platform uses ALTER COLUMN and others use MODIFY COLUMN. No
                // 30-character floor is needed, because reaching this point implies SuggestedSize
                // exceeds ColumnSize.
                string sSQL = "ALTER TABLE " + TableName + (MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " ALTER COLUMN " : " MODIFY COLUMN ") + ColumnName;
                if (nSize > 512) // mysql dies when creating varchar, jus the longest value, lets just move it to longtext
                {
                    sSQL += MyKey.APIPlatform == SQLAPIKeyPlatform.SAP_MSSQLServerODBC ? " Varchar(MAX) NULL;" : " longtext NULL;";
                }
                else
                {
                    sSQL += " Varchar(" + nSize.ToString() + ") NULL;"; // SQL08 error fix
                }


                oSB.Append("/*" + vbCrLf);

                // This measures Value, not OffendingValue, so the reported size comes from Value.
                _ = TruncatedValue; // updates SuggestedSize
                string sValue = OffendingValue;
                // A long value is cut for the report; an 80-character value shows 50 characters
                // followed by "...[+30 more characters]".
                if (sValue.Length > 50)
                {
                    sValue = oVB.TruncateTo(OffendingValue, 50) + "...[+" + (OffendingValue.Length - 50).ToString() + " more characters]";
                }
                sValue = sValue.Replace("*/", "* /");


                oSB.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] a truncation issue was detected." + vbCrLf);
                oSB.Append("-Value Detected: " + sValue + vbCrLf);
                oSB.Append("-Value Size: " + SuggestedSize.ToString() + " characters." + vbCrLf);
                oSB.Append("-Would be Truncated to " + ColumnSize.ToString() + " characters." + vbCrLf);
                oSB.Append("---------------Suggested Fix------------------" + vbCrLf);
                oSB.Append("*/" + vbCrLf + vbCrLf);
                oSB.Append(sSQL + vbCrLf + vbCrLf);

                return oSB.ToString();
            }
            catch (Exception ex)
            {
                return "/* Error: " + ex.Message + "*/";
            }
        }
    }
}
