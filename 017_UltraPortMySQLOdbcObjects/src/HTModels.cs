/*
 * HTException is a plain error record of message, method and number. The analyzer and the event
 * arguments each hold one as their single error slot. Whether an error is present depends only on
 * the message being non-empty, so a number and method can be stored without counting as an error.
 * HTExceptionEventArg gives event handlers such a record to cancel through, and HTImportEventArg
 * adds the batch position and the retry requests the analyzer reads back after the event.
 */
#region Using Directives

using System;

#endregion

namespace UltraPortMySQLOdbcObjects
{
    public class HTException
    {
        public int ExceptionNumber
        {
            get; private set;
        }
        /// <summary>
        /// Returns "" when there is no message. Otherwise, with number 12, method "Load()" and
        /// message "Bad", it returns "EXCEPTION #12 - Method [Load()] Message [Bad]".
        /// </summary>
        public string ExtendedErrorMessage
        {
            get
            {
                if (!HasException())
                {
                    return "";
                }
                return "EXCEPTION #" + ExceptionNumber + " - Method [" + ExceptionMethod + "] Message [" + ExceptionMessage + "]";
            }
        }
        public string ExceptionMessage { get; internal set; } = "";
        public string ExceptionMethod { get; internal set; } = "";
        public HTException()
        {
        }

        public HTException(string exceptionMessage, string exceptionMethod, int exceptionNumber)
        {
            ExceptionMessage = exceptionMessage;
            ExceptionMethod = exceptionMethod;
            ExceptionNumber = exceptionNumber;
        }
        /// <summary>
        /// Sets the number and method but leaves the message empty, so HasException() stays false.
        /// </summary>
        internal HTException(int exceptionNumber, string exceptionMethod)
        {
            ExceptionNumber = exceptionNumber;
            ExceptionMethod = exceptionMethod;
        }
        /// <summary>
        /// Writes the three fields as MESSAGE, METHOD and NUMBER attributes on an EXCEPTION root
        /// element and returns the XML text.
        /// </summary>
        public string XMLValue()
        {
            HTXml oDoc = new HTXml("<EXCEPTION></EXCEPTION>");
            var e = oDoc.GetRootElement();
            oDoc.SetAttribute(e, "MESSAGE", ExceptionMessage);
            oDoc.SetAttribute(e, "METHOD", ExceptionMethod);
            oDoc.SetAttribute(e, "NUMBER", ExceptionNumber.ToString());
            return oDoc.Value;
        }
        public HTException Copy()
        {
            return new HTException(ExceptionMessage, ExceptionMethod, ExceptionNumber);
        }
        public void Clear()
        {
            ExceptionMessage = "";
            ExceptionMethod = "";
            ExceptionNumber = 0;
        }
        /// <summary>
        /// Copies all three fields, so an empty source message clears the error state as well.
        /// </summary>
        public void SetException(HTException exception)
        {
            ExceptionMessage = exception.ExceptionMessage;
            ExceptionMethod = exception.ExceptionMethod;
            ExceptionNumber = exception.ExceptionNumber;
        }
        /// <summary>
        /// Changes only the message. The method and number from earlier calls are kept.
        /// </summary>
        public void SetException(string exceptionMessage)
        {
            ExceptionMessage = exceptionMessage;
        }
        /// <summary>
        /// Used before an event is fired so that any message a handler adds afterwards is the only
        /// thing that makes HasException() true.
        /// </summary>
        internal void SetNoException(int exceptionNumber, string exceptionMethod)
        {
            ExceptionNumber = exceptionNumber;
            ExceptionMethod = exceptionMethod;
            ExceptionMessage = "";
        }
        /// <summary>
        /// The number from the previous error is kept.
        /// </summary>
        public void SetException(string exceptionMessage, string exceptionMethod)
        {
            ExceptionMessage = exceptionMessage;
            ExceptionMethod = exceptionMethod;
        }
        public void SetException(string exceptionMessage, string exceptionMethod, int exceptionNumber)
        {
            ExceptionMessage = exceptionMessage;
            ExceptionMethod = exceptionMethod;
            ExceptionNumber = exceptionNumber;
        }
        /// <summary>
        /// Looks only at the message, so a number or method left over after SetNoException does not
        /// count as an error.
        /// </summary>
        public bool HasException()
        {
            if (ExceptionMessage.Length > 0)
            {
                return true;
            }
            return false;
        }
    }
    public class HTExceptionEventArg : EventArgs
    {

        public void ClearErrors() { LastException.Clear(); }
        public bool IsError { get { return LastException.HasException(); } private set { } }
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0) { LastException.SetException(sErrMsg, sMethod, iErrorNumber); }
        public string LastError { get { return LastException.ExceptionMessage; } }
        public HTException LastException { get; private set; } = new HTException();
        public HTExceptionEventArg() { }
        internal HTExceptionEventArg(int exceptionNumber, string exceptionMethod)
        {
            LastException.SetNoException(exceptionNumber, exceptionMethod);
        }
        internal HTExceptionEventArg(string exceptionMessage)
        {
            LastException.SetException(exceptionMessage);
        }
        internal HTExceptionEventArg(string exceptionMessage, string exceptionMethod)
        {
            LastException.SetException(exceptionMessage, exceptionMethod);
        }
        internal HTExceptionEventArg(string exceptionMessage, string exceptionMethod, int exceptionNumber)
        {
            LastException.SetException(exceptionMessage, exceptionMethod, exceptionNumber);
        }
        /// <summary>
        /// A handler cancels by calling this. The message becomes the reason, or "Cancelled" when
        /// the reason is null or empty, which makes IsError true. The firing code then copies the
        /// error into the analyzer, and the method and number already set on the argument are kept.
        /// </summary>
        public void Cancel(string ReasonWhy = "Cancelled")
        {
            var oFR = ReasonWhy;
            if (string.IsNullOrEmpty(ReasonWhy)) { oFR = "Cancelled"; }
            this.LastException.ExceptionMessage = oFR;
        }
    }
    public class HTImportEventArg : HTExceptionEventArg
    {
        public string AdditionalInformation { get; internal set; } = "";
        public HTImportEventArg() { }
        internal HTImportEventArg(int bNum, int bCount, string addl)
        {
            BatchIndex = bNum; BatchCount = bCount; AdditionalInformation = addl;
        }
        public int BatchIndex { get; internal set; }
        public int BatchCount { get; internal set; }
        /// <summary>
        /// Read by the analyzer only after a fatal import failure. If both flags are set, a refresh
        /// is done instead of a retrain.
        /// </summary>
        public bool RefreshAndRetry
        {
            get; set;
        }
        public bool RetrainAndRetry
        {
            get; set;
        }
    }
}
