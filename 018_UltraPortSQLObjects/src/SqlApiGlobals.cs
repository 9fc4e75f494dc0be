/*
 * Holds process-wide constants and helpers: character sets, date formats, an undefined-date value
 * and a block of exception numbers, of which IsFatalException treats 9003873 through 9003877 as
 * fatal. MessageControlID builds time-stamped IDs from a lock-guarded counter. UsefulStrings is a
 * second, assembly-internal holder of similar constants plus an initialization marker.
 */
using System;
using System.Data.SqlClient;

namespace UltraPortSQLObjects
{
    public static class SQLAPIGlobals
    {

        public static string Alphabet
        {
            get
            {
                return "abcdefghijklmnopqrstuvwxyz";
            }
        }

        public static string Numerals
        {
            get
            {
                return "0123456789";
            }
        }

        public static DateTime UndefinedDateValue
        {
            get
            {
                return DateTime.MinValue;
            }
        }

        public static string UniversalDateFormat
        {
            get
            {
                return "yyyy-MM-dd HH:mm:ss.fff";
            }
        }

        public static int SomeFatalExceptionNumber
        {
            get
            {
                return 9003873;
            }
        }

        public static int MissingTableFatalExceptionNumber
        {
            get
            {
                return 9003874;
            }
        }
        public static int MissingFieldFatalExceptionNumber
        {
            get
            {
                return 9003875;
            }
        }

        public static int MissingColumnFatalExceptionNumber
        {
            get
            {
                return 9003876;
            }
        }

        public static int DataTruncationFatalExceptionNumber
        {
            get
            {
                return 9003877;
            }
        }

        public static int MessageNotFoundExceptionNumber
        {
            get
            {
                return 9001668;
            }
        }

       

        /// <summary>
        /// An inclusive range check between the first and last fatal numbers: 9003875 is fatal,
        /// while MessageNotFoundExceptionNumber, 9001668, is not. A new fatal number must fall
        /// inside this range, or the bounds must move.
        /// </summary>
        public static bool IsFatalException(int exNumber)
        {
           if(exNumber >= SQLAPIGlobals.SomeFatalExceptionNumber)
           {
               if(exNumber <= SQLAPIGlobals.DataTruncationFatalExceptionNumber)
               {
                    return true;
               }
           }
           return false;
        }

        /// <summary>
        /// Applies the same range test to the number held by an exception holder.
        /// </summary>
        public static bool HasFatalException(HTException oException)
        {
            return IsFatalException(oException.ExceptionNumber);
        }


        // Message Control ID
        private static int MCValue = 0;
        /// <summary>
        /// Guards MCValue so that concurrent callers each get a distinct counter value.
        /// </summary>
        private static object mcLock = new object();
        /// <summary>
        /// Builds a 19-character ID: local time as yyMMddHHmmssfff (15 digits) plus the counter
        /// padded to 4 digits, so the seventh call ends in 0007. The counter runs from 1 to 9999
        /// and then wraps to 1, so two calls in the same millisecond still differ unless 9999 calls
        /// pass between them.
        /// </summary>
        public static string MessageControlID()
        {
            lock (mcLock)
            {
                
                MCValue++;
                if (MCValue > 9999)
                {
                    MCValue = 1;
                }
                DateTime oDT = DateTime.Now;  
                return oDT.ToString(@"yyMMddHHmmssfff") + MCValue.ToString().PadLeft(4, "0"[0]);     
            }
        }

    }

    internal static class UsefulStrings
    {
        private static string initializedMarker;

        /// <summary>
        /// IsInitialized becomes true only after MarkInitialized stores a non-empty value.
        /// </summary>
        public static bool IsInitialized
        {
            get
            {
                if (string.IsNullOrEmpty(UsefulStrings.initializedMarker) == true)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Stores a fixed non-empty marker; calling it again changes nothing.
        /// </summary>
        internal static void MarkInitialized()
        {
            UsefulStrings.initializedMarker = "A";
        }

        public static string DTFormatMilliseconds
        {
            get
            {
                // A 12-hour clock with an AM/PM designator, unlike DTFormatUniversal below, which
                // uses 24 hours and matches SQLAPIGlobals.UniversalDateFormat.
                return @"hh:mm:ss.fff tt";
            }
        }

        public static string DTFormatUniversal = "yyyy-MM-dd HH:mm:ss.fff";

        public static string Alphabet = "abcdefghijklmnopqrstuvwxyz";
        public static string Numerals = "0123456789";

        /// <summary>
        /// These fields start null; nothing in this class assigns them.
        /// </summary>
        public static string folderSeparator;
        public static string vbCrLf;
        public static string vbCr;
        public static string vbLf;
        public static string ApplicationPath;

        public static int TruncatedColumnPaddingSize = 5;

        public static DateTime UndefinedDate()
        {
            return DateTime.MinValue;
        }
    }
}
