/*
 * Captures the outcome of one HL7 message import and turns it into text. HL7ImporterColumn tracks
 * the values written to one segment-table column. It raises a suggested size whenever a value
 * outgrows the column, and it produces commented ALTER TABLE scripts that add a missing column or
 * widen a short one. HL7ImportResults copies counters, timings, connection details and the last
 * exception from an SQLHL7Importer once, in its constructor, and builds the missing-segment
 * messages at the same time. GetReport then rebuilds the report text from that snapshot on every
 * call.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace UltraPortSQLObjects {

#region HL7ImporterColumn - All storage for this class is at the column Index for it's parent [segment] table
/// <summary>
/// An object that represents a single column in an SQLTable.
/// </summary>
internal class HL7ImporterColumn : UPSColumn {
    #region MessageID
    public string MessageID {
        get;
        internal set;
    } = "";
    #endregion
    #region Value
    public string Value {
        get;
        internal set;
    } = "";
    #endregion

    #region Offending Value
    /// <summary>
    /// Holds the value that last raised SuggestedSize in SetValue; AlterTableSQL compares its
    /// length with ColumnSize and prints it in the report.
    /// </summary>
    internal string OffendingValue {
        get;
        set;
    } = "";
    #endregion

    /// <summary>
    /// SuggestedSize starts equal to ColumnSize, so HasTruncationIssues stays false until a value
    /// longer than the column is seen.
    /// </summary>
    internal HL7ImporterColumn(SQLSchemaAPIKey oKey, UPSTable oParent,string columnName, int segmentIndex) : base(oKey, oParent, columnName) {
        SuggestedSize = ColumnSize;
        SegmentIndex = segmentIndex;
    }
    
    internal HL7ImporterColumn(UPSColumn oSource, int segmentIndex) : base(oSource) {
        SuggestedSize = ColumnSize;
        SegmentIndex = segmentIndex;
    }

    #region Segment Index
    internal int SegmentIndex {
        get;
        set;
    }
    #endregion
    #region Column Key
    /// <summary>
    /// Combines the segment index with the base Key; for example, SegmentIndex 3 and Key "PID_5"
    /// give "3.PID_5".
    /// </summary>
    public string ColumnKey {
        get {
            return SegmentIndex.ToString() + "." + Key;
        }
    }
    #endregion

    #region Suggested Size
    /// <summary>
    /// Only grows after construction: SetValue and TruncatedValue raise it, and nothing shown
    /// lowers it.
    /// </summary>
    public int SuggestedSize {
        get;
        internal set;
    }
    #endregion
    #region Is C0 Column
    internal bool IsC0Column {
        get;
        set;
    } = false;
    #endregion


    #region Business Rules
    #region Set Value
    /// <summary>
    /// Null or empty input clears Value but leaves SuggestedSize and OffendingValue untouched, so
    /// an earlier oversize value is still reported.
    /// </summary>
    public void SetValue(string sVal) {
        if (string.IsNullOrEmpty(sVal)) {
            Value = "";
            return;
        }

        Value = sVal;
        // Both tests must pass to record a new offender. With ColumnSize 20 and SuggestedSize 20,
        // a 25-character value sets SuggestedSize to 25 plus the padding. A later 22-character
        // value is not above that, so nothing changes.
        if (Value.Length > ColumnSize) {
            if(Value.Length > SuggestedSize) {
                OffendingValue = Value;
                SuggestedSize = OffendingValue.Length + UsefulStrings.TruncatedColumnPaddingSize;
            }

        }
    }
    #endregion

    #region TruncatedValue
    /// <summary>
    /// Reading this property can raise SuggestedSize as a side effect, but it never updates
    /// OffendingValue. With ColumnSize 10 and a 14-character Value, it returns the first 10
    /// characters.
    /// </summary>
    public string TruncatedValue {
        get {
            if (string.IsNullOrEmpty(Value)) {
                return "";
            }
            if (Value.Length > ColumnSize) {
                if (Value.Length > SuggestedSize) {
                    SuggestedSize = Value.Length + UsefulStrings.TruncatedColumnPaddingSize;
                }
                return Value.Substring(0, ColumnSize);
            }
            return Value;
        }
    }
    #endregion

    #region HasTruncationIssues
    /// <summary>
    /// Columns that do not exist never report truncation; AddColumnSQL covers those instead.
    /// </summary>
    public bool HasTruncationIssues() {
        if (!Exists) {
            return false;
        }
        if (SuggestedSize > ColumnSize) {
            return true;
        }
        return false;
    }
    #endregion
    #region App Methods
    #region AddColumnSQL
    /// <summary>
    /// Yields a script only for a column that does not exist yet; for an existing column it returns
    /// an empty string.
    /// </summary>
    internal string AddColumnSQL() {
        try {
            if (Exists) {
                return "";
            }
            // The final size is the larger of SuggestedSize and ColumnSize, but at least 30. For
            // example, sizes 10 and 10 give Varchar(30).
            int iFinalSize = SuggestedSize;
            if (SuggestedSize < ColumnSize) {
                iFinalSize = ColumnSize;
            }
            if (iFinalSize < 30) { // a bit of padding for no reason ;-)
                iFinalSize = 30;
            }

            StringBuilder sb = new StringBuilder("");
            string nl = Environment.NewLine;
            string sSQL;
            // Sizes above 512 switch to Varchar(MAX); for example, a suggested size of 600
            // produces Varchar(MAX) rather than Varchar(600).
            if(iFinalSize > 512) {
                sSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + " Varchar(MAX) Null;";
            } else {
                sSQL = "ALTER TABLE " + TableName + " ADD " + ColumnName + " Varchar(" + iFinalSize.ToString() + ") Null;";
            }

            
            sb.Append("/*" + nl);
            sb.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] is missing." + nl);
            sb.Append("-" + nl);
            sb.Append("---------------Suggested Fix------------------" + nl);
            sb.Append("*/" + nl + nl);
            sb.Append(sSQL + nl + nl);
            return sb.ToString();
        } catch (Exception ex) {
            // Failures come back as a SQL comment string instead of an exception, so the caller
            // can concatenate the result into a script unchanged.
            return "/* Error: " + ex.Message + "*/";
        }
    }
    #endregion
    #region AlterTableSQL
    /// <summary>
    /// Yields a script only for an existing column whose SuggestedSize exceeds ColumnSize and whose
    /// recorded OffendingValue is longer than ColumnSize. A size raised only through TruncatedValue
    /// therefore produces no script unless an offender was also recorded.
    /// </summary>
    internal string AlterTableSQL() {
        try {
            if (!Exists) {
                return "";
            }

            if (!HasTruncationIssues()) {
                return "";
            }

            if (ColumnSize >= OffendingValue.Length) {
                return "";
            }
            
            int iFinalSize = SuggestedSize;
            if (SuggestedSize < ColumnSize) {
                 return "";
            }



            StringBuilder sb = new StringBuilder("");
            string nl = Environment.NewLine;
            string sSQL = "ALTER TABLE " + TableName + " ALTER COLUMN " + ColumnName;
            // Uses the same 512-character threshold as AddColumnSQL for switching to Varchar(MAX).
            if( iFinalSize > 512) {
                sSQL += " Varchar(MAX) NULL;";
            } else {
                sSQL = sSQL +  " Varchar(" + iFinalSize.ToString() + ") NULL;";
            }
            sb.Append("/*" + nl);
            string sTruncatedVal = TruncatedValue;
            
            // Values over 50 characters are passed through oVB.TruncateTo with 50 and suffixed
            // with the count beyond 50. For example, 70 characters gives "...[+20 more
            // characters]".
            if (Value.Length > 50) {
                sTruncatedVal = oVB.TruncateTo(Value, 50) + "...[+" + (Value.Length - 50).ToString() + " more characters]";
            }
            string sOffVal = OffendingValue;
            int iOffSize = SuggestedSize;
            if (sOffVal.Length > 50) {
                sOffVal = oVB.TruncateTo(OffendingValue, 50) + "...[+" + (OffendingValue.Length - 50).ToString() + " more characters]";
            }

            sb.Append("-In Table [" + TableName + "] Column [" + ColumnName + "] a truncation issue was detected." + nl);
            sb.Append("-Value Detected: " + sOffVal + nl);
            // The reported size is SuggestedSize, which is the offender's length plus the padding,
            // not the raw length.
            sb.Append("-Value Size: "  + iOffSize.ToString() + " characters." + nl);
            sb.Append("-Would be Truncated to "  + ColumnSize.ToString() + " characters."  + nl);
            sb.Append("---------------Suggested Fix------------------" + nl);
            sb.Append("*/" + nl + nl);
            sb.Append(sSQL + nl + nl);
            return sb.ToString();
            
            
        } catch (Exception ex) {
            return "/* Error: " + ex.Message + "*/";
        }
    }
    #endregion
    #endregion
    #endregion
}
#endregion HL7ImporterColumn

#region HL7ImportResults [OUTPUT File] - Logs HL7 message import session results - Outputs a report
public class HL7ImportResults {
    #region App Exceptions
    #region HasException
    /// <summary>
    /// Derived entirely from LastException; the setter discards assignments.
    /// </summary>
    public bool IsError {
        get {
            return LastException.HasException();
           
        }
        private set {

        }
    }
    #endregion
    #region ClearErrors
    public void ClearErrors() {
        LastException.Clear();
    }
    #endregion
    #region SetException
    private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0) {
        LastException.SetException(sErrMsg, sMethod, iErrorNumber);
    }
    #endregion
    #region Known Last Error
    public string LastError {
        get {
            return LastException.ExceptionMessage;
        }
    }
    #endregion
    #region LastException
    /// <summary>
    /// Filled in the constructor from the importer's exception. ClearErrors resets it, which also
    /// flips IsError and changes LastError.
    /// </summary>
    public HTException LastException { get; private set; } = new HTException();
    #endregion
    #endregion

    private string nl = Environment.NewLine;

    #region PassNumber
    /// <summary>
    /// Starts at 1 and is only read when building the report text.
    /// </summary>
    public int PassNumber {
        get;
        internal set;
    } = 1;
    #endregion

    #region Time Data
    /// <summary>
    /// Both times keep UsefulStrings.UndefinedDate() as their default until the constructor copies
    /// the importer's values.
    /// </summary>
    public DateTime OperationStarted {
        get;
        internal set;
    } = UsefulStrings.UndefinedDate();

    public DateTime OperationEnded {
        get;
        internal set;
    } = UsefulStrings.UndefinedDate(); 
    #endregion

    #region Report
    private string Report {
        get;
        set;
    } = "";
    #endregion


    #region Problems - Lists of noted problems encountered during an import
    #region Segments With Missing Tables
    public List<string> HL7SegmentsWithMissingTables {
        get;
        internal set;
    } = new List<string>();
    #endregion

    #endregion
    #region ctor
    /// <summary>
    /// Takes a one-time snapshot; later changes to the importer are not reflected in this object.
    /// The importer and its MyKey must be non-null, and so must RawHL7Message, since its Length is
    /// read.
    /// </summary>
    internal HL7ImportResults(SQLHL7Importer oParent, bool success) {
        SQLHL7Importer U = oParent;
        LastException.SetException(U.LastException);
        OperationWasSuccessful = success;
        OperationStarted = U.OperationStarted;
        OperationEnded = U.OperationEnded;
        MessageID = U.MessageID;
        LoadCount = U.LoadCount;
        WarningCount = U.WarningCount;
        SchemaProfileName = U.MyKey.ProfileName;
        APIKeyID = U.MyKey.APIKeyID;
        APIExpires = U.MyKey.ExpiresOn;
        SchemaPrefix = U.MyKey.SchemaPrefix;
        ServerName = U.MyKey.ServerName;
        DatabaseName = U.MyKey.DatabaseName;
        HL7DataTableName = U.MyKey.HL7DataTableName;
        SegmentCount = U.SegmentCount;
        WarningsLogged = U.WarningsLogged;
        MessageSize = U.RawHL7Message.Length;
        // Runs last, after the scalar copies, and reads the importer's missing-segment list and
        // vendor display name.
        BuildLists(U);
    }
    #endregion
    #region MakeFullReport
    /// <summary>
    /// Rebuilds Report from the snapshot fields. Elapsed time is taken as OperationEnded minus
    /// OperationStarted.
    /// </summary>
    private void MakeFullReport() {
        StringBuilder sb = new StringBuilder("");
        sb.Append(ReportHeader());
        if(OperationWasSuccessful) {
            sb.AppendLine("The operation was successful on attempt #" + PassNumber.ToString() + ".");
            sb.AppendLine("MessageID: " + MessageID + nl + "Final LoadCount: " + LoadCount.ToString());
            sb.AppendLine("The HL7 message contained " + SegmentCount.ToString() + " segments with a total size of " + MessageSize.ToString() + " bytes");
            // Uses a 12-hour clock with milliseconds and an AM/PM marker, so a run that crosses
            // midnight still prints only the time of day.
            sb.AppendLine("Import Started: " + OperationStarted.ToString("hh:mm:ss.fff tt") + " - Completed: " + OperationEnded.ToString("hh:mm:ss.fff tt"));
            TimeSpan TS = OperationEnded - OperationStarted;
            sb.AppendLine("The import operation took " + TS.TotalMilliseconds.ToString() + " milliseconds");
            sb.AppendLine("There were " + WarningCount.ToString() + " total warnings of which " + WarningsLogged.ToString() + " were logged to the errors table.");
            sb.AppendLine("------");
            sb.AppendLine("SQL Server: [" + ServerName + "]  Database: [" + DatabaseName + "]");
            sb.AppendLine("Schema Prefix: " + SchemaPrefix);
            sb.AppendLine("Primary Schema Table: " + HL7DataTableName);
            sb.AppendLine("------");
            sb.AppendLine("API Key ID: [" + APIKeyID + "] Current API Expires: " + APIExpires.ToLongDateString());
        } else {
            sb.AppendLine("The operation failed.");
            sb.AppendLine(LastException.ExtendedErrorMessage);
        }

        sb.AppendLine("---------------------End Report------------------------------");
        Report = sb.ToString();
    }
    #endregion
    #region MakeErrorReport
    /// <summary>
    /// Reports only the exception number, method and message from LastException. No counts or
    /// server details are included.
    /// </summary>
    private void MakeErrorReport() {
        StringBuilder sb = new StringBuilder("");
        sb.Append(ReportHeader());
        string sErrMsg = "An exception occurred during the training session on attempt #" + PassNumber.ToString() + ". Details are below. " + nl + nl +
                        "Exception Number: " + LastException.ExceptionNumber.ToString() + nl;
        sb.Append(sErrMsg);
        sb.AppendLine("In Method: " + LastException.ExceptionMethod);
        sb.AppendLine("Exception Message: " + LastException.ExceptionMessage);
        Report = sb.ToString();
    }
    #endregion
    #region Report Header
    private string ReportHeader() {
        StringBuilder sb = new StringBuilder("");
        sb.Append("SQL Schema Engine API MessageImport Results" + nl);
        sb.Append(nl);
        return sb.ToString();
    }
    #endregion


    #region BuildLists [segments with missing tables]
    /// <summary>
    /// Turns each missing segment name into a two-line problem message that names the segment and
    /// the vendor definition to change.
    /// </summary>
    private void BuildLists(SQLHL7Importer U) {
        // Clearing first prevents duplicate messages if the list is built again.
        HL7SegmentsWithMissingTables.Clear();
        for (int i = 0; i < U.MissingSegmentTables.Count; i++) {
            string SegName = U.MissingSegmentTables.Values[i];
            string Prob = "The message contained HL7 Segment [" + SegName + "] for which there are no segment data tables." + nl;
            Prob = Prob + "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + U.MyKey.VendorDisplayName + " ), add this segment definition and rebuild or repair your SQL Schema Tables." + nl;
            HL7SegmentsWithMissingTables.Add(Prob);
        }
    }
    #endregion
    #region Business Rules
    #region OperationTS
    /// <summary>
    /// Computed on each read. It is negative if the end time precedes the start time.
    /// </summary>
    public TimeSpan OperationTS {
        get { return OperationEnded - OperationStarted; }
    }
    #endregion

    #region OperationResult
    public bool OperationWasSuccessful {
        get;
        private set;
    } 
    #endregion

    #region Fatal Error

    /// <summary>
    /// Delegates the fatal-or-not decision to SQLAPIGlobals.HasFatalException for the stored
    /// exception.
    /// </summary>
    public bool FatalErrorWasEncountered {
        get {

            return SQLAPIGlobals.HasFatalException(LastException);
        }
    }

    #endregion

    #region HasTruncationIssues
    public bool HasTruncationIssues {
        get;
        private set;
    } 
    #endregion

    #region Message
    public string MessageID {
        get; private set;
    }
    #endregion
    #region Schema Profile
    public string SchemaProfileName {
        get; private set;
    }
    #endregion

    #region SchemaPrefix
    public string SchemaPrefix {
        get;
        private set;
    } 
    #endregion

    #region API Info
    public string APIKeyID {
        get;
        private set;
    }
    public DateTime APIExpires {
        get;
        private set;
    }
    #endregion

    #region SQL Server Info
    public string ServerName {
        get;
        private set;
    }
    public string DatabaseName {
        get;
        private set;
    }
    public string HL7DataTableName {
        get;
        private set;
    }
    #endregion

    #region Load Info
    public int LoadCount {
        get;
        private set;
    }
    public int WarningCount {
        get;
        private set;
    }
    public int WarningsLogged {
        get;
        private set;
    } 
    #endregion

    #region Yet More Fields ;-)
    public int SegmentCount {
        get;
        private set;
    }
    public int MessageSize {
        get;
        private set;
    }
    #endregion
    #endregion

    #region GetReport => public string
    /// <summary>
    /// Chooses the full report when the snapshot recorded success and the error report otherwise.
    /// It overwrites Report on every call.
    /// </summary>
    public string GetReport() {
        if(OperationWasSuccessful) {
            MakeFullReport();
            return Report;
        } else {
            MakeErrorReport();
            return Report;
        }
    }
    #endregion
}
#endregion
}
