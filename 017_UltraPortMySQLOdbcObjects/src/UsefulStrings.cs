/*
 * Holds internal string constants and process-wide settings: date formats, character sets,
 * line-break and path fields, and a flag recording whether setup has run.
 */
namespace UltraPortMySQLOdbcObjects
{
    internal static class UsefulStrings
    {
        /// <summary>
        /// A 12-hour clock with AM/PM designator and milliseconds, unlike the 24-hour
        /// DTFormatUniversal below.
        /// </summary>
        public static string DTFormatMilliseconds
        {
            get{return "hh:mm:ss.fff tt";}
        }

        public static string DTFormatUniversal = "yyyy-MM-dd HH:mm:ss.fff";

        public static System.DateTime UndefinedDate()
        {
            return System.DateTime.MinValue;
        }

		public static string Alphabet = "abcdefghijklmnopqrstuvwxyz";
		public static string Numerals = "0123456789";

         /// <summary>
         /// Set only by MarkInitialized, so IsInitialized is false until MarkInitialized has run.
         /// </summary>
         private static string initializedMarker;

        /// <summary>
        /// These fields have no initializer, so they read null until assigned.
        /// </summary>
        public static string folderSeparator;
        public static string vbCrLf;
        public static string vbCr;
        public static string vbLf;

        public static bool IsInitialized
        {
            get{ if(string.IsNullOrEmpty(initializedMarker))return false;return true;}
        }

        internal static void MarkInitialized()
        {
            initializedMarker = "A";
        }

        public static string ApplicationPath;

        public static int TruncatedColumnPaddingSize = 5;
    }
}
