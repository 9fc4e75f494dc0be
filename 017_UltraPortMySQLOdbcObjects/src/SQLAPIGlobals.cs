/*
 * Holds shared constants for the API: character sets, a sentinel date, a timestamp format, and a
 * block of exception numbers with a helper that tests whether a number is fatal. It also hands out
 * message control IDs from a locked counter that every caller shares.
 */
namespace UltraPortMySQLOdbcObjects
{
    public static class SQLAPIGlobals
    {
		public static string Alphabet
        {
            get{return "abcdefghijklmnopqrstuvwxyz";}
        }

		public static string Numerals
        {
            get{return "0123456789";}
        }
 
        public static System.DateTime UndefinedDateValue
        {
            get { return System.DateTime.MinValue; }
        }

        public static string UniversalDateFormat
        {
            get { return "yyyy-MM-dd HH:mm:ss.fff"; }
        }

        public static int SomeFatalExceptionNumber
        {
            get {return 9003873;}
        }

        public static int MissingTableFatalExceptionNumber
        {
            get { return 9003874; }
        }

        public static int MissingFieldFatalExceptionNumber
        {
            get { return 9003875; }
        }

        public static int MissingColumnFatalExceptionNumber
        {
            get { return 9003876; }
        }

        public static int DataTruncationFatalExceptionNumber
        {
            get {return 9003877;}
        } 
        public static int MessageNotFoundExceptionNumber
        {
            get {return 9001668;}
        }

        /// <summary>
        /// Inclusive range test from SomeFatalExceptionNumber to
        /// DataTruncationFatalExceptionNumber, so all five fatal numbers pass, while
        /// MessageNotFoundExceptionNumber, which lies below the range, does not.
        /// </summary>
        public static bool IsFatalException(int exNumber)
        {
            if(exNumber >= SomeFatalExceptionNumber && exNumber <=  DataTruncationFatalExceptionNumber)
            {
                return true;
            }
            return false;
        }

        public static bool HasFatalException(HTException oException)
        {
            return IsFatalException(oException.ExceptionNumber);
        }


        private static int MCValue = 0;

        private static object mcLock = new object();

        /// <summary>
        /// Returns a 15-digit yyMMddHHmmssfff timestamp plus a four-digit counter that runs 1 to
        /// 9999 and then wraps to 1. The lock stops two callers in the same millisecond from
        /// getting the same counter value.
        /// </summary>
        public static string MessageControlID()
        {
            lock(mcLock)
            {
                MCValue++;
                if(MCValue > 9999)
                {
                    MCValue = 1;
                }
                System.DateTime now = System.DateTime.Now;
                return now.ToString("yyMMddHHmmssfff")+ MCValue.ToString().PadLeft(4,'0');
            }
        }

    }
}
