/*
 * Wraps a file handler that scans a file into a map of message positions. The analyzer exposes
 * message counts and timing, and lets callers fetch messages by 1-based index. AnalyzeFile resets
 * state, passes MaxLoad to the handler and opens the file. It also stamps start and end times and
 * copies the handler's error into LastException on failure. GetRawHL7 returns the stored text,
 * while GetHL7Message parses it into a message object through the key, using the analyzer's
 * encoder.
 */
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Data.SqlClient;

namespace UltraPortMySQLOdbcObjects
{
    public class HL7FileAnalyzer
    {
        internal SQLSchemaAPIKey MyKey;
        internal HL7MessageEncoder MyEncoder;
        internal FAFileHandler MyHandler;
        public void ClearErrors()
        {
            LastException.Clear();
        }
        public bool IsError { get { return LastException.HasException(); } private set { } }
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError
        {
            get { return LastException.ExceptionMessage; }
        }
        #region PublicProperties
        public HTException LastException { get; private set; } = new HTException();

        public EHFA_ErrorType FAError { get { return MyHandler.FAError; } }
        public List<FAMapMetric> MessageMap { get { return MyHandler.MessageMap; } }
        public int MaxLoad { get; set; }
        public int MessageCount { get { return MyHandler.MessageMap.Count; } }
        public int BufferedMessageCount { get { return MyHandler.MessageBuffer.Count; } }
        public bool FileIsOpen { get { return MyHandler.IsOpen; } }
        public DateTime OperationStarted { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        public DateTime OperationEnded { get; internal set; } = SQLAPIGlobals.UndefinedDateValue;
        public string FileName { get; internal set; } = "";
        #endregion
        #region Constructors

        /// <summary>
        /// The handler gets the encoder's Copy(), while the analyzer keeps the reference passed in
        /// and uses it in GetHL7Message.
        /// </summary>
        internal HL7FileAnalyzer(SQLSchemaAPIKey oKey, HL7MessageEncoder preferredEncoder)
        {
            MyKey = oKey;
            MyEncoder = preferredEncoder;
            MyHandler = new FAFileHandler(MyKey, MyEncoder.Copy());
        }
        #endregion
        #region PublicMethods
        /// <summary>
        /// Valid indexes run from 1 to MessageCount. With five messages, 0 and 6 are rejected with
        /// 331033 and return "".
        /// </summary>
        public string GetRawHL7(int index)
        {
            if (index > MessageCount || index < 1)
            {
                SetException("No message at index #" + index.ToString(), "GetRawHL7()", 331033);
                return "";
            }
            try
            {
                return MyHandler.GetMsgString(index);
            }
            catch (Exception e) { SetException(e.Message, "GetRawHL7();", 433201); return ""; }
        }
        /// <summary>
        /// Errors from the key are checked before errors on the returned message; either one yields
        /// null with that error copied.
        /// </summary>
        public HTSQLHL7Message GetHL7Message(int index)
        {
            if (index > MessageCount || index < 1)
            {
                SetException("No message at index #" + index.ToString(), "GetRawHL7()", 331033);
                return null;
            }
            try
            {
                string sx = MyHandler.GetMsgString(index);
                HTSQLHL7Message retVal = MyKey.NewHL7Message(sx, MyEncoder);
                if (MyKey.IsError)
                {
                    LastException.SetException(MyKey.LastException);
                    return null;
                }
                if (retVal.IsError)
                {
                    LastException.SetException(retVal.LastException);
                    return null;
                }
                return retVal;
            }
            catch (Exception e) { SetException(e.Message, "GetRawHL7();", 433201); return null; }
        }
        /// <summary>
        /// MaxLoad is read here, so it must be set before the call to take effect. OperationEnded
        /// is stamped whether or not opening succeeds.
        /// </summary>
        public bool AnalyzeFile(string fileName)
        {
            ClearErrors();
            Clear();
            OperationStarted = DateTime.Now;
            FileName = fileName;
            MyHandler.MaxLoad = MaxLoad;
            bool retVal = MyHandler.OpenTheFile(fileName);
            if (!retVal)
            {
                LastException.SetException(MyHandler.LastException);
            }
            OperationEnded = DateTime.Now;
            return retVal;
        }
        /// <summary>
        /// Resets the handler and times, but not LastException.
        /// </summary>
        public void Clear()
        {
            MyHandler.Clear();
            FileName = "";
            OperationStarted = SQLAPIGlobals.UndefinedDateValue;
            OperationEnded = SQLAPIGlobals.UndefinedDateValue;
        }
        #endregion
    }
    public class FAMapMetric {
        public long StartingPosition { get; internal set; }
        public long EndingPosition { get; internal set; }
        public bool Buffered { get; internal set; }
        /// <summary>
        /// The difference of the two positions; for example, 100 and 350 give 250.
        /// </summary>
        public long ItemSize { get { return EndingPosition - StartingPosition; } }
        public FAMapMetric()
        {
        }
    }
}
