using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    public class HL7ImportResults
    {
        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError { get { return LastException.HasException(); } private set { } }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }

        public string LastError { get { return LastException.ExceptionMessage; } }
        /// <summary>
        /// If the API encountered an error this Exception object will tell you about it.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        private string nl = Environment.NewLine;
        /// <summary>
        /// The number of attempt that this operation was.
        /// </summary>
        public int PassNumber { get; internal set; } = 1;

        /// <summary>
        /// The DateTime that the Operation Started.
        /// </summary>
        public DateTime OperationStarted { get; internal set; } = UsefulStrings.UndefinedDate();

        /// <summary>
        /// The DateTime that the Operation Was Completed.
        /// </summary>
        public DateTime OperationEnded { get; internal set; } = UsefulStrings.UndefinedDate();
        private string Report { 
            get; set; } = "";

        public List<string> HL7SegmentsWithMissingTables { get; internal set; } = new List<string>();
        internal HL7ImportResults(SQLHL7Importer oParent, bool success)
        {
            SQLHL7Importer U = oParent;
            LastException.SetException(U.LastException);
            OperationWasSuccessful = success;
            OperationStarted = U.OperationStarted;
            OperationEnded = U.OperationEnded;
            MessageID = U.MessageID;
            LoadCount = U.LoadCount;
            WarningCount = U.WarningCount;

            #region Schema Connection Info

            SchemaProfileName = U.MyKey.ProfileName;
            APIKeyID = U.MyKey.APIKeyID;
            APIExpires = U.MyKey.ExpiresOn;
            SchemaPrefix = U.MyKey.SchemaPrefix;
            ServerName = U.MyKey.ServerName;
            DatabaseName = U.MyKey.DatabaseName;
            HL7DataTableName = U.MyKey.HL7DataTableName;
            #endregion

            #region Message Info
            SegmentCount = U.SegmentCount;
            WarningsLogged = U.WarningsLogged;
            MessageSize = U.RawHL7Message.Length;
            #endregion
            BuildLists(U);
        }

        private void MakeFullReport()
        {
            StringBuilder sb = new StringBuilder("");
            sb.Append(ReportHeader());
            if (OperationWasSuccessful)
            {
                sb.AppendLine("The operation was successful on attempt #" + PassNumber.ToString() + ".");
                sb.AppendLine("MessageID: " + MessageID + nl + "Final LoadCount: " + LoadCount.ToString());
                sb.AppendLine("The HL7 message contained " + SegmentCount.ToString() + " segments with a total size of " + MessageSize.ToString() + " bytes");
                sb.AppendLine("Import Started: " + OperationStarted.ToString("hh:mm:ss.fff tt") + " - Completed: " +
                    OperationEnded.ToString("hh:mm:ss.fff tt"));
                TimeSpan ts = OperationEnded - OperationStarted;
                sb.AppendLine("The import operation took " + ts.TotalMilliseconds.ToString() + " milliseconds");
                sb.AppendLine("There were " + WarningCount.ToString() + " total warnings of which " + WarningsLogged.ToString() + " were logged to the errors table.");
                sb.AppendLine("------");
                sb.AppendLine("SQL Server: [" + ServerName + "]  Database: [" + DatabaseName + "]");
                sb.AppendLine("Schema Prefix: " + SchemaPrefix);
                sb.AppendLine("Primary Schema Table: " + HL7DataTableName);
                sb.AppendLine("------");
                sb.AppendLine("API Key ID: [" + APIKeyID + "] Current API Expires: " + APIExpires.ToLongDateString());
            }
            else
            {
                sb.AppendLine("The operation failed.");
                sb.AppendLine(LastException.ExtendedErrorMessage);
            }
            sb.AppendLine("---------------------End Report------------------------------");
            this.Report = sb.ToString();
        }

        private void MakeErrorReport()
        {
            StringBuilder sb = new StringBuilder("");
            sb.Append(ReportHeader());

            string sTemp = "An exception occurred during the training session on attempt #" +
                            PassNumber.ToString() + ". Details are below. " + nl + nl + "Exception Number: " +
                            LastException.ExceptionNumber.ToString() + nl;

            sb.Append(sTemp);
            sb.AppendLine("In Method: " + LastException.ExceptionMethod);
            sb.AppendLine("Exception Message: " + LastException.ExceptionMessage);
            Report = sb.ToString();
        }

        private string ReportHeader()
        {
            StringBuilder sb = new StringBuilder("");
            sb.Append("SQL Schema Engine API MessageImport Results" + nl);
            sb.Append(nl);
            return sb.ToString();
        }

        private void BuildLists(SQLHL7Importer U)
        {
            HL7SegmentsWithMissingTables.Clear();
            for (int i = 0; i < U.MissingSegmentTables.Count; i++)
            {
                string sKey = U.MissingSegmentTables.Values[i];
                string sErrMsg1 = "The message contained HL7 Segment [" + sKey + "] for which there are no segment data tables." + nl;
                sErrMsg1 += "Suggested Fix: In the SQL Schema Engine, modify the HL7 Vendor Definition ( " + U.MyKey.VendorDisplayName + " ), " +
                    "add this segment definition and rebuild or repair your SQL Schema Tables." + nl;
                HL7SegmentsWithMissingTables.Add(sErrMsg1);
            }
        }


        /// <summary>
        /// The TimeSpan between the start and the end of the Operation.
        /// </summary>
        public TimeSpan OperationTS
        {
            get { return (OperationEnded - OperationStarted); }
        }

        /// <summary>
        /// If no Result.LastException object is returned, this field will tell you if the operation
        /// was successful.
        /// </summary>
        public bool OperationWasSuccessful { get; private set; }


        /// <summary>
        /// If there was a serious internal API or MySQL Error, this will be true.
        /// </summary>
        public bool FatalErrorWasEncountered
        {
            get { return SQLAPIGlobals.HasFatalException(LastException); }
        }

        /// <summary>
        /// This flag will be set to true if the HL7 import procedure determined that 
        /// there was a potential for data truncation on insert.
        /// </summary>
        public bool HasTruncationIssues { get; private set; }
        /// <summary>
        /// The Result.MessageID that was imported.
        /// </summary>
        public string MessageID { get; private set; }

        //SchemaKey Result.Members
        /// <summary>
        /// The SQL Schema Profile Name of the Result.SchemaProfileName used in the Result.MessageID HL7 import operation. 
        /// </summary>
        public string SchemaProfileName { get; private set; }


        /// <summary>
        /// The CWMDInitVB.SchemaPrefix of the Result.SchemaPrefix used in this import operation.
        /// </summary>
        public string SchemaPrefix { get; private set; }

        /// <summary>
        /// The CWMDInitVB.SchemaBuilder.APIKeyID of the Result.SchemaPrefix used in this import operation.
        /// This may be usful when handing tech support questions about an SQL Schema.
        /// </summary>
        public string APIKeyID { get; private set; }
        /// <summary>
        /// The expiration DateTime values of the Result.APIKeyID used in this Result.MessageID import.
        /// This may be usful when handing tech support questions about an SQL Schema.
        /// </summary>
        public DateTime APIExpires { get; private set; }

        /// <summary>
        /// The MySQLServer SQLConnectInfo.ServerNameShort where this HL7 message was imported.
        /// </summary>
        public string ServerName { get; private set; }
        /// <summary>
        /// The MySQLServer SQLConnectInfo.Database/Schema [Connection.DatabaseName] where this HL7 message was imported.
        /// </summary>
        public string DatabaseName { get; private set; }
        /// <summary>
        /// The actual name of the SQL Table where the message was imported.
        /// </summary>
        public string HL7DataTableName { get; private set; }
        /// <summary>
        /// The Result.SqlLoadCount of rows that were inserted into the database for this Result.MessageID
        /// import.
        /// </summary>
        public int LoadCount { get; private set; }

        /// <summary>
        /// The number of warnings that were issued during this import procedure. 
        /// Warnings may contain useful information like value truncation.
        /// Warnings are generated to alert you of potential problems such as value 
        /// truncation so that you can refactor your schema or the data source.
        /// </summary>
        public int WarningCount { get; private set; }


        /// <summary>
        /// The number of Result.WarningsLogged errors that were logged because WarningCount 
        /// is limited by a value in the MabInit.HL7Importer.MessageErrorTableLogThreshold property.
        /// </summary>
        public int WarningsLogged { get; private set; }

        /// <summary>
        /// Number of HL7 message segments that were contained in this imported MessageID
        /// </summary>
        public int SegmentCount { get; private set; }
        /// <summary>
        /// Length of the raw HL7 message that was processed by the import.
        /// </summary>
        public int MessageSize { get; private set; }
        /// <summary>
        /// Gets a detailed report of the results of the Result.MessageID import
        /// </summary>
        /// <returns></returns>
        public string GetReport()
        {
            if (OperationWasSuccessful)
            {
                MakeFullReport();
                return Report;
            }
            MakeErrorReport();
            return Report;
        }
    }
}
