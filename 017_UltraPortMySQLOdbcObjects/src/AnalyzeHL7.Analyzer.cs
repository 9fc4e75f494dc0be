/*
 * Splits a block of HL7 text into separate messages, keeps them in a list addressed by 1-based
 * index, and runs schema training and database import over them. Refresh and LoadFromFile scrub
 * the text with a working copy of the preferred encoder, read the delimiters from the MSH header,
 * then cut the text at every segment that starts with "MSH" and load each chunk into an
 * HTSQLHL7Message. TrainMessage and ImportMessage work on one message, and TrainMessages and
 * ImportMessages loop over all of them. Each operation fires started and ended events, and an
 * error a handler puts into the event argument is copied back into LastException, which stops the
 * run. Errors go through LastException rather than exceptions, except for the autoFix permission
 * check. OperationIsRunning and the OperationStarted/OperationEnded timestamps are shared by every
 * operation, and a nested call resets the running flag only if it was the one that set it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using System.Data.SqlClient;
using System.IO;

namespace UltraPortMySQLOdbcObjects
{
    public class HL7StringAnalyzer
    {
        /// <summary>
        /// Taken from the key in the constructor. The scrubbing code treats its InStr result as
        /// 1-based, with 0 or less meaning not found, and uses its Mid, Replace and line-ending
        /// constants.
        /// </summary>
        internal VBFunctions oVB;
        /// <summary>
        /// Supplies the default encoder, new importers, the connection timeout and the
        /// AllowAPIToAlterSchema permission checked before any autoFix or retrain.
        /// </summary>
        internal readonly SQLSchemaAPIKey myKey;
        /// <summary>
        /// Created lazily by InitializeForImporting or ImportMessage and then reused. Clear() also
        /// clears it, and its TransactionRunning event is forwarded to this class's
        /// TransactionRunning.
        /// </summary>
        internal SQLHL7Importer myImporter;
        public void ClearErrors() { LastException.Clear(); }
        /// <summary>
        /// True exactly when LastException holds a non-empty message. The setter does nothing.
        /// </summary>
        public bool IsError { get { return LastException.HasException(); } private set { } }
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0) { LastException.SetException(sErrMsg, sMethod, iErrorNumber); }
        public string LastError { get { return LastException.ExceptionMessage; } }
        /// <summary>
        /// A working copy of PreferredEncoder. pRefresh replaces it before each parse, and
        /// ScrubMessage then overwrites its field delimiter and encoding characters with the ones
        /// found in the MSH header. Messages, trainers and importers are built with this copy, not
        /// with PreferredEncoder.
        /// </summary>
        internal HL7MessageEncoder MyEncoder { get; set; }

        #region Events
        /// <summary>
        /// The same TrainingStartedEventArg object is reused on every firing. Its error is reset by
        /// SetNoException before each call, so any message a handler leaves in it, for example
        /// through Cancel, is copied into LastException and makes the training method stop.
        /// </summary>
        public event EventDelegate TrainingStarted ;
        public static int TrainingStartedExceptionNumber { get { return 7770131; } }
        /// <summary>
        /// Does nothing when there are no subscribers, so training then goes ahead with no chance
        /// to cancel.
        /// </summary>
        private void FireTrainingStartedEvent(int nmOn, int nmOf, int passNum)
        {
            if (TrainingStarted != null)
            {
                TrainingStartedEventArg.BatchIndex = nmOn;
                TrainingStartedEventArg.BatchCount = nmOf;
                TrainingStartedEventArg.PassNumber = passNum;
                TrainingStartedEventArg.LastException.SetNoException(TrainingStartedExceptionNumber, "TrainSchema() #" + nmOn.ToString() + " of " + nmOf.ToString());
                TrainingStarted(this, TrainingStartedEventArg);
                if (TrainingStartedEventArg.IsError) { LastException.SetException(TrainingStartedEventArg.LastException); }
            }
        }
        public event EventDelegate TrainingEnded ;
        public static int TrainingEndedExceptionNumber { get { return 7770132; } }
        private void FireTrainingEndedEvent(int nmOn, int nmOf, int passNum, SchemaTrainingResults oRes)
        {
            if (TrainingEnded != null)
            {
                TrainingEndedEventArg.LastException.SetNoException(TrainingEndedExceptionNumber, "TrainSchema() #" + nmOn.ToString() + " of " + nmOf.ToString());
                TrainingEndedEventArg.BatchIndex = nmOn;
                TrainingEndedEventArg.BatchCount = nmOf;
                TrainingEndedEventArg.PassNumber = passNum;
                // The sender passed here is the SchemaTrainingResults of the pass, not the
                // analyzer, so handlers can inspect the results they are deciding on.
                TrainingEnded(oRes, TrainingEndedEventArg);
                if (TrainingEndedEventArg.IsError) { LastException.SetException(TrainingEndedEventArg.LastException); }
            }
        }
        public event EventDelegate ImportStarted ;
        public static int ImportStartedExceptionNumber { get { return 8880131; } }
        private void FireImportStartedEvent(int nmOn, int nmOf, string addlInfo = "")
        {
            if (ImportStarted != null)
            {
                // Unlike the training events, a new argument object is created for every import
                // start.
                ImportStartedEventArg = new HTImportEventArg(nmOn, nmOf, addlInfo);
                ImportStartedEventArg.LastException.SetNoException(TrainingStartedExceptionNumber, "TrainSchema() #" + nmOn.ToString() + " of " + nmOf.ToString());
                ImportStarted(this, ImportStartedEventArg);
                if (ImportStartedEventArg.IsError) { LastException.SetException(ImportStartedEventArg.LastException); }
            }
        }
        public event EventDelegate ImportCompleted ;
        public static int ImportCompletedExceptionNumber { get { return 8880131; } }
        /// <summary>
        /// Uses the argument object the caller supplies, so the caller can read RefreshAndRetry and
        /// RetrainAndRetry from it after the handlers have run.
        /// </summary>
        private void FireImportEndedEvent(int nmOn, int nmOf, HTImportEventArg importCompleteEventArg, string addlInfo, HL7ImportResults oRes)
        {
            if (ImportCompleted != null)
            {
                importCompleteEventArg.LastException.SetNoException(ImportCompletedExceptionNumber, "ImportMessage() #" + nmOn.ToString() + " of " + nmOf.ToString());
                importCompleteEventArg.BatchIndex = nmOn;
                importCompleteEventArg.BatchCount = nmOf;
                importCompleteEventArg.AdditionalInformation = addlInfo;
                ImportCompleted(oRes, importCompleteEventArg);
                if (importCompleteEventArg.IsError) { LastException.SetException(importCompleteEventArg.LastException); }
            }
        }


        public event EventDelegate TransactionRunning;
        /// <summary>
        /// Passes the importer's own sender and arguments through unchanged.
        /// </summary>
        private void MyImporter_OnTransactionRunning(object sender, EventArgs e)
        {
            if (TransactionRunning != null) { TransactionRunning(sender, e);}
        }
        #endregion

        /// <summary>
        /// A single error slot shared by all operations. Each SetException overwrites whatever was
        /// there before.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        /// <summary>
        /// The list is 0-based internally. GetMessageObject and GetMessage map public index n to
        /// element n-1.
        /// </summary>
        private List<HTSQLHL7Message> MyMessages = new List<HTSQLHL7Message>();
        private HTTrainingEventArg TrainingStartedEventArg = new HTTrainingEventArg();
        private HTTrainingEventArg TrainingEndedEventArg = new HTTrainingEventArg();
        private HTImportEventArg ImportStartedEventArg = new HTImportEventArg();
        /// <summary>
        /// Both timestamps hold UsefulStrings.UndefinedDate() until the first operation sets them.
        /// </summary>
        public DateTime OperationStarted { get; private set; } = UsefulStrings.UndefinedDate();
        public DateTime OperationEnded { get; private set; } = UsefulStrings.UndefinedDate();

        /// <summary>
        /// Copied into the importer before every ImportMessage call, so a change takes effect on
        /// the next import.
        /// </summary>
        public int MaximumErrorTableEntries { get; set; } = 15;


        /// <summary>
        /// Uses the given encoder, or a new one from the key when none is passed, as
        /// PreferredEncoder, and starts MyEncoder as a Copy() of it. A null or empty string skips
        /// parsing and leaves the analyzer empty with no error.
        /// </summary>
        internal HL7StringAnalyzer(SQLSchemaAPIKey oKey, string hl7String, HL7MessageEncoder preferredEncoder = null)
        {
            myKey = oKey;
            oVB = myKey.oVB;
            if (preferredEncoder == null) { PreferredEncoder = myKey.NewEncoder(); } else { PreferredEncoder = preferredEncoder; }
            MyEncoder = PreferredEncoder.Copy();
            if (!string.IsNullOrEmpty(hl7String)) { Refresh(hl7String); }
        }

        /// <summary>
        /// Returns the cleaned text starting at "MSH", or "" with LastException set on any failure.
        /// Callers treat an empty result as failure. The steps are: trim; reject anything under 10
        /// characters; strip the BOM and EOM markers; convert line endings to the segment delimiter
        /// when that delimiter is CR or LF; drop everything before the first "MSH"; recheck the
        /// length; then take the delimiters from fixed header positions.
        /// </summary>
        private string ScrubMessage(string sMessage)
        {
            try
            {
                if (String.IsNullOrEmpty(sMessage)) { SetException("Empty HL7 Message String.", "Analyzer()", 48902); return ""; }
                string oRetVal = sMessage.Trim();
                if (oRetVal.Length < 10) { SetException("Invalid HL7 Message String (Length)", "LoadHL7MessageString()", 312008); return ""; }
                if (oRetVal.IndexOf(MyEncoder.BOM) >= 0) { oRetVal = oVB.Replace(oRetVal, MyEncoder.BOM, ""); }
                if (oRetVal.IndexOf(MyEncoder.EOM) >= 0) { oRetVal = oVB.Replace(oRetVal, MyEncoder.EOM, ""); }
                if (MyEncoder.SegmentDelimiter == oVB.VBCr)
                {
                    if (oRetVal.Contains(oVB.VBCrLf)) { oRetVal = oVB.Replace(oRetVal, oVB.VBCrLf, oVB.VBCr); }
                    if (oRetVal.Contains(oVB.VBLf)) { oRetVal = oVB.Replace(oRetVal, oVB.VBLf, oVB.VBCr); }
                }
                if (MyEncoder.SegmentDelimiter == oVB.VBLf)
                {
                    if (oRetVal.Contains(oVB.VBCrLf)) { oRetVal = oVB.Replace(oRetVal, oVB.VBCrLf, oVB.VBLf); }
                    if (oRetVal.Contains(oVB.VBCr)) { oRetVal = oVB.Replace(oRetVal, oVB.VBCr, oVB.VBLf); }
                }
                // With InStr 1-based, a result of 1 means the text already begins with MSH and
                // nothing is cut. A larger value cuts off the leading text.
                int iStrLoc = oVB.InStr(oRetVal, "MSH", true);
                if (iStrLoc <= 0) { SetException("Invalid HL7 Message String (No MSH Segment Detected)", "LoadHL7MessageString()", 89108); return ""; }
                if (iStrLoc > 1) { oRetVal = oVB.Mid(oRetVal, iStrLoc); }
                if (oRetVal.Length < 10) { SetException("Invalid HL7 Message String (Length)", "LoadHL7MessageString()", 312008); return ""; }
                // Positions are 1-based. For "MSH|^~\&|..." position 4 is the field delimiter "|",
                // positions 5 to 8 are "^~\&", and position 9 must repeat "|". This holds only
                // when there are exactly four encoding characters.
                string sFD = oVB.Mid(oRetVal, 4, 1);
                string sEC = oVB.Mid(oRetVal, 5, 4);
                string sFD2 = oVB.Mid(oRetVal, 9, 1);
                MyEncoder.FieldDelimiter = sFD;
                if (!MyEncoder.SetEncodingCharacters(sEC))
                {
                    SetException("Invalid Encoding Characters in the message!", "LoadHL7MessageString()", 52443);
                    return "";
                }
                else { if (MyEncoder.FieldDelimiter != sFD2) { SetException("Invalid Encoding Characters in the message! 2nd FieldDelimiter not detected!", "LoadHL7MessageString()", 52082); return ""; } }
                return oRetVal;
            }
            catch (Exception ex) { SetException(ex.Message, "ScrubHL7Message()", 420017); return ""; }
        }

        #region Public Methods
        /// <summary>
        /// Returns null with an error set when there are no messages, the index is below 1, or the
        /// index is above Count(). Index 1 returns MyMessages[0]. Earlier errors are not cleared
        /// here, so callers clear first.
        /// </summary>
        public HTSQLHL7Message GetMessageObject(int index)
        {
            if (Count() == 0) { SetException("No messages loaded", "GetMessageObject()", 230990); return null; }
            int oInt = index - 1;
            if (oInt < 0) { SetException("Invalid index ( < 1 ). Index parameter is 1 based.", "GetMessageObject()", 23010); return null; }
            if (index > Count()) { SetException("Invalid index ( out of bounds ).", "GetMessageObject()", 290910); return null; }
            return MyMessages[oInt];
        }

        /// <summary>
        /// Same 1-based checks as GetMessageObject, but returns "" on failure and the message's raw
        /// HL7 text on success.
        /// </summary>
        public string GetMessage(int index)
        {
            if (Count() == 0) { SetException("No messages loaded", "GetMessage()", 230990); return ""; }
            int oInt = index - 1;
            if (oInt < 0) { SetException("Invalid index ( < 1 ). Index parameter is 1 based.", "GetMessage()", 23010); return ""; }
            if (index > Count()) { SetException("Invalid index ( out of bounds ).", "GetMessage()", 290910); return ""; }
            return MyMessages[oInt].HL7RawValue;
        }

        public HL7MessageEncoder PreferredEncoder { get; set; }
        /// <summary>
        /// In pRefresh this is compared with the string length in characters, and in pLoadFromFile
        /// with the file size in bytes.
        /// </summary>
        public int MaximumCapacity { get { return 30720000; } }
        public bool OperationIsRunning { get; private set; } = false;

        /// <summary>
        /// A message that is not runnable is refused and its error copied into LastException.
        /// Otherwise the list stores hl7Message.Copy(this), not the caller's object.
        /// </summary>
        public bool AddMessage(HTSQLHL7Message hl7Message)
        {
            try
            {
                if (!hl7Message.IsRunnable) { LastException.SetException(hl7Message.LastException); return false; }
                MyMessages.Add(hl7Message.Copy(this));
                return true;
            }
            catch (Exception ex) { SetException(ex.Message, "AddMessage()", 234044); return false; }
        }

        public int Count()
        {
            return MyMessages.Count();
        }

        /// <summary>
        /// Empties the message list and clears the importer, ignoring any exception from it.
        /// LastException is left as it was.
        /// </summary>
        public void Clear()
        {
            MyMessages.Clear();
            try { if (myImporter != null) { myImporter.Clear(); } } catch {}
        }
        /// <summary>
        /// Replaces every loaded message with those parsed from hl7String, and sets the running
        /// flag and timestamps around the work.
        /// </summary>
        public bool Refresh(string hl7String)
        {
            OperationIsRunning = true;
            OperationStarted = DateTime.Now;
            bool bRetVal = pRefresh(hl7String);
            OperationEnded = DateTime.Now;
            OperationIsRunning = false;
            return bRetVal;

        }
        /// <summary>
        /// Splits the scrubbed text into segments. Each segment starting with "MSH" closes the
        /// message built so far and starts a new one. If any message fails to load, every message
        /// is discarded. A null hl7String throws here because Length is read before any check.
        /// </summary>
        private bool pRefresh(string hl7String)
        {
            ClearErrors();
            Clear();
            if (hl7String.Length > MaximumCapacity) { SetException("The maximum string size you can pass is " + MaximumCapacity.ToString() + " bytes", "Analyzer()", 50387); return false; }
            MyEncoder = PreferredEncoder.Copy();
            if (!MyEncoder.Validate()) { SetException(MyEncoder.LastError, "HL7MessageEncoder.Validate()", 402390); return false; }
            string oContents = ScrubMessage(hl7String);
            if (oContents.Length == 0) return false;
            // The segment delimiter is a string, but Split takes a char, so every delimiter is
            // first replaced by the one character made from hex "01" and the text is split on
            // that.
            string oConv = oVB.FromAsciiHexString("01");
            oContents = oVB.Replace(oContents, MyEncoder.SegmentDelimiter, oConv);
            string[] oScrubbedAry = oContents.Split(oConv[0]);
            string segmentFixer = MyEncoder.SegmentDelimiter;
            StringBuilder currentString = new StringBuilder("");
            int i;
            int ii = 0;
            // Trimmed pieces shorter than 3 characters, such as blank lines, are skipped. ii
            // counts segments in the current message: the MSH segment is appended bare and every
            // later one is prefixed with the delimiter. For pieces "MSH|a", "PID|b", "MSH|c", the
            // second MSH loads "MSH|a" + delimiter + "PID|b" as message 1 and starts message 2
            // with "MSH|c".
            for (i = 0; i < oScrubbedAry.Length; i++)
            {
                string temp = oScrubbedAry[i].Trim();
                if (temp.Length >= 3)
                {
                    if (temp.IndexOf("MSH") == 0)
                    {
                        if (currentString.ToString().Length > 0)
                        {
                            var hl7Message = new HTSQLHL7Message(this, MyEncoder);
                            if (!hl7Message.LoadHL7MessageString(currentString.ToString()))
                            {
                                // The number given is Count()+1, the position of the failing
                                // message. If two messages loaded and the third fails, the text
                                // reads "Error on message #3", and the Clear() below then leaves
                                // the analyzer empty.
                                string sErrMsg = "Error on message #" + (Count() + 1).ToString() + ": " + hl7Message.LastException.ExceptionMessage;
                                Clear();
                                LastException.SetException(sErrMsg, "Analyzer()", 309021);
                                return false;
                            }
                            else
                            {
                                MyMessages.Add(hl7Message);
                                currentString.Clear();
                            }
                        }
                        ii = 1;
                    }
                    if (ii == 1) { currentString.Append(temp); } else { currentString.Append(segmentFixer + temp); }
                    ii++;
                }
            }
            // The last message has no MSH after it to close it, so it is loaded here once the loop
            // ends.
            if (currentString.ToString().Length > 0)
            {
                var hl7Message = new HTSQLHL7Message(this, MyEncoder);
                if (!hl7Message.LoadHL7MessageString(currentString.ToString()))
                {
                    string sErrMsg = "Error on message #" + (Count() + 1).ToString() + ": " + hl7Message.LastException.ExceptionMessage;
                    Clear();
                    LastException.SetException(sErrMsg, "Analyzer()", 309021);
                    return false;
                }
                else
                {
                    MyMessages.Add(hl7Message);
                    currentString.Clear();
                }
            }
            return true;
        }


        /// <summary>
        /// Reads the file with the given text encoding. Unlike Refresh, this sets the timestamps
        /// but not OperationIsRunning.
        /// </summary>
        public bool LoadFromFile(string fileName, Encoding preferredEncoder)
        {
            OperationStarted = DateTime.Now;
            var myFileIO = new InternalTextIO();
            myFileIO.myEncoding = preferredEncoder;
            bool bRetVal = pLoadFromFile(fileName, myFileIO);
            OperationEnded = DateTime.Now;
            return bRetVal;
        }

        public bool LoadFromFile(string fileName)
        {
            OperationStarted = DateTime.Now;
            var myFileIO = new InternalTextIO();
            bool bRetVal = pLoadFromFile(fileName, myFileIO);
            OperationEnded = DateTime.Now;
            return bRetVal;
        }

        /// <summary>
        /// Clears the messages first, so any failure leaves the analyzer empty. The file's
        /// existence and size are checked before reading, the read itself is capped at
        /// MaximumCapacity, and the text is then parsed by pRefresh, which clears earlier errors.
        /// </summary>
        private bool pLoadFromFile(string fileName, InternalTextIO oFI)
        {
            try
            {
                Clear();
                if (!File.Exists(fileName)) { LastException.SetException("File Not Found: " + fileName, "LoadFromFile()", 23049); return false; }
                var oFile = new FileInfo(fileName);
                if (oFile.Length > this.MaximumCapacity) { LastException.SetException("File is too large. Maximum Capacity is " + this.MaximumCapacity.ToString() + " bytes.", "LoadFromFile()", 23049); return false; }
                oFI.MaximumCapacity = this.MaximumCapacity;
                string oContents = oFI.ReadAllText(fileName, this.MaximumCapacity);
                if (oFI.IsError) { this.LastException.SetException(oFI.LastException); return false; }
                return pRefresh(oContents);
            }
            catch (Exception ex) { Clear(); LastException.SetException(ex.Message, "LoadFromFile()", 45034); return false; }
        }
        
        /// <summary>
        /// The first call creates the importer with the current MyEncoder and subscribes to its
        /// TransactionRunning event. Later calls keep that importer and call DoBaseRefresh on it,
        /// copying its error and returning false if that fails.
        /// </summary>
        public bool InitializeForImporting()
        {
            this.ClearErrors();
            if (myImporter == null)
            {
                myImporter = myKey.NewHL7Importer(MyEncoder);
                myImporter.TransactionRunning += MyImporter_OnTransactionRunning;
            }
            else
            {
                if (!myImporter.DoBaseRefresh()) {this.LastException.SetException(myImporter.LastException);return false; }
            }
            return true;
        }
        /// <summary>
        /// Always returns an HL7ImportResults, never null. When the index is bad or a start handler
        /// cancels, the failed result is built around myErrImporter, an importer created with no
        /// encoder only to carry the error. The running flag is reset only if this call set it, so
        /// inside ImportMessages it stays true.
        /// </summary>
        public HL7ImportResults ImportMessage(int Index) 
        {
            if (myImporter == null) { myImporter = myKey.NewHL7Importer(MyEncoder); myImporter.TransactionRunning += MyImporter_OnTransactionRunning; }
            bool didFlag = false;
            if (!OperationIsRunning) { OperationIsRunning = true; didFlag = true; }
            OperationStarted = DateTime.Now;
            ClearErrors();
            var oMessage = GetMessageObject(Index);
            if (IsError)
            {
                if (myErrImporter == null) { myErrImporter = myKey.NewHL7Importer(null); }
                myErrImporter.LastException.SetException(LastException);
                var oRetVal1 = new HL7ImportResults(myErrImporter, false);
                OperationEnded = DateTime.Now;
                if (didFlag) { OperationIsRunning = false; }
                return oRetVal1;
            }

            // Fired only after the index has been checked. A handler error aborts the import
            // before the importer runs.
            FireImportStartedEvent(Index, Count(), "Import operation started at " + OperationStarted.ToString(UsefulStrings.DTFormatMilliseconds));
            if (IsError)
            {
                if (myErrImporter == null) { myErrImporter = myKey.NewHL7Importer(null); }
                myErrImporter.LastException.SetException(LastException);
                var oRetVal = new HL7ImportResults(myErrImporter, false);
                OperationEnded = DateTime.Now;
                oRetVal.OperationStarted = this.OperationStarted;
                oRetVal.OperationEnded = this.OperationEnded;
                if (didFlag) { OperationIsRunning = false; }
                return oRetVal;
            }
            myImporter.MaximumErrorTableEntries = MaximumErrorTableEntries;
            var retVal = myImporter.ImportHL7Message(oMessage);
            OperationEnded = DateTime.Now;
            retVal.OperationStarted = this.OperationStarted;
            retVal.OperationEnded = this.OperationEnded;
            if (didFlag) { OperationIsRunning = false; }
            return retVal;
        }
        /// <summary>
        /// Imports every loaded message in order and returns one result for each message reached
        /// before the run stopped.
        /// </summary>
        public List<HL7ImportResults> ImportMessages()
        {
            OperationIsRunning = true;
            OperationStarted = DateTime.Now;
            var retVal = pImportMessages();
            OperationEnded = DateTime.Now;
            OperationIsRunning = false;
            return retVal;
        }

        /// <summary>
        /// Each message gets an attempt loop. Success, a non-fatal failure, or a handler error
        /// records the result and ends that message's loop. A fatal failure retries only when the
        /// ImportCompleted handler set RefreshAndRetry or RetrainAndRetry; otherwise an error is
        /// set and the run stops. There is no attempt limit, but each pass creates a fresh argument
        /// object with both flags false, so a handler must ask again for every retry.
        /// </summary>
        private List<HL7ImportResults> pImportMessages()
        {
            DateTime startTime = DateTime.Now; this.OperationStarted = startTime;
            var oRetVal = new List<HL7ImportResults>();
            if (!myKey.IsRunnable) { OperationStarted = startTime; OperationEnded = DateTime.Now; LastException.SetException(myKey.LastException); return oRetVal; }
            if (Count() == 0) { OperationStarted = startTime; OperationEnded = DateTime.Now; SetException("No messages loaded.", "ImportMessages()", 85213); return oRetVal; }
            for (int index = 1; index <= MyMessages.Count; index++)
            {
                int importAttempt = 1;
                do
                {
                    var oMessageResult = ImportMessage(index);
                    oMessageResult.PassNumber = importAttempt;
                    // An error here comes from index checking or the ImportStarted handler, and
                    // stops the whole run at once.
                    if (IsError) { OperationStarted = startTime; OperationEnded = DateTime.Now; oRetVal.Add(oMessageResult); return oRetVal; }
                    var oEventArgs = new HTImportEventArg();
                    oEventArgs.RefreshAndRetry = false;
                    oEventArgs.RetrainAndRetry = false;
                    FireImportEndedEvent(index, Count(), oEventArgs, "Import operation ended at " + OperationStarted.ToString(UsefulStrings.DTFormatMilliseconds), oMessageResult);
                    // The handler's error stays in LastException, so the check after the inner
                    // loop also ends the outer loop.
                    if (IsError) { OperationStarted = startTime; OperationEnded = DateTime.Now; oRetVal.Add(oMessageResult); break; }
                    if (oMessageResult.OperationWasSuccessful) { OperationStarted = startTime; OperationEnded = DateTime.Now; oRetVal.Add(oMessageResult); break; }
                    if (oMessageResult.FatalErrorWasEncountered)
                    {
                        // When both flags are set, RefreshAndRetry wins. RetrainAndRetry needs
                        // AllowAPIToAlterSchema, then trains the message with autoFix and
                        // refreshes the importer before the next attempt.
                        if (oEventArgs.RefreshAndRetry || oEventArgs.RetrainAndRetry)
                        {
                            if (oEventArgs.RefreshAndRetry) { myImporter.Refresh(); }
                            else
                            {
                                if (oEventArgs.RetrainAndRetry)
                                {
                                    if (!myKey.AllowAPIToAlterSchema)
                                    {
                                        OperationStarted = startTime;
                                        OperationEnded = DateTime.Now;
                                        oRetVal.Add(oMessageResult);
                                        LastException.SetException("A fatal error was encounterd on Batch Number: " + index.ToString() + " of " + Count().ToString() + " on attempt #" + importAttempt.ToString(), "ImportMessages()", SQLAPIGlobals.SomeFatalExceptionNumber);
                                        break;
                                    }
                                    this.TrainMessage(index, true);
                                    if (IsError) { oRetVal.Add(oMessageResult); break; }
                                    myImporter.Refresh();
                                }
                            }
                        }
                        else { LastException.SetException("A fatal error was encounterd on Batch Number: " + index.ToString() + " of " + Count().ToString() + " on attempt #" + importAttempt.ToString(), "ImportMessages()", SQLAPIGlobals.SomeFatalExceptionNumber); oRetVal.Add(oMessageResult); break; }
                    }
                    else { oRetVal.Add(oMessageResult); break; }
                    importAttempt += 1;
                } while (true);
                if (IsError) { break; }
            }
            // ImportMessage and TrainMessage overwrite OperationStarted on each call, so the start
            // of the whole run is restored here.
            OperationStarted = startTime; OperationEnded = DateTime.Now;
            return oRetVal;
        }

        /// <summary>
        /// Throws before doing anything if autoFix is asked for without AllowAPIToAlterSchema.
        /// Because OperationIsRunning is set here, the TrainMessage calls leave it alone. The loop
        /// stops at the first error. With no messages it returns an empty list and sets no error.
        /// Null results are not added.
        /// </summary>
        public List<SchemaTrainingResults> TrainMessages(bool autoFix = false)
        {
            if (autoFix && !myKey.AllowAPIToAlterSchema) { throw new Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'"); } 
            OperationIsRunning = true;
            DateTime startTime = DateTime.Now;
            var oRetVal = new List<SchemaTrainingResults>();
            if (Count() == 0) { OperationStarted = startTime; OperationEnded = DateTime.Now; OperationIsRunning = false; return oRetVal; }
            for (int index = 1; index <= Count(); index++)
            {
                SchemaTrainingResults oRes = TrainMessage(index, autoFix);
                if (oRes != null) { oRetVal.Add(oRes); }
                if (IsError) { OperationStarted = startTime; OperationEnded = DateTime.Now; OperationIsRunning = false; return oRetVal; }
            }
            OperationStarted = startTime; OperationEnded = DateTime.Now; OperationIsRunning = false;
            return oRetVal;
        }


        /// <summary>
        /// myErrTrainer and myErrImporter are built only to carry an error into a failed result.
        /// myTrainer is reused and refreshed between messages and passes.
        /// </summary>
        private SQLHL7Importer myErrImporter;
        private SchemaTrainer myErrTrainer;
        private SchemaTrainer myTrainer;
        /// <summary>
        /// Without autoFix, runs one training pass. With autoFix, runs up to 8 passes, each
        /// executing all suggestions when issues can be addressed, and adds up suggestion and fix
        /// counts across passes into the returned result. It stops once two passes in a row fix
        /// nothing: passes that fix 3, 0 and 0 end after pass 3 with TotalSuggestionsFixed 3. A
        /// pass that fixes anything resets the counter, so 1, 0, 1, 0 runs all 8 passes. Errors
        /// return a result carrying them rather than null.
        /// </summary>
        public SchemaTrainingResults TrainMessage(int index, bool autoFix = false)
        {
            OperationStarted = DateTime.Now;
            if (autoFix && !myKey.AllowAPIToAlterSchema) { throw new Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'"); }
            bool didFlag = false;
            if (!OperationIsRunning) { OperationIsRunning = true; didFlag = true; }
            SchemaTrainingResults oRetVal = null;
            ClearErrors();
            var oMessageObject = GetMessageObject(index);
            string sMessage = oMessageObject == null ? "" : oMessageObject.Value;
            if (IsError)
            {
                if (myErrTrainer == null) { myErrTrainer = new SchemaTrainer(myKey, "", MyEncoder); }
                myErrTrainer.LastException.SetException(LastException);
                oRetVal = new SchemaTrainingResults(myErrTrainer, false);
                OperationEnded = DateTime.Now;
                if (didFlag) { OperationIsRunning = false; }
                return oRetVal;
            }
            // The first call creates the trainer, and later calls refresh the existing one instead
            // of building a new one.
            if (myTrainer == null) { myTrainer = new SchemaTrainer(myKey, "", MyEncoder); } else {myTrainer.Refresh();}
            if (!autoFix)
            {
                myTrainer.PassNumber = 1;
                myTrainer.RawHL7Message = sMessage;
                FireTrainingStartedEvent(index, Count(), 1);
                if (IsError)
                {
                    if (myErrTrainer == null) { myErrTrainer = new SchemaTrainer(myKey, "", MyEncoder); }
                    myErrTrainer.LastException.SetException(LastException);
                    oRetVal = new SchemaTrainingResults(myErrTrainer, false);
                    OperationEnded = DateTime.Now;
                    if (didFlag) { OperationIsRunning = false; }
                    return oRetVal;
                }
                oRetVal = InternalTrainOnePass(myTrainer);
                if (IsError) { OperationEnded = DateTime.Now; if (didFlag) { OperationIsRunning = false; } return oRetVal; }
                FireTrainingEndedEvent(index, Count(), 1, oRetVal);
                // A handler error is copied into the result as well, so the caller sees it in
                // either place.
                if (IsError) { oRetVal.LastException.SetException(LastException); OperationEnded = DateTime.Now; if (didFlag) { OperationIsRunning = false; } return oRetVal; }
                OperationEnded = DateTime.Now; 
                if (didFlag) {OperationIsRunning = false;}
                return oRetVal;
            }
            int dontLoopForever = 0;
            int totalSuggestions = 0;
            int totalFixed = 0;
            int passNum = 0;
            int nTunes = 8;
            for (var i = 0; i < nTunes; i++)
            {
                passNum += 1;
                FireTrainingStartedEvent(index, Count(), passNum);
                if (IsError)
                {
                    if (myErrTrainer == null) { myErrTrainer = new SchemaTrainer(myKey, "", MyEncoder); }
                    myErrTrainer.LastException.SetException(LastException);
                    oRetVal = new SchemaTrainingResults(myErrTrainer, false);
                    OperationEnded = DateTime.Now;
                    if (didFlag) { OperationIsRunning = false; }
                    return oRetVal;
                }
                myTrainer.RawHL7Message = sMessage;
                myTrainer.PassNumber = passNum;
                oRetVal = InternalTrainOnePass(myTrainer, autoFix);
                 totalSuggestions += oRetVal.TotalSQLSuggestions;
                totalFixed += oRetVal.TotalSuggestionsFixed;
                // Here the result's own error is checked, not the analyzer's, because
                // InternalTrainOnePass clears LastException before training.
                if (oRetVal.IsError)
                {
                    oRetVal.TotalSQLSuggestions = totalSuggestions; oRetVal.TotalSuggestionsFixed = totalFixed;
                    oRetVal.TrainingStarted = OperationStarted; OperationEnded = DateTime.Now; oRetVal.TrainingEnded = OperationEnded;
                    if (didFlag) { OperationIsRunning = false; }
                    return oRetVal;
                }
                FireTrainingEndedEvent(index, Count(), passNum, oRetVal);
                if (IsError)
                {
                    oRetVal.LastException.SetException(LastException);
                    oRetVal.TrainingStarted = OperationStarted; OperationEnded = DateTime.Now; oRetVal.TotalSQLSuggestions = totalSuggestions; oRetVal.TotalSuggestionsFixed = totalFixed; oRetVal.TrainingEnded = OperationEnded;
                    if (didFlag) { OperationIsRunning = false; }
                    return oRetVal;
                }

                if (oRetVal.TotalSuggestionsFixed == 0)
                {
                    dontLoopForever += 1;
                    if (dontLoopForever > 1)
                    {
                        oRetVal.TrainingStarted = OperationStarted; OperationEnded = DateTime.Now; oRetVal.TrainingEnded = OperationEnded;
                        oRetVal.TotalSQLSuggestions = totalSuggestions; oRetVal.TotalSuggestionsFixed = totalFixed; oRetVal.TrainingEnded = OperationEnded;
                        if (didFlag) { OperationIsRunning = false; }
                        return oRetVal;
                    }
                }
                else
                {
                    dontLoopForever = 0;
                }
                myTrainer.Refresh();
            }

            if (oRetVal != null)
            {
                oRetVal.TotalSQLSuggestions = totalSuggestions; oRetVal.TotalSuggestionsFixed = totalFixed;
                oRetVal.TrainingStarted = OperationStarted; OperationEnded = DateTime.Now; oRetVal.TrainingEnded = OperationEnded;
                if (didFlag) { OperationIsRunning = false; }
                return oRetVal;
            }
            return null;
        }
        /// <summary>
        /// Clears LastException and runs one TrainSchema pass. With autoFix, it executes every
        /// suggestion on the trainer's connection when the results report addressable issues.
        /// </summary>
        private SchemaTrainingResults InternalTrainOnePass(SchemaTrainer o, bool autoFix = false)
        {
            ClearErrors();
            var oRetVal = o.TrainSchema();
            if (autoFix)
            {
                if (oRetVal.HasAddressableIssues)
                {
                    oRetVal.ExecuteAllSuggestions(o.conn);
                }
            }
            OperationEnded = DateTime.Now;
            return oRetVal;
        }
        /// <summary>
        /// Builds a new trainer and a new key from the API key value for every message. After each
        /// training, it compares the time elapsed since OperationStarted with the key's
        /// ConnectionTimeout in seconds. When the timeout is exceeded, it stops with an error and
        /// does not add that message's result.
        /// </summary>
        private List<SchemaTrainingResults> pTrainSchema(bool autoFix = false)
        {
            var oRetVal = new List<SchemaTrainingResults>();
            if (!myKey.IsRunnable) { LastException.SetException(myKey.LastException); return oRetVal; }
            if (Count() == 0) { SetException("No messages loaded.", "TrainSchema()", 854413); return oRetVal; }
            string sKeyValue = myKey.APIKeyValue;
            for (int oInt = 0; oInt < MyMessages.Count; oInt++)
            {
                var myTrainer = new SchemaTrainer(new SQLSchemaAPIKey(sKeyValue), MyMessages[oInt].HL7RawValue, MyEncoder);
                var oRes = myTrainer.TrainSchema();
                if ((DateTime.Now - OperationStarted).TotalSeconds > myKey.ConnectionTimeout) { LastException.SetException("Operation taking too long! > your ConnectionTimeout (" + myKey.ConnectionTimeout.ToString() + " seconds)", "Intervention", 888888); break; }
                if (autoFix)
                {
                    if (oRes.HasAddressableIssues)
                    {
                        oRes.ExecuteAllSuggestions(myTrainer.conn);
                    }
                }
                oRetVal.Add(oRes);
            }
            return oRetVal;
        }
        #endregion

    }
}
