using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace UltraPortMySQLOdbcObjects {
    /// <summary>
    /// File, path and value helpers that report failures through LastException, or through their
    /// return value, instead of throwing.
    /// </summary>
    public class HTUtilities {
        public void ClearErrors() {
            //Clears Last Error Message And Sets Value To "No Error"
            LastException.Clear();
        }

        public bool IsError {
            get {
                return LastException.HasException();
            }
            private set { }
        }

        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0) {
            //Ensures The Value Of LastError IS Set
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }

        public string LastError {
            get {
                return LastException.ExceptionMessage;
            }
        }
        public HTException LastException { get; private set; } = new HTException();

        private readonly VBFunctions oVB = new VBFunctions();
        public HTUtilities() {
            //!*******************************************************************
            //!  HTSQLUtilities
            //!  Function: Constructor
            //!
            //!  Inputs:   None
            //!  Returns:  None
            //!
            //!  Revisions:  Date Time (Initials) Descr 1
            //!               [2022-07-18 12h27m59s]
            //!     Added:  Initial Code
            //!******************************************************************-
            oVB = new VBFunctions();
        }

        internal HTUtilities(VBFunctions ovb) {
            //!*******************************************************************
            //!  HTSQLUtilities
            //!  Function: Constructor
            //!
            //!  Inputs:   VBFunctions
            //!  Returns:  None
            //!
            //!  Revisions:  Date Time (Initials) Descr 1
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code
            //!******************************************************************-
            oVB = ovb;
        }

        /// <summary>
        /// Every overload ends in the string version, so they share its path rule and its
        /// false-on-failure behaviour.
        /// </summary>
        public bool ScramFile(string fileName, HTProcessLog fileValue) => ScramFile(fileName, fileValue.ToString());

        public bool ScramFile(string fileName, StringBuilder fileValue) => ScramFile(fileName, fileValue.ToString());

        /// <summary>
        /// AppendLine adds a line break after every entry, including the last, so the file always
        /// ends with a newline unless the list is empty.
        /// </summary>
        public bool ScramFile(string fileName, List<string> fileValue) {
            //!*******************************************************************
            //!  ScramFile
            //!  Function: Overload Function
            //!
            //!  Inputs:     (String, List)
            //!  Returns:  Boolean
            //!
            //!  Revisions:  Date Time (Initials) Descr 2
            //!               [2022-09-12 13h23m11s]
            //!     Added:  Initial Code
            //!******************************************************************-
            StringBuilder oRB = new StringBuilder("");
            for (int i = 0; i < fileValue.Count; i++) {
                oRB.AppendLine(fileValue[i]);
            }
            return ScramFile(fileName, oRB.ToString());
        }

        /// <summary>
        /// Returns false on any exception and records no error, so the cause of a failed write is
        /// lost.
        /// </summary>
        public bool ScramFile(string fileName, string fileValue) {
            //!*******************************************************************
            //!  ScramFile
            //!  Function: Clears Out And Writes New File That Already Exists
            //!
            //!  Inputs:     (String, String)
            //!  Returns:  Boolean
            //!
            //!  Revisions:  Date Time (Initials) Descr 2
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code
            //!******************************************************************-
            try {
                string fName = fileName;
                // A name without the folder separator is treated as relative to ApplicationPath. A
                // name with one is used as given.
                if (!(fileName.Contains(UsefulStrings.folderSeparator))) {
                    fName = (ApplicationPath + fileName);
                }
                // The file is deleted before writing. If writing then fails, the old file is
                // already gone.
                if (File.Exists(fName)) {
                    File.Delete(fName);
                }
                File.WriteAllText(fName, fileValue);
                return true;
            } catch {
                return false;
            }
        }
        /// <summary>
        /// Null or empty gives an empty string, not ApplicationPath.
        /// </summary>
        public string LocalFile(string localFileTitle) {
            //!*******************************************************************
            //!  LocalFile
            //!  Function: Returns FileName Assuming RunTime Folder
            //!
            //!  Inputs:     (localFileTitle)
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 5
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code
            //!******************************************************************-
            string oReturnValue = localFileTitle;
            if (string.IsNullOrEmpty(localFileTitle)) {
                return "";
            }
            if (!(localFileTitle.Contains(UsefulStrings.folderSeparator))) {
                oReturnValue = (ApplicationPath + localFileTitle);
            }
            return oReturnValue;
        }
        /// <summary>
        /// Returns -1 and records error 632095 when the size cannot be read, for example when the
        /// file does not exist.
        /// </summary>
        public long GetFileSize(string fileName) {
            try {
                ClearErrors();
                FileInfo oFile = new FileInfo(fileName);
                return oFile.Length;
            } catch (Exception e) {
                SetException(e.Message, "HTUtilities.GetFileSize()", 632095);
                return -1;
            }
        }
        /// <summary>
        /// Errors from InternalTextIO are copied into LastException. The text it read is still
        /// returned, so check IsError as well as the result.
        /// </summary>
        public string ReadAllText(string sFileName, long Capacity = 30720000) {
            //!*******************************************************************
            //!  ReadAllText
            //!  Function: Returns All Text
            //!
            //!  Inputs:   (string, long)
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 6
            //!               Now With 30MB As Default
            //!               [2022-09-07 20h29m52s]
            //!     Added:  Initial Code
            //!******************************************************************-
            try {
                ClearErrors();
                InternalTextIO oIO = new InternalTextIO();
                string sReturnValue = oIO.ReadAllText(sFileName, Capacity);
                if (oIO.IsError) {
                    LastException.SetException(oIO.LastException);
                }
                return sReturnValue;
            } catch (Exception e) {
                SetException(e.Message, "HTUtilities.ReadAllText()", 632095);
                return "";
            }
        }
        public string ApplicationPath {
            get {
                //!*******************************************************************
                //!  ApplicationPath
                //!  Function: Returns WorkingDirectory From VBFunctions
                //!
                //!  Inputs:   None
                //!  Returns:  String
                //!
                //!  Revisions:  Date Time (Initials) Descr 5
                //!               [2022-07-25 23h08m46s]
                //!     Added:  Initial Code
                //!******************************************************************-

                return oVB.ApplicationPath();
            }
        }

        public string AddTrailingSlash(string filePath) {
            //!*******************************************************************
            //!  AddTrailingSlash
            //!  Function: Returns String With FolderSeparator At End
            //!
            //!  Inputs:   (String)
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 5
            //!               [2022-07-25 23h11m45s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.AddBackSlash(filePath);
        }

        public string FolderSeparator {
            get {
                //!*******************************************************************
                //!  FolderSeparator
                //!  Function: Returns OS Folder Separator (// or \\)
                //!
                //!  Inputs:   None
                //!  Returns:  String
                //!
                //!  Revisions:  Date Time (Initials) Descr 5
                //!               [2022-07-25 23h08m46s]
                //!     Added:  Initial Code
                //!******************************************************************-

                return oVB.FolderSeparator;
            }
        }
        public string VBCrLf {
            get {
                //!*******************************************************************
                //!  VBCrLf
                //!  Function: Returns Common Carriage Return + Line Feed
                //!
                //!  Inputs:   None
                //!  Returns:  String
                //!
                //!  Revisions:  Date Time (Initials) Descr 3
                //!               [2022-07-22 13h20m06s]
                //!     Added:  Initial Code
                //!******************************************************************-
                return oVB.VBCrLf;
            }
        }

        public string VBCr {
            get {
                //!*******************************************************************
                //!  VBCr
                //!  Function: Returns Common Carriage Return
                //!
                //!  Inputs:   None
                //!  Returns:  String
                //!
                //!  Revisions:  Date Time (Initials) Descr 4
                //!               [2022-07-22 13h20m06s]
                //!     Added:  Initial Code
                //!******************************************************************-
                return oVB.VBCr;
            }
        }

        public string VBLf {
            get {
                //!*******************************************************************
                //!  VBLf
                //!  Function: Returns Common Line Feed
                //!
                //!  Inputs:   None
                //!  Returns:  String
                //!
                //!  Revisions:  Date Time (Initials) Descr 5
                //!               [2022-07-22 13h20m06s]
                //!     Added:  Initial Code
                //!******************************************************************-
                return oVB.VBLf;
            }
        }

        public string SQuote(string source) {
            //!*******************************************************************
            //!  SQuote
            //!  Function: Encloses Value In Single Quotes
            //!
            //!  Inputs:   String
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 3
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.SQuote(source);
        }

        public string DQuote(string source) {
            //!*******************************************************************
            //!  DQuote
            //!  Function: Encloses Value In Double Quotes
            //!
            //!  Inputs:   String
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 4
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.DQuote(source);
        }

        public string FromAsciiHexString(string HexValues) {
            //!*******************************************************************
            //!  FromAsciiHexString
            //!  Function: Converts Hex Encoded String To Plain String
            //!
            //!  Inputs:   String
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 5
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.FromAsciiHexString(HexValues);
        }

        public string DBString(object oDataColumnValue) {
            //!*******************************************************************
            //!  DBString
            //!  Function: Sanitizes Object Into String
            //!
            //!  Inputs:   object
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 6
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code - DBString
            //!******************************************************************-

            return oVB.StringFromDB(oDataColumnValue);
        }

        public int DBInteger(object oDataColumnValue, int defaultValue = 0) {
            //!*******************************************************************
            //!  DBInteger
            //!  Function: Sanitizes Object Into Integer
            //!
            //!  Inputs:   object
            //!  Returns:  integer
            //!
            //!  Revisions:  Date Time (Initials) Descr 4
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code (True/False Should Be 1 Or 0)
            //!******************************************************************-
            return oVB.IntFromDB(oDataColumnValue, defaultValue);
        }

        public double DBDouble(object oDataColumnValue, double defaultValue = 0) {
            //!*******************************************************************
            //!  DBDouble
            //!  Function: Sanitizes Object Into Double
            //!
            //!  Inputs:   object
            //!  Returns:  Double
            //!
            //!  Revisions:  Date Time (Initials) Descr 5
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code (True/False Should Be 1 Or 0)
            //!******************************************************************-
            return oVB.DoubleFromDB(oDataColumnValue, defaultValue);
        }

        /// <summary>
        /// The result is a double even though the default is a float. The float default widens to
        /// double when passed on.
        /// </summary>
        public double DBFloat(object oDataColumnValue, float defaultValue = 0) {
            //!*******************************************************************
            //!  DBFloat
            //!  Function: Sanitizes Object Into double
            //!
            //!  Inputs:   object
            //!  Returns:  double
            //!
            //!  Revisions:  Date Time (Initials) Descr 6
            //!               [2022-07-22 13h20m06s]
            //!     Added:  Initial Code (True/False Should Be 1 Or 0)
            //!******************************************************************-
            return oVB.FloatFromDB(oDataColumnValue, defaultValue);
        }

        /// <summary>
        /// String concatenation treats null as empty, so a null input gives "()". The same holds
        /// for the other two bracket helpers.
        /// </summary>
        public string RBracket(string src) {
            try {
                return ("(" + src + ")");
            } catch {
                return src;
            }
        }

        public string CBracket(string src) {
            try {
                return ("{" + src + "}");
            } catch {
                return src;
            }
        }

        public string SBracket(string src) {
            try {
                return ("[" + src + "]");
            } catch {
                return src;
            }
        }

        public DateTime DBDateTime(object oDataColumnValue) {
            //!*******************************************************************
            //!  DBDateTime
            //!  Function: Sanitizes Object Into DateTime
            //!
            //!  Inputs:   object
            //!  Returns:  DateTime
            //!
            //!  Revisions:  Date Time (Initials) Descr 11
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.DateTimeFromDB(oDataColumnValue);
        }

        public string ToAsciiHexString(string AsciiValue) {
            //!*******************************************************************
            //!  ToAsciiHexString
            //!  Function: Encodes Provided Plain Ascii String As Hex String
            //!
            //!  Inputs:   String
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 5
            //!               [2022-07-25 23h26m01s]
            //!     Added:  Initial Code
            //!******************************************************************-

            return oVB.ToAsciiHexString(AsciiValue);
        }
        public string DoubleQuote => oVB.DoubleQuote;

        /// <summary>
        /// Decided only by whether FolderSeparator is a backslash, not by asking the operating
        /// system.
        /// </summary>
        public bool InMSWindows => FolderSeparator == "\\";

        public string YesNo(bool var) {
            //!*******************************************************************
            //!  YesNo
            //!  Function: Convert Boolean To String Representation
            //!
            //!  Inputs:   Boolean
            //!  Returns:  String
            //!
            //!  Revisions:  Date Time (Initials) Descr 3
            //!               [2022-07-19 14h45m40s]
            //!     Added:  Initial Code
            //!******************************************************************-
            return oVB.YesNo(var);
        }
    }
}
