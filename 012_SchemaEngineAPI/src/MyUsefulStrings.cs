namespace SchemaEngineAPI
{
    using System;

    /// <summary>
    /// Static class to hold application-level fields that can also be accessed directly for ease of use in the code.
    /// </summary>
    internal static class MyUsefulStrings
    {
        private static string initializedMarker;

        public static string DTFormatUniversal = "yyyy-MM-dd HH:mm:ss.fff";

        /// <summary>
        /// Date Format Constant for ODBC Standard - Text Form
        /// </summary>
        public static string DTFormatMilliseconds
        {
            get
            {
                return "hh:mm:ss.fff tt";
            }
        }
        public static string Alphabet = "abcdefghijklmnopqrstuvwxyz";

        public static string Numerals = "0123456789";

        /// <summary>
        /// Folder separator appropriate for supported operating systems - "/" or "\"
        /// </summary>
        public static string folderSeparator;

        /// <summary>
        /// VBS Constant representing a carriage return and line feed 
        /// </summary>
        public static string vbCrLf;

        /// <summary>
        /// VBS Constant representing a carriage return 
        /// </summary>
        public static string vbCr;

        /// <summary>
        /// VBS Constant representing a line feed 
        /// </summary>
        public static string vbLf;

        /// <summary>
        /// Path to the folder containing this dll, ending with the folder separator
        /// </summary>
        public static string ApplicationPath;

        /// <summary>
        /// How wide to make truncated text column headers
        /// </summary>
        public static int TruncatedColumnPaddingSize = 5;

        /// <summary>
        /// A convenience way to get only the value of the undefined datetime from VBSFunctions
        /// </summary>
        /// <returns></returns>
        public static DateTime UndefinedDate()
        {
            return DateTime.MinValue;
        }
        /// <summary>
        /// Checks if static class initialized. For internal use only.
        /// </summary>
        public static bool IsInitialized
        {
            get
            {
                if (string.IsNullOrEmpty(initializedMarker))
                    return false;
                return true;
            }
        }
        internal static void MarkInitialized()
        {
            initializedMarker = "A";
        }
    }
}
