/*
 * Defines APIException, a mutable error record of message, method and number that classes hold as
 * LastException and overwrite on failure, along with event-argument classes that each carry one
 * such record. An error counts as present only while the message is non-empty, so a record holding
 * only a number and method, as SetNoException leaves it, reads as no error. The import and
 * training event arguments add batch progress fields, and the import one adds RefreshAndRetry and
 * RetrainAndRetry flags that handlers can set.
 */
using System;
using System.Xml;

namespace SchemaEngineAPI
{
    public class APIException
    {
        public String ExceptionMessage { get; internal set; } = "";
        public String ExceptionMethod { get; internal set; } = "";
        public int ExceptionNumber { get; private set; }
        /// <summary>
        /// With number 33102, method "Refresh()" and message "Invalid API Key Value" this gives
        /// "EXCEPTION #33102 - Method [Refresh()] Message [Invalid API Key Value]"; with no message
        /// it gives "".
        /// </summary>
        public string ExtendedErrorMessage
        {
            get
            {
                if (!HasException()) return "";

                return $"EXCEPTION #{ExceptionNumber.ToString()} - Method [{this.ExceptionMethod}] Message [{this.ExceptionMessage}]";
            }
        }

        public APIException() { }
        public APIException(String exceptionMessage, String exceptionMethod, int exceptionNumber)
        {
            ExceptionMessage = exceptionMessage;
            ExceptionMethod = exceptionMethod;
            ExceptionNumber = exceptionNumber;
        }
        internal APIException(int exceptionNumber, String exceptionMethod)
        {
            ExceptionNumber = exceptionNumber;
            ExceptionMethod = exceptionMethod;
        }

        /// <summary>
        /// Builds an EXCEPTION element whose MESSAGE, METHOD and NUMBER attributes are set through
        /// XmlElement, so special characters are escaped when the element is serialized.
        /// </summary>
        public string XMLValue()
        {
            /// Returns XML value
            APIXml iResult = new APIXml("<EXCEPTION></EXCEPTION>");

            XmlElement iRoot = iResult.GetRootElement();

            iResult.SetAttribute(iRoot, "MESSAGE", ExceptionMessage);
            iResult.SetAttribute(iRoot, "METHOD", ExceptionMethod);
            iResult.SetAttribute(iRoot, "NUMBER", ExceptionNumber.ToString());

            return iResult.Value;
        }

        /// <summary>
        /// Returns a separate record, so later overwrites of a LastException do not change the
        /// copy.
        /// </summary>
        public APIException Copy()
        {
            return new APIException(this.ExceptionMessage,this.ExceptionMethod,this.ExceptionNumber);
        }

        public void Clear() { this.ExceptionMessage = ""; this.ExceptionMethod = "";this.ExceptionNumber = 0; }

        public void SetException(APIException exception)
        { this.ExceptionMessage = exception.ExceptionMessage; this.ExceptionMethod = exception.ExceptionMethod; this.ExceptionNumber = exception.ExceptionNumber; }

        /// <summary>
        /// The one- and two-argument overloads leave the number, and the one-argument overload also
        /// the method, at whatever values an earlier call left.
        /// </summary>
        public void SetException(String exceptionMessage)
        { this.ExceptionMessage = exceptionMessage; }

        /// <summary>
        /// Records a number and method with an empty message, so HasException stays false.
        /// </summary>
        internal void SetNoException(int exceptionNumber, String exceptionMethod)
        { this.ExceptionMessage = ""; this.ExceptionMethod = exceptionMethod;this.ExceptionNumber = exceptionNumber; }

        public void SetException(String exceptionMessage, String exceptionMethod)
        { this.ExceptionMessage = exceptionMessage; this.ExceptionMethod = exceptionMethod; }

        public void SetException(String exceptionMessage, String exceptionMethod, int exceptionNumber)
        { this.ExceptionMessage = exceptionMessage; this.ExceptionMethod = exceptionMethod; this.ExceptionNumber = exceptionNumber; }


        /// <summary>
        /// Only the message decides; a record with a non-zero number but an empty message reports
        /// no error.
        /// </summary>
        public bool HasException()
        {
            if (this.ExceptionMessage.Length > 0) return true;
            
            return false;
        }


    }

    public class APIExceptionEventArg : EventArgs
    {
        public void ClearErrors() { this.LastException.Clear(); }
        public Boolean IsError { get { return (this.LastException.HasException()); } private set { } }
        /// <summary>
        /// Unused within this class's shown members; the public members and constructors write
        /// LastException directly.
        /// </summary>
        private void SetException(String sErrMsg, String sMethod = "N/A", int iErrorNumber = 0) { this.LastException.SetException(sErrMsg, sMethod, iErrorNumber); }
        public String LastError { get { return (this.LastException.ExceptionMessage); } }
        public APIException LastException { get; private set; } = new APIException();

        public APIExceptionEventArg() { }
        /// <summary>
        /// Built through SetNoException, so an argument created this way reports IsError as false.
        /// </summary>
        internal APIExceptionEventArg(int exceptionNumber, String exceptionMethod) { this.LastException.SetNoException(exceptionNumber, exceptionMethod); }
        internal APIExceptionEventArg(String exceptionMessage) { this.LastException.SetException(exceptionMessage); }
        internal APIExceptionEventArg(String exceptionMessage, String exceptionMethod) { this.LastException.SetException(exceptionMessage, exceptionMethod); }
        internal APIExceptionEventArg(String exceptionMessage, String exceptionMethod, int exceptionNumber) { this.LastException.SetException(exceptionMessage, exceptionMethod, exceptionNumber); }

        /// <summary>
        /// Setting a message makes IsError true for this argument; a null or empty reason is
        /// replaced by "Cancelled".
        /// </summary>
        public void Cancel(String ReasonWhy = "Cancelled")
        {
            string sReason = ReasonWhy;

            if (String.IsNullOrEmpty(ReasonWhy)) sReason = "Cancelled";

            this.LastException.ExceptionMessage = sReason;
        }
    }

    public class HTImportEventArg : APIExceptionEventArg
    {
        public String AdditionalInformation { get; internal set; } = "";

        public HTImportEventArg() { }
        /// <summary>
        /// The batch position, batch count and extra text are set only through this internal
        /// constructor or by members of this library.
        /// </summary>
        internal HTImportEventArg(int bNum, int bCount, string addl)
        {
            this.BatchIndex = bNum;
            this.BatchCount = bCount;
            this.AdditionalInformation = addl;
        }
        public int BatchIndex { get; internal set; }
        public int BatchCount { get; internal set; }
        /// <summary>
        /// Public setters let an event handler set these flags on the argument it receives.
        /// </summary>
        public Boolean RefreshAndRetry { get; set; }
        public Boolean RetrainAndRetry { get; set; }
    }

    public class HTTrainingEventArg : APIExceptionEventArg
    {
        public String AdditionalInfo { get; internal set; } = "";

        public HTTrainingEventArg() { }
        /// <summary>
        /// Same pattern as the import argument, with a pass number added.
        /// </summary>
        internal HTTrainingEventArg(int mNumber, int mCount, int pNumber, string addl)
        {
            this.BatchIndex = mNumber;
            this.BatchCount = mCount;
            this.PassNumber = pNumber;
            this.AdditionalInfo = addl;
        }
        public int BatchIndex { get; internal set; }
        public int BatchCount { get; internal set; }
        public int PassNumber { get; internal set; }
    }
}
