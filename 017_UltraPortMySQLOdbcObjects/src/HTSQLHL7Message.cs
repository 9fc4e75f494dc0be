/*
 * Holds one HL7 message as an ordered list of segments, with the MSH segment first, and runs
 * schema import and schema training for it. LoadHL7MessageString copies PreferredEncoder into the
 * working MyEncoder, scrubs the text, splits it into segments and points MSHSegment at the first
 * one; Value rebuilds the text from those segments with MyEncoder. The parent object given at
 * construction supplies the key, the four warning levels and the default encoder; import and
 * training are refused when the parent type is a string or folder analyzer. Import and training
 * run through an importer and a trainer that are created on first use, kept and refreshed between
 * uses. Their progress is relayed to this object's subscribers, and a subscriber can cancel the
 * work between passes. Most failures are recorded in LastException instead of thrown, and many
 * checks clear it first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    public class HTSQLHL7Message
    {

        #region *** Common Internals ***

        internal VBFunctions oVB;
        /// <summary>
        /// Back-references to the parent: a single SetParentObject call fills at most one of these,
        /// the one whose type matched.
        /// </summary>
        internal HL7StringAnalyzer ParentStringAnalyzer;
        internal SQLHL7Importer ParentHL7Importer;
        internal HL7FileAnalyzer ParentFileAnalyzer;
        internal HL7DefinitionData ParentDefinition;
        internal UPSInfo ParentUPSInfo;
        internal SchemaTrainer ParentTrainer;
        /// <summary>
        /// Built by the first InitializeForImporting call and then reused; later initialisations
        /// refresh it instead of rebuilding it.
        /// </summary>
        private SQLHL7Importer myImporter;
        /// <summary>
        /// Built by the first TrainMessage call and then reused; it is refreshed before each later
        /// call and between auto-fix passes.
        /// </summary>
        private SchemaTrainer oTrainer;

        /// <summary>
        /// IsLoaded, OkToImport, OkToTrain, InitializeForImporting, GetSegment and
        /// InternalTrainOnePass all call this first, so an error stays readable only until the next
        /// of those calls.
        /// </summary>
        public void ClearErrors()
        {
            this.LastException.Clear();
        }

        /// <summary>
        /// Computed from LastException each time it is read; the empty setter means assigning to it
        /// changes nothing.
        /// </summary>
        public bool IsError
        {
            get
            {
                return this.LastException.HasException();
            }
            private set { }
        }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            this.LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }

        public string LastError
        {
            get
            {
               return this.LastException.ExceptionMessage;
            }
        }

        /// <summary>
        /// The working encoder, replaced by a copy of PreferredEncoder on every load. ScrubMessage
        /// then overwrites its field delimiter and encoding characters with those found in the
        /// message's own MSH header, so it can differ from PreferredEncoder.
        /// </summary>
        internal HL7MessageEncoder MyEncoder { get; set; }
        internal SQLSchemaAPIKey myKey { get; set; }

        /// <summary>
        /// Fails with 511111 when no key was ever attached, and takes over the key's own error when
        /// the key reports that it cannot run. Unlike IsLoaded, it does not clear earlier errors
        /// before checking.
        /// </summary>
        internal bool IsRunnable
        {
            get
            {
                if ( myKey == null )
                {
                    SetException("Invalid calling convention.", "HTSQLHL7Message~", 511111);
                    return false;
                }

                if (!myKey.IsRunnable )
                {
                    LastException.SetException(myKey.LastException);
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// Seeded from the key's level when the parent is attached; setting it here leaves the
        /// key's value unchanged.
        /// </summary>
        public SQL_IMPORTAPIWARNINGLEVEL DataTruncationWarningLevel { get; set; }

        public SQL_IMPORTAPIWARNINGLEVEL UnknownSegmentWarningLevel { get; set; }

        public SQL_IMPORTAPIWARNINGLEVEL UnknownFieldWarningLevel { get; set; }

        public SQL_IMPORTAPIWARNINGLEVEL UnknownComponentWarningLevel { get; set; }

        /// <summary>
        /// Tests the object against each supported parent type in turn with "as". The first match
        /// stores the back-reference, takes the key from that parent, copies oVB and the four
        /// warning levels from the key, and records the parent type. The parent's key must be
        /// non-null, because its properties are read at once. An unmatched object leaves myKey null
        /// and the type as enUnknowObjectType, so IsRunnable and IsLoaded fail afterwards.
        /// </summary>
        private bool SetParentObject(object o, HL7MessageEncoder oPreferredEncoder)
        {
            SQLSchemaAPIKey m1 = o as SQLSchemaAPIKey;
            if (m1 != null)
            {
                this.myKey = m1;
                this.oVB = this.myKey.oVB;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.MyParentObjectType = ParentObjectClassType.enSQLSchemaAPIKey;
                // A supplied encoder is copied; when none is supplied, the key's NewEncoder
                // provides one. The same choice is repeated in every branch below.
                if ( oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }

            HL7StringAnalyzer m2 = o as HL7StringAnalyzer;
            if (m2 != null)
            {
                ParentStringAnalyzer = m2;
                this.myKey = m2.myKey;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.oVB = this.myKey.oVB;
                this.MyParentObjectType = ParentObjectClassType.enHL7StringAnalyzer;
                if (oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }

            SQLHL7Importer m3 = o as SQLHL7Importer;
            if (m3 != null)
            {
                ParentHL7Importer = m3;
                this.myKey = m3.MyKey;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.oVB = this.myKey.oVB;
                this.MyParentObjectType = ParentObjectClassType.enSQLHL7Importer;
                if (oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }


            HL7DefinitionData m4 = o as HL7DefinitionData;
            if (m4 != null)
            {
                ParentDefinition = m4;
                this.myKey = m4.myKey;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.oVB = this.myKey.oVB;
                this.MyParentObjectType = ParentObjectClassType.enHL7DefinitionData;
                if (oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }

            UPSInfo m5 = o as UPSInfo;
            if (m5 != null)
            {
                ParentUPSInfo = m5;
                this.myKey = m5.MyKey;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.oVB = this.myKey.oVB;
                this.MyParentObjectType = ParentObjectClassType.enUPSInfo;
                if (oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }

            SchemaTrainer m6 = o as SchemaTrainer;
            if (m6 != null)
            {
                ParentTrainer = m6;
                this.myKey = m6.MyKey;
                this.DataTruncationWarningLevel = this.myKey.DataTruncationWarningLevel;
                this.UnknownComponentWarningLevel = this.myKey.UnknownComponentWarningLevel;
                this.UnknownFieldWarningLevel = this.myKey.UnknownFieldWarningLevel;
                this.UnknownSegmentWarningLevel = this.myKey.UnknownSegmentWarningLevel;
                this.oVB = this.myKey.oVB;
                this.MyParentObjectType = ParentObjectClassType.enSchemaTrainer;
                if (oPreferredEncoder == null)
                {
                    this.PreferredEncoder = this.myKey.NewEncoder();
                }
                else
                {
                    this.PreferredEncoder = oPreferredEncoder.Copy();
                }
                return true;
            }
            // Reached when o is null or of any other type; the parent type stays
            // enUnknowObjectType.
            SetException("Invalid calling convention. Unknown ParentObject Type", "HTSQLHL7Message~", 511111);
            return false;
        }

        #endregion
        #region *** Public ***

        /// <summary>
        /// Shared error holder for every member here; the class only sets and clears it in place.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        /// <summary>
        /// Buffer used by the Value getter; it is cleared and refilled on every read.
        /// </summary>
        private StringBuilder myRB = new StringBuilder("");
        /// <summary>
        /// Stays enUnknowObjectType until a parent is attached; while it does, IsLoaded reports an
        /// error even when segments exist.
        /// </summary>
        internal ParentObjectClassType MyParentObjectType = ParentObjectClassType.enUnknowObjectType;
        /// <summary>
        /// Segments in message order. After a successful load, index 0 is the MSH segment. The
        /// public lookups take 1-based positions and subtract one.
        /// </summary>
        internal List<HTSQLHL7Segment> Segments = new List<HTSQLHL7Segment>();
        /// <summary>
        /// Starts at the undefined-date value and returns to it whenever ResetMetrics runs.
        /// </summary>
        public DateTime OperationStarted { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        public DateTime OperationEnded { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        /// <summary>
        /// These event args are reused for every raise; their exception state is reset to
        /// no-exception before each raise.
        /// </summary>
        private HTExceptionEventArg ImportStartedEventArg = new HTExceptionEventArg();
        private HTTrainingEventArg TrainingStartedEventArg = new HTTrainingEventArg();
        /// <summary>
        /// The caller's text exactly as passed in, before scrubbing. It is kept only after
        /// scrubbing succeeds, and every later failure path empties it again.
        /// </summary>
        public string HL7RawValue { get; internal set; } = "";

        /// <summary>
        /// The message text does not fill this in: Clear empties it and both Copy overloads carry
        /// it over.
        /// </summary>
        public string MessageID { get; internal set; } = "";
       
        /// <summary>
        /// The return value of SetParentObject is ignored; a failure shows up only in LastException
        /// and in the parent type staying unknown.
        /// </summary>
        internal HTSQLHL7Message(object oParentObject, HL7MessageEncoder oPreferredEncoder)
        {
            SetParentObject(oParentObject, oPreferredEncoder);
        }

        /// <summary>
        /// Gives the same result as the key branch of SetParentObject, without the type test;
        /// oParentKey must be non-null.
        /// </summary>
        internal HTSQLHL7Message(SQLSchemaAPIKey oParentKey, HL7MessageEncoder oPreferredEncoder)
        {
            this.oVB = oParentKey.oVB;
            this.myKey = oParentKey;
            this.MyParentObjectType = ParentObjectClassType.enSQLSchemaAPIKey;

            if ( oPreferredEncoder == null)
            {
                this.PreferredEncoder = myKey.NewEncoder();
            }
            else
            {
                this.PreferredEncoder = oPreferredEncoder.Copy();
            }
            this.DataTruncationWarningLevel = myKey.DataTruncationWarningLevel;
            this.UnknownComponentWarningLevel = myKey.UnknownComponentWarningLevel;
            this.UnknownFieldWarningLevel = myKey.UnknownFieldWarningLevel;
            this.UnknownSegmentWarningLevel = myKey.UnknownSegmentWarningLevel;

        }

        /// <summary>
        /// Set by the event relays when a subscriber reports an error, and checked between import
        /// passes. ImportMessageResult clears it at the start, and so does ResetMetrics.
        /// </summary>
        public bool OperationCancelled { get; internal set; }

        /// <summary>
        /// As an enum auto-property it starts at 0, which is TFE_FailAsNormal, so retries are off
        /// until a caller changes it.
        /// </summary>
        public TreatAsFatalErrorHandling ImportBehavior { get; set; }

        /// <summary>
        /// Decides what ImportMessageResult does after a fatal failure. TFE_FailAsNormal returns
        /// the failure. TFE_RefreshAndRetry refreshes the importer and imports a second time.
        /// TFE_RefreshAndRetrain also trains the schema with auto-fix, then imports a third time.
        /// </summary>
        public enum TreatAsFatalErrorHandling
        {
            TFE_FailAsNormal = 0,
            TFE_RefreshAndRetry = 1,
            TFE_RefreshAndRetrain = 2,
            // The listener's names: errors fail the import; with auto-training, refresh and retrain instead.
            MAKE_ERRORS_FATAL = TFE_FailAsNormal,
            /// <summary>
            /// Aliases share the underlying values: MAKE_ERRORS_FATAL is 0 and
            /// MAKE_WARNINGS_NONFATAL is 2, so they compare equal to their TFE members.
            /// </summary>
            MAKE_WARNINGS_NONFATAL = TFE_RefreshAndRetrain
        }


        public event EventDelegate TransactionRunning;
        /// <summary>
        /// Forwards the importer's and the trainer's TransactionRunning events to this object's
        /// subscribers with the original sender. The args are cast to HTExceptionEventArg, so
        /// senders must pass that type. When a subscriber marks the args as an error,
        /// OperationCancelled is set; with no subscribers, nothing is ever cancelled this way.
        /// </summary>
        private void OnTransactionRunning(object sender, EventArgs e)
        {
            if (TransactionRunning != null)
            {
                TransactionRunning.Invoke(sender, e);
                if (((HTExceptionEventArg)e).IsError)
                {
                    OperationCancelled = true;
                }
            }
        }

        /// <summary>
        /// Clears errors, then needs a loaded message and a parent that is not one of the
        /// analyzers. A message with no parent also fails here, through IsLoaded.
        /// </summary>
        private bool OkToImport()
        {
            this.ClearErrors();
            if (!this.IsLoaded)
            {
                return false;
            }
            if (MyParentObjectType == ParentObjectClassType.enHL7StringAnalyzer
                || MyParentObjectType == ParentObjectClassType.enHL7FolderAnalyzer)
            {
                SetException("Invalid calling convention. Import Operations must be called from the Parent Object.",
                    "HTSQLHL7Message.ImportOerations()", 499001);
                return false;
            }
            return true;
        }


        /// <summary>
        /// Load the message first: the importer is built with MyEncoder, and only
        /// LoadHL7MessageString assigns MyEncoder. myKey must be set, because its IsRunnable is
        /// read before anything else.
        /// </summary>
        public bool InitializeForImporting()
        {

            this.ClearErrors();
            if (!this.myKey.IsRunnable)
            {
                LastException.SetException(myKey.LastException);
                return false;
            }

            if (MyParentObjectType == ParentObjectClassType.enHL7StringAnalyzer
                || MyParentObjectType == ParentObjectClassType.enHL7FolderAnalyzer)
            {
                SetException("Invalid calling convention. Import Operations must be called from the Parent Object.",
                    "HTSQLHL7Message.ImportOerations()", 499001);
                return false;
            }

            // The handler is attached only when the importer is created, so repeated
            // initialisations never subscribe it twice.
            if (myImporter == null)
            {
                myImporter = new SQLHL7Importer(myKey, MyEncoder);
                if (myImporter.IsError)
                {
                    LastException.SetException(myImporter.LastException);
                    return false;
                }
                myImporter.TransactionRunning += OnTransactionRunning;
                return true;
            }
            else
            {
                // On later calls the existing importer is refreshed; a failed refresh copies the
                // importer's error here.
                if (!myImporter.DoBaseRefresh() )
                {
                    LastException.SetException(myImporter.LastException);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Imports up to three times. Pass one imports. If it fails fatally, no subscriber
        /// cancelled, and ImportBehavior is not TFE_FailAsNormal, the importer is refreshed,
        /// ImportStarted may cancel, and pass two runs. If pass two is still fatal, ImportBehavior
        /// is TFE_RefreshAndRetrain and the key allows schema changes, TrainingStarted is raised,
        /// TrainMessage(true) runs, ImportStarted may cancel again, and a refreshed pass three
        /// runs. It returns null only when setup or the checks fail or an exception is thrown;
        /// every other outcome returns a results object.
        /// </summary>
        public HL7ImportResults ImportMessageResult()
        {
            this.OperationCancelled = false;
            this.OperationStarted = DateTime.Now;

            // An importer that already exists is reused for pass one without a refresh.
            if (myImporter == null)
            {
                if (!this.InitializeForImporting())
                {
                    
                    this.OperationEnded = DateTime.Now;
                    return null;
                }
            }

            // This runs after InitializeForImporting because it clears errors; any error from
            // setup has already ended the call above.
            if (!this.OkToImport())
            {
                this.OperationEnded = DateTime.Now;
                return null;
            }

            try
            {
                // Reset so that a failed import reports no loaded count.
                this.LoadCount = 0;
                HL7ImportResults rr = myImporter.ImportHL7Message(this);
                if  ( rr == null )
                {
                    // A null result from the importer is wrapped in a failed results object
                    // carrying the importer's error, so callers still get a result.
                    rr = new HL7ImportResults(myImporter, false);
                    rr.LastException.SetException(myImporter.LastException);
                    LastException.SetException(myImporter.LastException);
                    this.OperationEnded = DateTime.Now;
                    return rr;
                }
                else
                {
                    if ( rr.OperationWasSuccessful )
                    {
                        // LoadCount is taken from the importer only after a successful pass.
                        this.LoadCount = myImporter.LoadCount;
                        this.OperationEnded = DateTime.Now;
                        return rr;
                    }
                    // Is Error
                    if ( !this.OperationCancelled)
                    {
                        // Retries only follow a fatal error that was not a subscriber's
                        // cancellation. With TFE_FailAsNormal the failure goes straight to the
                        // common return at the end.
                        if ( SQLAPIGlobals.HasFatalException(rr.LastException)
                            && this.ImportBehavior != TreatAsFatalErrorHandling.TFE_FailAsNormal)
                        {
                            // Refresh
                            this.myImporter.DoBaseRefresh();

                            // Ask subscriber if ok to continue...
                            this.FireImportStartedEvent(2);

                            // The subscriber's error was copied into LastException when it
                            // cancelled, so the fresh failed result carries that reason instead of
                            // the import error.
                            if ( this.OperationCancelled)
                            {
                                HL7ImportResults rr2 = new HL7ImportResults(myImporter, false);
                                rr2.LastException.SetException(this.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr2;
                            }

                            rr = myImporter.ImportHL7Message(this);
                            if ( rr.OperationWasSuccessful)
                            {
                                this.LoadCount = myImporter.LoadCount;
                                this.OperationEnded = DateTime.Now;
                                return rr;
                            }
                            // Is Error
                            else if ( !SQLAPIGlobals.HasFatalException(rr.LastException))
                            {
                                // A second failure that is no longer fatal is returned as it is;
                                // training is not attempted.
                                LastException.SetException(rr.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr;
                            }
                            else if ( this.ImportBehavior != TreatAsFatalErrorHandling.TFE_RefreshAndRetrain
                                    || !myKey.AllowAPIToAlterSchema)
                            {
                                // Reached when pass two is still fatal but retraining is either
                                // not selected or not permitted by the key, so the fatal error
                                // stands.
                                LastException.SetException(rr.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr;
                            }
                            // Train Now...
                            FireTrainingStartedEvent(1, 1, 3);

                            // TrainingStarted was raised just above; a subscriber that reported an
                            // error there stops the import before any schema change.
                            if (this.OperationCancelled)
                            {
                                HL7ImportResults rr2 = new HL7ImportResults(myImporter, false);
                                rr2.LastException.SetException(this.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr2;
                            }

                            // The AllowAPIToAlterSchema check above means the auto-fix guard
                            // inside TrainMessage cannot throw here. TrainMessage also overwrites
                            // OperationStarted, so after a retrain the recorded start is the start
                            // of training. If it returns null, reading the result throws, and the
                            // catch below turns that into a null result.
                            SchemaTrainingResults ss = this.TrainMessage(true);
                            if ( !ss.TrainingWasSuccessful )
                            {
                                // When training fails, the second-pass import result is returned
                                // with its fatal error, not the training result.
                                LastException.SetException(rr.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr;
                            }

                            // Ask subscriber if ok to continue...
                            FireImportStartedEvent(3);
                            // A second ImportStarted raise gives subscribers a chance to stop
                            // before pass three runs against the retrained schema.
                            if (this.OperationCancelled)
                            {
                                HL7ImportResults rr2 = new HL7ImportResults(myImporter, false);
                                rr2.LastException.SetException(this.LastException);
                                this.OperationEnded = DateTime.Now;
                                return rr2;
                            }


                            // THIRD PASS Import!!
                            // Refresh
                            this.myImporter.DoBaseRefresh();
                            // Pass three runs on a freshly refreshed importer, so it works from
                            // the state left after training. A failure here falls through to the
                            // common return below.
                            rr = myImporter.ImportHL7Message(this);
                            if (rr.OperationWasSuccessful)
                            {
                                this.LoadCount = myImporter.LoadCount;
                                this.OperationEnded = DateTime.Now;
                                return rr;
                            }

                        }
                    }
                    // Common failure exit: the result's error is copied to LastException so that
                    // ImportMessage callers can read it.
                    LastException.SetException(rr.LastException);
                    this.OperationEnded = DateTime.Now;
                    return rr;
                }

            }
            catch ( Exception ex )
            {
                // Any exception gives a null result with its message recorded under 541123.
                this.OperationEnded = DateTime.Now;
                SetException(ex.Message, "ImportMessage()", 541123);
                return null;
            }

        }

        /// <summary>
        /// Reduces ImportMessageResult to a bool; on false, the details are in LastException.
        /// </summary>
        public bool ImportMessage()
        {
            HL7ImportResults rr = this.ImportMessageResult();
            if ( rr == null)
            {
                return false;
            }
            return rr.OperationWasSuccessful;
        }

        /// <summary>
        /// Imports in a single pass with no refresh, retry or training. The importer is created
        /// here without checking its error state, and OperationCancelled is not reset.
        /// </summary>
        internal bool OLDImportMessage()
        {
            this.OperationStarted = DateTime.Now;
            if ( !this.OkToImport())
            {
                this.OperationEnded = DateTime.Now;
                return false;
            }

            if ( myImporter == null )
            {
                myImporter = new SQLHL7Importer(myKey, MyEncoder);
                myImporter.TransactionRunning += OnTransactionRunning;
            }

            try
            {
                this.LoadCount = 0;
                HL7ImportResults rr = myImporter.ImportHL7Message(this);
                if (rr == null)
                {
                    LastException.SetException(myImporter.LastException);
                    this.OperationEnded = DateTime.Now;
                    return false;
                }

                if (!rr.OperationWasSuccessful)
                {
                    LastException.SetException(rr.LastException);
                    this.OperationEnded = DateTime.Now;
                    return false;
                }
                this.LoadCount = myImporter.LoadCount;
                this.OperationEnded = DateTime.Now;
                return true;
            }
            catch (Exception ex)
            {
                this.OperationEnded = DateTime.Now;
                SetException(ex.Message, "ImportMessage()", 541123);
                return false;
            }
        }

        /// <summary>
        /// The same checks as OkToImport, with a training message. It runs after TrainMessage's
        /// auto-fix permission check, so that check's exception comes before any error recording.
        /// </summary>
        private bool OkToTrain()
        {
            this.ClearErrors();
            if (!this.IsLoaded)
            {
                return false;
            }
            if (MyParentObjectType == ParentObjectClassType.enHL7StringAnalyzer
                || MyParentObjectType == ParentObjectClassType.enHL7FolderAnalyzer)
            {
                SetException("Invalid calling convention. Training Operations must be called from the Parent Object.",
                    "HTSQLHL7Message.ImportOerations()", 499001);
                return false;
            }
            return true;
        }

        /// <summary>
        /// A subscriber cancels by leaving the args in an error state; the message then returns a
        /// failed result at the next checkpoint.
        /// </summary>
        public event EventDelegate ImportStarted;
        /// <summary>
        /// The shared args are reset to the no-exception state with 45000 before each raise, so a
        /// cancellation from an earlier pass does not carry over. The pass number is not copied
        /// into the args.
        /// </summary>
        private void FireImportStartedEvent( int passnum)
        {
            if (ImportStarted != null)
            {
                ImportStartedEventArg.LastException.SetNoException(45000, "ImportMessage()");
                ImportStarted.Invoke(this, ImportStartedEventArg);
                if (ImportStartedEventArg.IsError)
                {
                    LastException.SetException(ImportStartedEventArg.LastException);
                    OperationCancelled = true;
                }
            }
        }

        public event EventDelegate TrainingStarted;
        /// <summary>
        /// Fixed number placed in the no-exception state of the training args before each raise.
        /// </summary>
        internal static int TrainingStartedExceptionNumber
        {
            get { return 7770131; }
        }

        /// <summary>
        /// Fills the shared args and raises the event. For nmOn 1, nmOf 1 and passNum 3,
        /// subscribers see batch 1 of 1, pass 3, with the text "TrainSchema() #1 of 1". An error
        /// left in the args is copied here and sets OperationCancelled.
        /// </summary>
        private void FireTrainingStartedEvent(int nmOn, int nmOf, int passNum)
        {
            if (TrainingStarted != null)
            {
                TrainingStartedEventArg.BatchIndex = nmOn;
                TrainingStartedEventArg.BatchCount = nmOf;
                TrainingStartedEventArg.PassNumber = passNum;
                TrainingStartedEventArg.LastException.SetNoException(TrainingStartedExceptionNumber,
                    "TrainSchema() #" + nmOn.ToString() + " of " + nmOf.ToString());
                TrainingStarted.Invoke(this, TrainingStartedEventArg);
                if (TrainingStartedEventArg.IsError)
                {
                    LastException.SetException(TrainingStartedEventArg.LastException);
                    OperationCancelled = true;
                }
            }
        }

        /// <summary>
        /// Trains the schema against the current message text. Without autoFix it runs one pass and
        /// returns the trainer's findings. With autoFix it runs up to eight passes, each executing
        /// the suggestions found, and sums the suggestion and fix totals across passes. It stops
        /// early on an error, on a subscriber cancellation, or after two passes in a row fix
        /// nothing. Asking for autoFix when the key disallows schema changes throws instead of
        /// recording an error. A failed OkToTrain returns null without setting OperationEnded.
        /// </summary>
        public SchemaTrainingResults TrainMessage(bool autoFix = false)
        {
            this.OperationStarted = DateTime.Now;
            if (autoFix && !myKey.AllowAPIToAlterSchema)
            {
                throw new Exception("Your UltraPort SQL Schema Profile does not allow 'AutoFix'");
            }

            if ( !this.OkToTrain())
            {
                return null;
            }

            SchemaTrainingResults rr = null;
            this.ClearErrors();
            // LastException was cleared just above, so IsError afterwards reflects only errors
            // recorded while Value rebuilt the message text.
            string sMessage = this.Value;
            if (this.IsError)
            {
                // Even on that error path a trainer is created, so the failed result can be built
                // around one.
                if ( oTrainer == null )
                {
                    oTrainer = new SchemaTrainer(myKey, "", MyEncoder);
                    oTrainer.TransactionRunning += OnTransactionRunning;
                }
                oTrainer.LastException.SetException(this.LastException);
                rr = new SchemaTrainingResults(oTrainer, false);
                this.OperationEnded = DateTime.Now;
                return rr;
            }

            if (oTrainer == null)
            {
                oTrainer = new SchemaTrainer(myKey, "", MyEncoder);
                oTrainer.TransactionRunning += OnTransactionRunning;
            } else
            {
                oTrainer.Refresh();
            }

            // One pass without auto-fix: the pass number is fixed at 1 and no TrainingStarted
            // event is raised.
            if (!autoFix)
            {
                this.oTrainer.PassNumber = 1;
                this.oTrainer.RawHL7Message = sMessage;
                rr = InternalTrainOnePass(oTrainer, autoFix);
                this.OperationEnded = DateTime.Now;
                return rr;
            }

            int iNoFix = 0;
            int iTotSuggest = 0;
            int iTotFixed = 0;
            int iCtr = 0;
            int iTot = 0;

            // iCtr counts passes alongside iCt and serves as the pass number, running from 1 to 8.
            for (int iCt = 1; iCt <= 8; iCt++)
            {
                iCtr++;
                oTrainer.RawHL7Message = sMessage;
                oTrainer.PassNumber = iCtr;
                FireTrainingStartedEvent(1,1, iCtr);
                // InternalTrainOnePass clears errors at the start of each pass, so this sees only
                // what a subscriber returned to the event raised just above.
                if ( this.IsError)
                {
                    rr = new SchemaTrainingResults(oTrainer, false);
                    rr.LastException.SetException(this.LastException);
                    this.OperationEnded = DateTime.Now;
                    return rr;
                }
                rr = InternalTrainOnePass(oTrainer, true);
                // Totals are added before the error check, so an error result still reports
                // everything found and fixed up to that point.
                iTotSuggest += rr.TotalSQLSuggestions;
                iTotFixed += rr.TotalSuggestionsFixed;
                if (rr.IsError)
                {
                    rr.TotalSQLSuggestions = iTotSuggest;
                    rr.TotalSuggestionsFixed = iTotFixed;
                    rr.TrainingStarted = this.OperationStarted;
                    this.OperationEnded = DateTime.Now;
                    rr.TrainingEnded = this.OperationEnded;
                    return rr;
                }
                else
                {
                    // Stops after two passes in a row fix nothing. For example, fixes of 3, 0, 0
                    // return after pass 3 with a fixed total of 3, while fixes of 2, 0, 1, 0, 0
                    // reset the counter at pass 3 and return after pass 5.
                    if ( rr.TotalSuggestionsFixed == 0)
                    {
                        iNoFix++;
                        if ( iNoFix > 1 )
                        {
                            rr.TrainingStarted = this.OperationStarted;
                            this.OperationEnded = DateTime.Now;
                            rr.TrainingEnded = this.OperationEnded; 
                            rr.TotalSQLSuggestions = iTotSuggest;
                            rr.TotalSuggestionsFixed = iTotFixed;
                            rr.TrainingEnded = this.OperationEnded;
                            return rr;
                        }
                    } else
                    {
                        iNoFix = 0;
                    }
                }
                // The trainer is refreshed between passes, so each pass starts from its refreshed
                // state after the previous pass's fixes.
                oTrainer.Refresh();
            }

            // Reached only when all eight passes ran; the totals and times are stamped onto the
            // last pass's result.
            if ( rr != null)
            {
                rr.TotalSQLSuggestions = iTotSuggest;
                rr.TotalSuggestionsFixed = iTotFixed;
                rr.TrainingStarted = this.OperationStarted;
                this.OperationEnded = DateTime.Now;
                rr.TrainingEnded = this.OperationEnded; 
                return rr;
            }
            return null;
        }

        /// <summary>
        /// Runs one TrainSchema call. When autoFix is set and the findings contain addressable
        /// issues, it executes every suggestion on the trainer's connection. It always stamps
        /// OperationEnded.
        /// </summary>
        private SchemaTrainingResults InternalTrainOnePass(SchemaTrainer o, bool autoFix = false)
        {
            this.ClearErrors();
            SchemaTrainingResults rr = o.TrainSchema();
            if (autoFix && rr.HasAddressableIssues)
            {
                rr.ExecuteAllSuggestions(o.conn);
            }
            this.OperationEnded = DateTime.Now;
            return rr;
        }

        #endregion

        #region ===== Common Public Methods/Properties =====

        /// <summary>
        /// The template for the working encoder: each load copies it into MyEncoder, so a change
        /// here takes effect at the next load.
        /// </summary>
        public HL7MessageEncoder PreferredEncoder { get; set; }

        public int SegmentCount
        {
            get
            {
                return Segments.Count;
            }
        }

        /// <summary>
        /// Takes a 1-based position: index 1 returns Segments[0], the MSH segment. An index of 0 or
        /// less fails with 423002, and an index above SegmentCount fails with 423689; both return
        /// null.
        /// </summary>
        public HTSQLHL7Segment GetSegment(int index)
        {
            try
            {
                this.ClearErrors();
                int iIndex = index - 1;
                if (iIndex < 0)
                {
                    LastException.SetException("Segment Index must be 1 or greater.", "GetSegment()", 423002);
                    return null;
                }
                if (index > this.SegmentCount)
                {
                    LastException.SetException("Segment " + index.ToString() + " not found in this message.", "GetSegment()", 423689);
                    return null;
                }

                return Segments[iIndex];
            }
            catch (Exception ex)
            {
                LastException.SetException("System Error = " + ex.Message, "GetSegment()", 560934);
                return null;
            }
        }

        /// <summary>
        /// Matches each segment name exactly through List.Contains, so the listed names are not
        /// upper-cased the way the single-name overload does. The list must be non-null once
        /// segments exist. If the key cannot run, an empty list comes back with the key's error in
        /// LastException.
        /// </summary>
        public List<HTSQLHL7Segment> GetSegmentsNamed( List<string> segmentNames)
        {
            List<HTSQLHL7Segment> oReturnedSegments = new List<HTSQLHL7Segment>();
            if ( ! IsRunnable)
            {
                return oReturnedSegments;
            }
            if ( Segments.Count == 0 )
            {
                return oReturnedSegments;
            }
            for (int iCt = 0; iCt < Segments.Count; iCt++)
            {
                if ( (segmentNames.Contains( Segments[iCt].SegmentName) ) )
                {
                    oReturnedSegments.Add(Segments[iCt]);
                }
            }
            return oReturnedSegments;
        }

        /// <summary>
        /// The argument is upper-cased before comparison, so "pid" finds segments whose SegmentName
        /// is "PID". A null or empty name returns an empty list.
        /// </summary>
        public List<HTSQLHL7Segment> GetSegmentsNamed(string segmentName)
        {
            List<HTSQLHL7Segment> oReturnedSegments = new List<HTSQLHL7Segment>();
            if (!IsRunnable)
            {
                return oReturnedSegments;
            }
            if ( String.IsNullOrEmpty(segmentName) )
            {
                return oReturnedSegments;
            }

            for (int iCt = 0; iCt < Segments.Count; iCt++)
            {
                if ( Segments[iCt].SegmentName == segmentName.ToUpper() )
                {
                    oReturnedSegments.Add(Segments[iCt]);
                }
            }
            return oReturnedSegments;
        }

        /// <summary>
        /// Searches from position 1. A found position is always 1 or more, so any value above 0
        /// means the segment is present.
        /// </summary>
        public bool SegmentExists(string segmentName)
        {
            int iIndex = this.SegmentIndex(segmentName);
            return (iIndex > 0);
        }

        /// <summary>
        /// Returns the 1-based position of the first match at or after startingIndex, or -1. With
        /// segments MSH, PID, OBX, OBX: "OBX" gives 3, "OBX" from 4 gives 4, and "OBX" from 5 gives
        /// -1 because the loop never runs. A startingIndex below 1 also gives -1.
        /// </summary>
        public int SegmentIndex(string segmentName, int startingIndex = 1)
        {
            if (!IsRunnable)
            {
                return -1;
            }
            if (String.IsNullOrEmpty(segmentName))
            {
                return -1;
            }
            if ( startingIndex < 1)
            {
                return -1;
            }

            for (int iCt = (startingIndex - 1); iCt < Segments.Count; iCt++)
            {
                if (Segments[iCt].SegmentName == segmentName.ToUpper())
                {
                    return iCt + 1;
                }
            }
            return -1;
        }

        /// <summary>
        /// Counts the matches from startingIndex to the end. With segments MSH, PID, OBX, OBX:
        /// "obx" counts 2, and "OBX" from 4 counts 1. Invalid input gives 0 rather than -1.
        /// </summary>
        public int SegmentsCount(string segmentName, int startingIndex = 1)
        {
            if (!IsRunnable)
            {
                return 0;
            }
            if (String.IsNullOrEmpty(segmentName))
            {
                return 0;
            }
            if (startingIndex < 1)
            {
                return 0;
            }

            int iReturnVal = 0;
            for (int iCt = (startingIndex - 1); iCt < Segments.Count; iCt++)
            {
                if (Segments[iCt].SegmentName == segmentName.ToUpper())
                {
                    iReturnVal++;
                }
            }
            return iReturnVal;
        }

        /// <summary>
        /// Clear runs first, so a failed load never leaves a previous message half in place. The
        /// encoder is copied and validated, then ScrubMessage normalises the text and reads the
        /// delimiters from the MSH header. The text is split into parts that are checked and turned
        /// into segments; at least two segments and a leading MSH are required. PreferredEncoder
        /// must be set, which both constructors do.
        /// </summary>
        public bool LoadHL7MessageString(string hl7MessageString)
        {

            try
            {
                this.Clear();
                this.OperationStarted = DateTime.Now;
                this.OperationEnded = DateTime.Now;
                this.MyEncoder = this.PreferredEncoder.Copy();
                if ( !MyEncoder.Validate() )
                {
                    this.SetException(MyEncoder.LastError, "HL7MessageEncoder.Validate()", 402390);
                    this.OperationEnded = DateTime.Now;
                    return false;
                }

                string sMessage = this.ScrubMessage(hl7MessageString);
                // ScrubMessage has already recorded the reason when it returns an empty string.
                if (sMessage.Length == 0)
                {
                    this.OperationEnded = DateTime.Now;
                    return false;
                }

                this.HL7RawValue = hl7MessageString;
                // Every occurrence of the segment delimiter, whatever its length, is swapped for
                // this one-character separator, so String.Split can split on a single char.
                String sSegDelim = this.oVB.FromAsciiHexString("01");
                sMessage = this.oVB.Replace(sMessage, MyEncoder.SegmentDelimiter, sSegDelim);
                String[] arParts = sMessage.Split(sSegDelim[0]);
                // Fewer than two parts means no segment delimiter was found, leaving only a single
                // segment.
                if (arParts.Length < 2)
                {
                    this.HL7RawValue = "";
                    SetException("Invalid HL7 Message String. Only 1 possible segment detected.", "LoadHL7MessageString()", 68661);
                    this.OperationEnded = DateTime.Now;
                    return false;
                }
                int ix;
                for (ix = 0; ix < arParts.Length; ix++)
                {
                    string sSegString = arParts[ix];
                    if (ix == 0)
                    {
                        // First Segment...
                        if (sSegString.IndexOf("MSH") != 0)
                        {
                            this.Clear();
                            SetException("Invalid HL7 Message String. MSH not detected in first real position.", "LoadHL7MessageString()", 68661);
                            this.OperationEnded = DateTime.Now;
                            return false;
                        }
                        HTSQLHL7Segment oSeg = new HTSQLHL7Segment(this);
                        // Each segment gets its 1-based part number. Skipped short parts still use
                        // up numbers, so these positions can have gaps.
                        oSeg.SetValue(sSegString, ix + 1);
                        Segments.Add(oSeg);
                        continue;
                    }

                    // Parts shorter than three characters, such as the empty part between two
                    // consecutive delimiters, are dropped. For "MSH|…", "PID|1", "", "OBX|1", the
                    // empty part is skipped and OBX keeps part number 4.
                    if (sSegString.Length < 3)
                    {
                        // Zip past Blank Leading Segment etc...
                        // OR  EOM is problem...
                        continue;
                    }

                    // The first three characters, which name the segment type.
                    string sSegType = this.oVB.Mid(sSegString, 1, 3);
                    // A part of exactly three characters, a bare segment type, skips the
                    // field-delimiter check; both branches still require an alphanumeric type.
                    if (sSegString.Length >= 4)
                    {
                        // The fourth character must be the field delimiter that ScrubMessage read
                        // from this message's header.
                        if (this.oVB.Mid(sSegString, 4, 1) != MyEncoder.FieldDelimiter)
                        {
                            this.Clear();
                            SetException("Invalid HL7 Message String. Corruption detected after segment " + (ix + 1).ToString(), "LoadHL7MessageString()", 68361);
                            this.OperationEnded = DateTime.Now;
                            return false;
                        }
                        if (!this.oVB.IsAlphaNumeric(sSegType, ""))
                        {
                            this.Clear();
                            SetException("Invalid HL7 Message String. Corruption detected after segment " + (ix + 1).ToString(), "LoadHL7MessageString()", 68361);
                            this.OperationEnded = DateTime.Now;
                            return false;
                        }
                    }
                    else
                    {
                        if (!this.oVB.IsAlphaNumeric(sSegType, ""))
                        {
                            this.Clear();
                            SetException("Invalid HL7 Message String. Corruption detected after segment " + (ix + 1).ToString(), "LoadHL7MessageString()", 68361);
                            this.OperationEnded = DateTime.Now;
                            return false;
                        }
                    }

                    // MSH may only appear first; the upper-cased comparison also rejects "msh".
                    if (sSegType.ToUpper() == "MSH")
                    {
                        this.Clear();
                        SetException("Invalid HL7 Message String. Multiple MSH segments detected " + (ix + 1).ToString(), "LoadHL7MessageString()", 68361);
                        this.OperationEnded = DateTime.Now;
                        return false;
                    }
                    HTSQLHL7Segment oSeg1 = new HTSQLHL7Segment(this);
                    oSeg1.SetValue(sSegString, ix + 1);
                    Segments.Add(oSeg1);

                }
                // Catches texts in which every part after MSH was too short and was skipped.
                if (Segments.Count < 2)
                {
                    this.HL7RawValue = "";
                    SetException("Invalid HL7 Message String. Only 1 possible segment detected.", "LoadHL7MessageString()", 63361);
                    this.OperationEnded = DateTime.Now;
                    return false;
                }

                // The load's result rests on BuildMSHInfo, which points MSHSegment at the first
                // segment.
                bool bOk = this.BuildMSHInfo();
                this.OperationEnded = DateTime.Now;
                return bOk;
            }
            catch (Exception ex)
            {
                SetException(ex.Message, "LoadHL7MessageString()", 41020);
                this.Clear();
                return false;
            }
        }

        /// <summary>
        /// Joins, with no separator, the first components of fields 3, 4, 5 and 6, the first two
        /// components of field 9, and the first component of field 7. For example, "LAB", "H1",
        /// "EHR", "H2", "ADT" and "A01" give "LABH1EHRH2ADTA01" followed by the date component.
        /// Reading MessageDate here can pad the MSH segment to seven fields.
        /// </summary>
        public string PartnerAPP
        {
            get
            {
                if ( !IsLoaded)
                {
                    return "";
                }
                return this.SendingApplication
                    + this.SendingFacility
                    + this.ReceivingApplication
                    + this.ReceivingFacility
                    + this.MessageType
                    + this.MessageEvent
                    + this.MessageDate;
            }
        }

        /// <summary>
        /// The whole of field 3, with its component separators. Each "…Field" property returns the
        /// raw field, while its plain twin reads only the first component. Getters return "" when
        /// no message is loaded or the field is missing. Setters pad the MSH segment up to the
        /// field, and silently do nothing when no message is loaded.
        /// </summary>
        public string SendingApplicationField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if ( MSHSegment.FieldCount < 3 )
                {
                    return "";
                }
                return MSHSegment.Field(3).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 3)
                {
                    MSHSegment.PadFieldsTo(3);
                }
                MSHSegment.Field(3).Value = value;
            }
        }

        /// <summary>
        /// Only the first component of field 3, through component, repetition and subcomponent
        /// positions 1, 1, 1; a setter on this property replaces only that component.
        /// </summary>
        public string SendingApplication
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 3)
                {
                    return "";
                }
                return MSHSegment.Field(3).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 3)
                {
                    MSHSegment.PadFieldsTo(3);
                }
                MSHSegment.Field(3).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 4, following the same empty-string and padding rules as the other
        /// raw-field properties.
        /// </summary>
        public string SendingFacilityField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 4)
                {
                    return "";
                }
                return MSHSegment.Field(4).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 4)
                {
                    MSHSegment.PadFieldsTo(4);
                }
                MSHSegment.Field(4).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 4; setting it leaves the other components of the field
        /// unchanged.
        /// </summary>
        public string SendingFacility
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 4)
                {
                    return "";
                }
                return MSHSegment.Field(4).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 4)
                {
                    MSHSegment.PadFieldsTo(4);
                }
                MSHSegment.Field(4).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 5, raw.
        /// </summary>
        public string ReceivingApplicationField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 5)
                {
                    return "";
                }
                return MSHSegment.Field(5).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 5)
                {
                    MSHSegment.PadFieldsTo(5);
                }
                MSHSegment.Field(5).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 5.
        /// </summary>
        public string ReceivingApplication
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 5)
                {
                    return "";
                }
                return MSHSegment.Field(5).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 5)
                {
                    MSHSegment.PadFieldsTo(5);
                }
                MSHSegment.Field(5).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 6, raw.
        /// </summary>
        public string ReceivingFacilityField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 6)
                {
                    return "";
                }
                return MSHSegment.Field(6).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 6)
                {
                    MSHSegment.PadFieldsTo(6);
                }
                MSHSegment.Field(6).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 6.
        /// </summary>
        public string ReceivingFacility
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 6)
                {
                    return "";
                }
                return MSHSegment.Field(6).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 6)
                {
                    MSHSegment.PadFieldsTo(6);
                }
                MSHSegment.Field(6).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 9. MessageType and MessageEvent each read one component of this same
        /// field.
        /// </summary>
        public string MessageTypeField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 9)
                {
                    return "";
                }
                return MSHSegment.Field(9).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 9)
                {
                    MSHSegment.PadFieldsTo(9);
                }
                MSHSegment.Field(9).Value = value;
            }
        }

        /// <summary>
        /// Component 1 of field 9. Setting it pads to nine fields first, so the event component can
        /// be set afterwards without losing its position.
        /// </summary>
        public string MessageType
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 9)
                {
                    return "";
                }
                return MSHSegment.Field(9).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 9)
                {
                    MSHSegment.PadFieldsTo(9);
                }
                MSHSegment.Field(9).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// Component 2 of field 9; a field 9 without a second component reads as whatever
        /// GetComponentValue returns for a missing component.
        /// </summary>
        public string MessageEvent
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 9)
                {
                    return "";
                }
                return MSHSegment.Field(9).GetComponentValue(2, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 9)
                {
                    MSHSegment.PadFieldsTo(9);
                }
                MSHSegment.Field(9).SetComponentValue(value, 2, 1, 1);
            }
        }

        /// <summary>
        /// Unlike the other getters, reading this pads MSH to seven fields when it has fewer, so a
        /// read can change what Value returns.
        /// </summary>
        public string MessageDateField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 7)
                {
                    MSHSegment.PadFieldsTo(7);
                }
                return MSHSegment.Field(7).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 7)
                {
                    MSHSegment.PadFieldsTo(7);
                }
                MSHSegment.Field(7).Value = value;
            }
        }

        /// <summary>
        /// Read-only. Writes go through SetMessageDate, which formats a DateTime into this
        /// component. Reading can pad the segment the same way MessageDateField does.
        /// </summary>
        public string MessageDate
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 7)
                {
                    MSHSegment.PadFieldsTo(7);
                }
                return MSHSegment.Field(7).GetComponentValue(1, 1, 1);
            }
        }

        /// <summary>
        /// Converts the date with HL7DateConverter at the requested precision, which defaults to
        /// seconds, and writes it into the first component of field 7. It does nothing when no
        /// message is loaded.
        /// </summary>
        public void SetMessageDate(DateTime newMessageDate, HL7DateTimePrecision optionalPrecision = HL7DateTimePrecision.enSeconds)
        {
            if (!IsLoaded)
            {
                return;
            }
            if (MSHSegment.FieldCount < 7)
            {
                MSHSegment.PadFieldsTo(7);
            }

            HL7DateConverter w = new HL7DateConverter(newMessageDate);
            string sEncoded = w.HL7Value(optionalPrecision);

            MSHSegment.Field(7).SetComponentValue(sEncoded, 1, 1, 1);
        }

        /// <summary>
        /// The whole of field 10, raw.
        /// </summary>
        public string MessageControlIDField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 10)
                {
                    return "";
                }
                return MSHSegment.Field(10).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 10)
                {
                    MSHSegment.PadFieldsTo(10);
                }
                MSHSegment.Field(10).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 10.
        /// </summary>
        public string MessageControlID
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 10)
                {
                    return "";
                }
                return MSHSegment.Field(10).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 10)
                {
                    MSHSegment.PadFieldsTo(10);
                }
                MSHSegment.Field(10).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 12, raw.
        /// </summary>
        public string MessageVersionField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 12)
                {
                    return "";
                }
                return MSHSegment.Field(12).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 12)
                {
                    MSHSegment.PadFieldsTo(12);
                }
                MSHSegment.Field(12).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 12.
        /// </summary>
        public string MessageVersion
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 12)
                {
                    return "";
                }
                return MSHSegment.Field(12).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 12)
                {
                    MSHSegment.PadFieldsTo(12);
                }
                MSHSegment.Field(12).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 11, raw.
        /// </summary>
        public string TestProdFlagField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 11)
                {
                    return "";
                }
                return MSHSegment.Field(11).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 11)
                {
                    MSHSegment.PadFieldsTo(11);
                }
                MSHSegment.Field(11).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 11.
        /// </summary>
        public string TestProdFlag
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 11)
                {
                    return "";
                }
                return MSHSegment.Field(11).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 11)
                {
                    MSHSegment.PadFieldsTo(11);
                }
                MSHSegment.Field(11).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 15, raw.
        /// </summary>
        public string AcceptAcknowledgmentTypeField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 15)
                {
                    return "";
                }
                return MSHSegment.Field(15).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 15)
                {
                    MSHSegment.PadFieldsTo(15);
                }
                MSHSegment.Field(15).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 15.
        /// </summary>
        public string AcceptAcknowledgmentType
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 15)
                {
                    return "";
                }
                return MSHSegment.Field(15).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 15)
                {
                    MSHSegment.PadFieldsTo(15);
                }
                MSHSegment.Field(15).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// The whole of field 16, raw.
        /// </summary>
        public string ApplicationAcknowledgmentTypeField
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 16)
                {
                    return "";
                }
                return MSHSegment.Field(16).Value;
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 16)
                {
                    MSHSegment.PadFieldsTo(16);
                }
                MSHSegment.Field(16).Value = value;
            }
        }

        /// <summary>
        /// The first component of field 16.
        /// </summary>
        public string ApplicationAcknowledgmentType
        {
            get
            {
                if (!IsLoaded)
                {
                    return "";
                }
                if (MSHSegment.FieldCount < 16)
                {
                    return "";
                }
                return MSHSegment.Field(16).GetComponentValue(1, 1, 1);
            }

            set
            {
                if (!this.IsLoaded)
                {
                    return;
                }
                if (MSHSegment.FieldCount < 16)
                {
                    MSHSegment.PadFieldsTo(16);
                }
                MSHSegment.Field(16).SetComponentValue(value, 1, 1, 1);
            }
        }

        /// <summary>
        /// Not a plain read: it clears LastException, then records 511111 when there is no parent
        /// or 96652 when no segments are loaded. Reading it after a failed load therefore replaces
        /// the load's own error with 96652.
        /// </summary>
        public bool IsLoaded
        {
            get
            {
                this.ClearErrors();
                if ( MyParentObjectType == ParentObjectClassType.enUnknowObjectType)
                {
                    SetException("Invalid calling convention. Unknown ParentObject Type", "HTSQLHL7Message~", 511111);
                    return false;
                }

                bool bOk = Segments.Count > 0;
                if ( !bOk )
                {
                    this.SetException("No HL7 Message is loaded.", "HSQLHL7Message.IsLoaded~", 96652);
                }
                return bOk;
            }
        }

        /// <summary>
        /// Copied from the importer after a successful import pass; reset to 0 by Clear and at the
        /// start of each import.
        /// </summary>
        public int LoadCount { get; internal set; }

        /// <summary>
        /// Only settable internally; Clear resets it to false and both Copy overloads carry it
        /// over.
        /// </summary>
        public bool ExistsInSchema { get; internal set; }

        /// <summary>
        /// The same object as Segments[0] after a load, so changes made through the MSH properties
        /// show in Value. Clear sets it back to null.
        /// </summary>
        public HTSQLHL7Segment MSHSegment { get; internal set; }

        /// <summary>
        /// Goes through IsLoaded, which clears errors, so a successful call leaves LastException
        /// empty.
        /// </summary>
        private bool BuildMSHInfo()
        {
            try
            {
                if (!this.IsLoaded)
                {
                    this.MSHSegment = null;
                    return false;
                }
                this.MSHSegment = Segments[0];
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "BuildMSHInfo()", 330043);
                return false;
            }

        }

        /// <summary>
        /// Returns the normalised text, or "" with an error recorded. The text is trimmed and must
        /// be at least 10 characters long, because positions 4 to 9 are read below. BOM and EOM are
        /// removed wherever they occur, line breaks are converted to the configured segment
        /// delimiter when that is CR or LF, and anything before the first "MSH" is dropped. The
        /// field delimiter and encoding characters are then read from the header into MyEncoder.
        /// </summary>
        private string ScrubMessage(string sMessage)
        {
            try
            {
                if (String.IsNullOrEmpty(sMessage))
                {
                    this.SetException("Empty HL7 Message String.", "N/A", 0);
                    return "";
                }
                // Trimming also removes a trailing segment delimiter when it is whitespace, such
                // as CR or LF, before the split in LoadHL7MessageString.
                string sReturnVal = sMessage.Trim();
                if (sReturnVal.Length < 10)
                {
                    this.SetException("Invalid HL7 Message String (Length)", "LoadHL7MessageString()", 312008);
                    return "";
                }

                // Remove BOM
                if (sReturnVal.IndexOf(MyEncoder.BOM) >= 0)
                {
                    sReturnVal = oVB.Replace(sReturnVal, MyEncoder.BOM, "");
                }
                // Remove EOM
                if (sReturnVal.IndexOf(MyEncoder.EOM) >= 0)
                {
                    sReturnVal = oVB.Replace(sReturnVal, MyEncoder.EOM, "");
                }

                // Fix Segment Delimiters
                if ( MyEncoder.SegmentDelimiter == oVB.VBCr)
                {
                    // CRLF is replaced before lone LF, so "A\r\nB\nC" becomes "A\rB\rC" rather
                    // than picking up an extra empty segment.
                    if ( sReturnVal.Contains( oVB.VBCrLf))
                    {
                        sReturnVal = oVB.Replace(sReturnVal, oVB.VBCrLf, oVB.VBCr);
                    }
                    if ( sReturnVal.Contains(oVB.VBLf))
                    {
                        sReturnVal = oVB.Replace(sReturnVal, oVB.VBLf, oVB.VBCr);
                    }
                }
                if (MyEncoder.SegmentDelimiter == oVB.VBLf)
                {
                    // The same ordering for LF: replacing lone CR first would turn each CRLF into
                    // two LFs and create an empty part between them.
                    if (sReturnVal.Contains(oVB.VBCrLf))
                    {
                        sReturnVal = oVB.Replace(sReturnVal, oVB.VBCrLf, oVB.VBLf);
                    }
                    if (sReturnVal.Contains(oVB.VBCr))
                    {
                        sReturnVal = oVB.Replace(sReturnVal, oVB.VBCr, oVB.VBLf);
                    }
                }


                // InStr gives a 1-based position, so 0 or less means no MSH was found, and 1 means
                // the text already starts with it.
                int ix = this.oVB.InStr(sReturnVal, "MSH", true);
                if (ix <= 0)
                {
                    this.SetException("Invalid HL7 Message String (No MSH Segment Detected)", "LoadHL7MessageString()", 89108);
                    return "";
                }
                if (ix > 1)
                {
                    // Drops leading text before MSH: with "xxMSH|…" the position is 3, and the
                    // text from position 3 on is kept.
                    sReturnVal = this.oVB.Mid(sReturnVal, ix);
                }
                // Checked again because the cut can leave the text shorter than 10 characters.
                if (sReturnVal.Length < 10)
                {
                    this.SetException("Invalid HL7 Message String (Length)", "LoadHL7MessageString()", 312008);
                    return "";
                }
                // For "MSH|^~\&|LAB…", position 4 gives "|", positions 5 to 8 give "^~\&", and
                // position 9 gives "|".
                string sFD = this.oVB.Mid(sReturnVal, 4, 1);
                string sEnc = this.oVB.Mid(sReturnVal, 5, 4);
                string sFD2 = this.oVB.Mid(sReturnVal, 9, 1);

                // The encoder now takes its field delimiter from the message itself, and
                // LoadHL7MessageString checks every segment against that delimiter.
                MyEncoder.FieldDelimiter = sFD;
                if (!MyEncoder.SetEncodingCharacters(sEnc))
                {
                    this.SetException("Invalid Encoding Characters in the message!", "LoadHL7MessageString()", 52443);
                    return "";
                }
                // FieldDelimiter was just set to the character at position 4, so this requires
                // positions 4 and 9 to hold the same character.
                if (MyEncoder.FieldDelimiter != sFD2)
                {
                    this.SetException("Invalid Encoding Characters in the message! 2nd FieldDelimiter not detected!", "LoadHL7MessageString()", 52082);
                    return "";
                }
                return sReturnVal;
            }
            catch (Exception ex)
            {
                this.SetException(ex.Message, "ScrubHL7Message()", 420017);
                return "";
            }
        }

        /// <summary>
        /// Empties the message data, the loaded count, the timing metrics and the errors. The
        /// parent, key, both encoders, the importer and the trainer all stay, so the object can
        /// load another message at once.
        /// </summary>
        public void Clear()
        {
            if (MSHSegment != null)
            {
                MSHSegment.Clear();
                MSHSegment = null;
            }
            Segments.Clear();
            this.MessageID = "";
            this.HL7RawValue = "";
            LoadCount = 0;
            this.ExistsInSchema = false;
            ResetMetrics();
            this.ClearErrors();
        }

        /// <summary>
        /// Both timestamps go back to the undefined-date value, and a previous cancellation is
        /// forgotten.
        /// </summary>
        private void ResetMetrics()
        {
            OperationEnded = SQLAPIGlobals.UndefinedDateValue;
            OperationStarted = OperationEnded;
            OperationCancelled = false;
        }

        /// <summary>
        /// Builds a message bound to the same key with PreferredEncoder, then parses this message's
        /// rebuilt text, so the copy gets segment objects of its own. The metrics are copied after
        /// loading because the load's Clear resets them. The copy's parent type is the key,
        /// whatever this message's parent was. The IsLoaded check also clears this message's
        /// errors.
        /// </summary>
        public HTSQLHL7Message Copy()
        {
            if (!this.IsRunnable)
            {
                return null;
            }
            HTSQLHL7Message oNew = new HTSQLHL7Message(this.myKey, this.PreferredEncoder);
            if (this.IsLoaded)
            {
                oNew.LoadHL7MessageString(this.Value);
            }
            oNew.OperationEnded = this.OperationEnded;
            oNew.OperationStarted = this.OperationStarted;
            oNew.MessageID = this.MessageID;
            oNew.LoadCount = this.LoadCount;
            oNew.ExistsInSchema = this.ExistsInSchema;
            return oNew;
        }

        /// <summary>
        /// Binds the copy to the given parent and uses the working MyEncoder as its preferred
        /// encoder; when this message was never loaded, MyEncoder is null and the new parent's key
        /// supplies an encoder. The load runs even when nothing is loaded: Value is then "", so the
        /// copy stays empty with an "Empty HL7 Message String." error.
        /// </summary>
        internal HTSQLHL7Message Copy(object oParent)
        {
            if ( !this.IsRunnable)
            {
                return null;
            }
            HTSQLHL7Message oNew = new HTSQLHL7Message(oParent, this.MyEncoder);
            oNew.LoadHL7MessageString(this.Value);
            oNew.OperationEnded = this.OperationEnded;
            oNew.OperationStarted = this.OperationStarted;
            oNew.MessageID = this.MessageID;
            oNew.LoadCount = this.LoadCount;
            oNew.ExistsInSchema = this.ExistsInSchema;
            return oNew;
        }

        /// <summary>
        /// Rebuilds the text from the segments: an optional BOM, the segments joined by the segment
        /// delimiter, an optional trailing delimiter and an optional EOM. For segments "MSH|…" and
        /// "PID|1" with CR delimiters and the trailing delimiter enabled, the result is
        /// "MSH|…\rPID|1\r". MyEncoder is read without a null check, so segments must have come
        /// from a load that set it.
        /// </summary>
        public string Value
        {
            get
            {
                if (this.Segments.Count == 0)
                {
                    return "";
                }

                myRB.Clear();

                if (MyEncoder.IncludeBOMEOM)
                {
                    myRB.Append(MyEncoder.BOM);
                }

                // Include MSH + segment
                for (int ix = 0; ix < this.Segments.Count; ix++)
                {
                    HTSQLHL7Segment oSeg = Segments[ix];
                    if (ix == 0)
                    {
                        myRB.Append(oSeg.Value);
                    } else
                    {
                        myRB.Append(MyEncoder.SegmentDelimiter + oSeg.Value);
                    }
                }

                if (MyEncoder.EndLastSegmentWithSegmentDelimiter)
                {
                    myRB.Append(MyEncoder.SegmentDelimiter);
                }

                if (MyEncoder.IncludeBOMEOM)
                {
                    myRB.Append(MyEncoder.EOM);
                }

                return myRB.ToString();
            }

        }
        #endregion
    }
}
