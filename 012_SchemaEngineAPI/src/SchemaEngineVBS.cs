namespace SchemaEngineAPI
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Text;
    using System.Collections.Generic;
    using System.Data;
    using System.Threading;
    using System.Xml;

    /// <summary>
    /// Contains all the String functions that have been in our VBS programs for years - so our code will be consistent in .Net with how it was in VBS.
    /// </summary>
    internal class VBSFunctions
    {
        /*------Encryption methods--------*/
        internal string SQLAPI_Encrypt(string strIN, string strKey)
        {
            try
            {
                string outString = "";
                StringBuilder inBuilder = new StringBuilder("");

                int position;
                int keyPosition = 0;
                int keyLength = strKey.ToString().Length;
                for (position = 1; position <= strIN.Length; position++)
                {
                    keyPosition = keyPosition + 1;
                    if (keyPosition > keyLength)
                        keyPosition = 1;
                    byte kIN;
                    kIN = Convert.ToByte(strKey.Substring(keyPosition - 1, 1)[0]);
                    int intXOR;
                    intXOR = Convert.ToByte(strIN.Substring(position - 1, 1)[0]) ^ kIN;
                    string a = string.Format("{0:x2}", intXOR);
                    if (a.Length == 1)
                    {
                        string ch = "0";
                        a = a.PadLeft(2, ch[0]);
                    }

                    inBuilder.Append(a);
                }
                outString = inBuilder.ToString();
                outString = EncodeBase64(outString);
                return outString;
            }
            catch
            {
                return "";
            }
        }
        internal string SQLAPI_Decrypt(string strToDecrypt, string strKey)
        {
            try
            {
                string outString = "";
                StringBuilder outBuilder = new StringBuilder("");
                int position = 0;
                int keyPosition = 0;
                int keyLength = 0;
                byte k;
                int tos = 0;
                string btrIN = DecodeBase64(strToDecrypt);
                outString = "";
                keyPosition = 0;
                keyLength = strKey.Length;
                for (position = 1; position <= btrIN.Length; position += 2)
                {
                    keyPosition = keyPosition + 1;
                    if (keyPosition > keyLength)
                        keyPosition = 1;
                    int intFld;
                    intFld = int.Parse(btrIN.Substring(position - 1, 2), System.Globalization.NumberStyles.HexNumber);
                    k = Convert.ToByte(strKey.Substring(keyPosition - 1, 1)[0]);
                    char c = Convert.ToChar(intFld ^ k);
                    outBuilder.Append(c);
                    tos++;
                }
                outString = outBuilder.ToString();
                //restore trailing spaces.
                if (outString.Length < btrIN.Length / 2)
                {
                    outString = outString.PadRight((int)(btrIN.Length / 2), (char)" "[0]);
                }
                return outString;
            }
            catch
            {
                return "";
            }
        }
        internal string Make10Chars(string Value)
        {
            if (Value.Length == 0)
            {
                return Value;
            }
            string TempValue;
            TempValue = Value;
            while (TempValue.Length < 10)
                TempValue = TempValue + Value;
            if (TempValue.Length > 10)
                return TempValue.Substring(0, 10);
            else
                return TempValue;
        }


        /*------Constructor and functions used in it-----*/
        /// <summary>
        /// VBS Functions Emulator always constructed this way.
        /// </summary>
        public VBSFunctions()
        {
            this.InitUsefulStrings();
        }
        /// <summary>
        /// Populates our Application Constants is it is missing.
        /// </summary>
        /// <returns></returns>
        internal bool InitUsefulStrings()
        {
            try
            {
                if (MyUsefulStrings.IsInitialized)
                {
                    // skip doing all this since it is already set.
                    return true;
                }
                string ExePath = "";
                ExePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                if (ExePath.Contains("\\"))
                {
                    MyUsefulStrings.folderSeparator = "\\";
                }
                else
                {
                    MyUsefulStrings.folderSeparator = "/";
                }
                if (ExePath.Length > 0)
                {
                    // exe path doesn't contain last backslash - so much be added or not based on what ends :(
                    if (ExePath.Substring(ExePath.Length - 1) != MyUsefulStrings.folderSeparator)
                        MyUsefulStrings.ApplicationPath = ExePath + MyUsefulStrings.folderSeparator;
                    else
                        MyUsefulStrings.ApplicationPath = ExePath;
                }
                StringBuilder nl = new StringBuilder("");
                nl.Append(Convert.ToChar(13));
                MyUsefulStrings.vbCr = nl.ToString();
                nl.Clear();
                nl.Append(Convert.ToChar(10));
                MyUsefulStrings.vbLf = nl.ToString();
                MyUsefulStrings.vbCrLf = MyUsefulStrings.vbCr + MyUsefulStrings.vbLf;
                MyUsefulStrings.MarkInitialized();
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Platform appropriate folder separator
        /// </summary>
        public string FolderSeparator
        {
            get
            {
                string r = "";
                if (!InitUsefulStrings())
                {
                    return r;
                }
                return MyUsefulStrings.folderSeparator;
            }
        }
        /// <summary>
        /// Path to the folder containing this dll
        /// </summary>
        /// <returns></returns>
        public string ApplicationPath()
        {
            try
            {
                string r = "";
                if (!InitUsefulStrings())
                {
                    return r;
                }
                return MyUsefulStrings.ApplicationPath;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// VB .NET Carriage Return constant
        /// </summary>
        public string VBCr
        {
            get
            {
                string r = "";
                if (!InitUsefulStrings())
                {
                    return r;
                }
                return MyUsefulStrings.vbCr;
            }
        }
        /// <summary>
        /// VB .NET Line Feed constant
        /// </summary>
        public string VBLf
        {
            get
            {
                string r = "";
                if (!InitUsefulStrings())
                {
                    return r;
                }
                return MyUsefulStrings.vbLf;
            }
        }
        /// <summary>
        /// VB .NET Carriage Return + Line Feed constant
        /// </summary>
        public string VBCrLf
        {
            get
            {
                string r = "";
                if (!InitUsefulStrings())
                {
                    return r;
                }
                return MyUsefulStrings.vbCrLf;
            }
        }
        /// <summary>
        /// Adds folder separator to the end of a string.
        /// </summary>
        /// <param name="source"></param>
        /// <returns></returns>
        public string AddBackSlash(string source)
        {
            try
            {
                string r = source;
                if (!InitUsefulStrings())
                {
                    return r;
                }
                if (string.IsNullOrEmpty(source))
                    return "";
                if (this.VBRight(source, 1) != MyUsefulStrings.folderSeparator)
                    r = r + MyUsefulStrings.folderSeparator;
                return r;
            }
            catch
            {
                return source;
            }
        }
        /// <summary>
        /// Converts a dataset to XML format
        /// </summary>
        /// <param name="ds"></param>
        /// <returns></returns>
        public string DataSetToXML(DataSet ds)
        {
            try
            {
                StringWriter sw = new System.IO.StringWriter();
                ds.WriteXml(sw, XmlWriteMode.WriteSchema);
                string xmlString = sw.ToString();
                return xmlString;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// converts XML to a dataset. XML includes the 'schema' node!
        /// </summary>
        /// <param name="sourceXML"></param>
        /// <returns></returns>
        public DataSet XMLToDataSet(string sourceXML)
        {
            try
            {
                DataSet ds = new DataSet();
                System.IO.StringReader sr = new System.IO.StringReader(sourceXML);
                XmlReaderSettings settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                XmlReader reader = XmlReader.Create(sr, settings);
                ds.ReadXml(reader, XmlReadMode.ReadSchema);
                return ds;
            }
            catch
            {
                return new DataSet();
            }
        }
        /// <summary>
        /// Converts a date to a string conforming to a particular universal standard for displaying dates/times.
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public string UniversalDateString(DateTime src)
        {
            return src.ToString(MyUsefulStrings.DTFormatUniversal);
        }
        /// <summary>
        /// Right Limit a string to max size. If too small, returns the origianl string - which is what VBLanguage does as well.
        /// </summary>
        /// <param name="strSource"></param>
        /// <param name="length"></param>
        /// <returns></returns>
        public string VBRight(string strSource, int length)
        {
            try
            {
                string r = strSource;
                if (string.IsNullOrEmpty(strSource))
                    return "";
                if (length >= strSource.Length)
                    return r;
                return r.Substring(r.Length - length);
            }
            catch
            {
                return strSource;
            }
        }
        /// <summary>
        /// Converts a string into an integer - specifically for DB schema values
        /// </summary>
        /// <param name="var"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        public int IntFromDB(object var, int defaultValue = 0)
        {
            try
            {
                string r = this.StringFromDB(var);
                if (r.Length == 0)
                {
                    return defaultValue;
                }
                return Int32.Parse(r);
            }
            catch
            {
                return defaultValue;
            }
        }
        /// <summary>
        /// Converts a string into a float - specifically for DB schema values
        /// </summary>
        /// <param name="var"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        public float FloatFromDB(object var, float defaultValue = 0)
        {
            try
            {
                string r = this.StringFromDB(var);
                if (r.Length == 0)
                {
                    return defaultValue;
                }
                return float.Parse(r);
            }
            catch
            {
                return defaultValue;
            }
        }
        /// <summary>
        /// Converts a string into a double - specifically for DB schema values
        /// </summary>
        /// <param name="var"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        public double DoubleFromDB(object var, double defaultValue = 0)
        {
            try
            {
                string r = this.StringFromDB(var);
                if (r.Length == 0)
                {
                    return defaultValue;
                }
                return Double.Parse(r);
            }
            catch
            {
                return defaultValue;
            }
        }
        /// <summary>
        /// Converts an object into a srting - specifically for DB schema values
        /// </summary>
        /// <param name="var"></param>
        /// <returns></returns>
        public string StringFromDB(object var)
        {
            try
            {
                return var.ToString();
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Converts an object into a DateTime - specifically for DB schema values
        /// </summary>
        /// <param name="var"></param>
        /// <returns></returns>
        public DateTime DateTimeFromDB(object var)
        {
            try
            {
                return (DateTime)var;
            }
            catch
            {
                return MyUsefulStrings.UndefinedDate();
            }
        }
        /// <summary>
        /// Round Bracket the input string Like: (src)
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public string RBracket(string src)
        {
            try
            {
                return "(" + src + ")";
            }
            catch
            {
                return src;
            }
        }
        /// <summary>
        /// Curly Bracket the input string Like: {src}
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public string CBracket(string src)
        {
            try
            {
                return "{" + src + "}";
            }
            catch
            {
                return src;
            }
        }
        /// <summary>
        /// Square Bracket the input string Like: [src]
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public string SBracket(string src)
        {
            try
            {
                return "[" + src + "]";
            }
            catch
            {
                return src;
            }
        }
        public char FirstChar(string src)
        {
            try
            {
                return src[0];
            }
            catch
            {
                return '\0';
            }
        }

        /// <summary>
        /// Append New Line String - VB.Net NLString function provides access to the Environment.NewLine string like this NLString("string") where NLString() is a private function here in this module
        /// which calls VBFunctions.NLString
        /// </summary>
        /// <param name="source"></param>
        /// <returns></returns>
        public string NLString(string source)
        {
            try
            {
                if (string.IsNullOrEmpty(source))
                    return Environment.NewLine;
                return source + Environment.NewLine;
            }
            catch
            {
                return Environment.NewLine;
            }
        }
        /// <summary>
        /// Does the string passed in look like an HL7 Segment Name? 3 letters or digits
        /// </summary>
        /// <param name="segmentName"></param>
        /// <returns></returns>
        public bool IsValidHL7SegmentName(string segmentName)
        {
            if (string.IsNullOrEmpty(segmentName))
                return false;
            if (segmentName.Length != 3)
                return false;
            if (!IsAlphaNumeric(segmentName, ""))
                return false;
            return true;
        }

        /// <summary>
        /// True if the string contains all characters either Alpha or Numeric or if the optional 2nd parameter, additionalAllowable, contains chars that are allowsd."
        /// </summary>
        /// <param name="sValue"></param>
        /// <returns></returns>
        public bool IsAlphaNumeric(string sValue, string additionalAllowable = "")
        {
            string allowable = MyUsefulStrings.Alphabet.ToUpper() + MyUsefulStrings.Numerals + additionalAllowable.ToUpper();
            int pos = 0;
            string svalueU = sValue.ToUpper();
            string charString = "";
            for (pos = 0; pos < sValue.Length; pos++)
            {
                charString = svalueU.Substring(pos, 1);
                if (!allowable.Contains(charString))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// True if the string contains all characters either Alpha or if the optional 2nd parameter, additionalAllowable, contains chars that are allowsd."
        /// </summary>
        /// <param name="sValue"></param>
        /// <returns></returns>
        public bool IsAlpha(string sValue, string additionalAllowable = "")
        {
            string allowable = MyUsefulStrings.Alphabet.ToUpper() + additionalAllowable.ToUpper();
            int pos = 0;
            string svalueU = sValue.ToUpper();
            string charString = "";
            for (pos = 0; pos < sValue.Length; pos++)
            {
                charString = svalueU.Substring(pos, 1);
                if (!allowable.Contains(charString))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// True if the string contains all Numeral characters OR an optional 2nd parameter, additionalAllowable, contains chars that are allowsd."
        /// </summary>
        /// <param name="sValue"></param>
        /// <returns></returns>
        public bool IsNumerals(string sValue, string additionalAllowable = "")
        {
            string allowable = MyUsefulStrings.Numerals + additionalAllowable.ToUpper();
            int pos = 0;
            string svalueU = sValue.ToUpper();
            string charString = "";
            for (pos = 0; pos < sValue.Length; pos++)
            {
                charString = svalueU.Substring(pos, 1);
                if (!allowable.Contains(charString))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Truncates a string source to a specific len.
        /// </summary>
        /// <param name="source"></param>
        /// <param name="length"></param>
        /// <returns></returns>
        public string TruncateTo(string source, int length)
        {
            string r = source;
            if (string.IsNullOrEmpty(source))
                return "";
            if (length <= 0)
                return "";
            if (length >= source.Length)
                return r;
            r = Mid(source, 1, length);
            return r;
        }
        /// <summary>
        /// Converts a boolean var to a "Yes" or "No" - standard boolean-string conversion
        /// </summary>
        /// <param name="var"></param>
        /// <returns></returns>
        public string YesNo(bool var)
        {
            try
            {
                if (var)
                    return "Yes";
                return "No";
            }
            catch
            {
                return "No";
            }
        }

        /*----------Base 64 ----------*/
        /// <summary>
        /// encodes a string as base 64
        /// </summary>
        /// <param name="strText"></param>
        /// <returns></returns>
        public string EncodeBase64(string strText)
        {
            try
            {
                if (strText.Length == 0)
                {
                    return "";
                }
                string sData;
                string sTemp;
                sData = strText;
                sTemp = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(sData));
                return sTemp;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Decoodes a string frombase 64
        /// </summary>
        /// <param name="strText"></param>
        /// <returns></returns>
        public string DecodeBase64(string strText)
        {
            try
            {
                if (string.IsNullOrEmpty(strText))
                {
                    return "";
                }
                Byte[] DeCBuff;
                string strMod = strText.Trim();
                if (strMod.Contains(this.VBCr))
                {
                    strMod = Replace(strMod, this.VBCr, "");
                }
                if (strMod.Contains(this.VBLf))
                {
                    strMod = Replace(strMod, this.VBLf, "");
                }
                DeCBuff = (Convert.FromBase64String(strMod));
                return (System.Text.Encoding.Default.GetString(DeCBuff));
            }
            catch
            {
                return "";
            }
        }
        /*---------END Base 64-------------*/

        /*-------Conversion to and from HEX strings-------*/
        /// <summary>
        /// Converts hex value(s) to ascii. Does not use any special parsing of strings - does literal byte->byte conversions
        /// </summary>
        /// <param name="HexValues"></param>
        /// <returns></returns>
        public string FromAsciiHexString(string HexValues)
        {
            try
            {
                if (HexValues.Length == 0)
                {
                    return "";
                }
                byte[] arVals;
                arVals = FromHex(HexValues);

                string str = Encoding.ASCII.GetString(arVals);
                return str;
            }
            catch
            {
                return "";
            }
        }

        private static byte[] FromHex(String hex)
        {
            hex = hex.Replace("-", "");
            byte[] raw = new byte[hex.Length / 2];
            for (int i = 0; i < raw.Length; i++)
            {
                raw[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return raw;
        }
        /// <summary>
        /// Converts ascii text to it's hex equivalent. Does not use any special parsing of strings - does literal byte->byte conversions
        /// </summary>
        /// <param name="AsciiValue"></param>
        /// <returns></returns>
        public string ToAsciiHexString(string AsciiValue)
        {
            try
            {
                if (AsciiValue.Length == 0)
                {
                    return "";
                }
                string s = AsciiValue;
                string hexStr = BitConverter.ToString(Encoding.ASCII.GetBytes(s));
                hexStr = hexStr.ToUpper();
                string dashStr = "-";
                if (hexStr.Contains(dashStr))
                {
                    StringBuilder onlyZeros = new StringBuilder("");
                    string ch = "0";
                    string[] rawVals = hexStr.Split(dashStr[0]);
                    for (int i = 0; i < rawVals.Length; i++)
                    {
                        if (rawVals[i].Length == 1)
                        {
                            rawVals[i] = rawVals[i].PadLeft(2, ch[0]);
                        }
                        if (i == 0)
                        {
                            onlyZeros.Append(rawVals[i]);
                        }
                        else
                        {
                            onlyZeros.Append(dashStr + rawVals[i]);
                        }
                    }
                    hexStr = onlyZeros.ToString();
                }
                return hexStr;
            }
            catch
            {
                return "";
            }
        }

        /*-------End Conversion HEX strings---------*/

        /*-------Quote strings------------*/
        private string _DoubleQuote = "";
        /// <summary>
        /// Gets the character "
        /// </summary>
        public string DoubleQuote
        {
            get
            {
                if (_DoubleQuote.Length == 0)
                {
                    _DoubleQuote = FromAsciiHexString("34");
                }
                return _DoubleQuote;
            }
        }
        public string DQuote(string strToQuote)
        {
            StringBuilder sb = new StringBuilder(DoubleQuote);
            if (!string.IsNullOrEmpty(strToQuote))
            {
                string tmpStr = Replace(strToQuote, DoubleQuote, DoubleQuote + DoubleQuote);
                sb.Append(tmpStr);
            }

            sb.Append(DoubleQuote);
            return sb.ToString();
        }

        public string SQuote(string strToQuote)
        {
            StringBuilder sb = new StringBuilder("" + "'" + "");
            if (!string.IsNullOrEmpty(strToQuote))
            {
                string tmpStr = Replace(strToQuote, "'", "''");
                sb.Append(tmpStr);
            }
            sb.Append("'");
            return sb.ToString();
        }
        /*-----------End quote---------------*/
        public String Mid(String strSource, int iStart, int iLength)
        {
            if (strSource.Length < iStart || iStart <= 0 || iLength <= 0)
            {
                return "";
            }
            if (strSource.Length < iStart + iLength)
            {
                return Mid(strSource, iStart);
            }
            return strSource.Substring(iStart - 1, iLength);
        }

        public String Mid(String strSource, int iStart)
        {
            if (strSource.Length < iStart)
            {
                return "";
            }
            return strSource.Substring(iStart - 1);
        }

        public int InStr(int startingIndex, String strToSearch, String sVal, Boolean binaryComare = false)
        {
            try
            {
                int retVal;
                if (!binaryComare)
                {
                    retVal = strToSearch.ToUpper().IndexOf(sVal.ToUpper(), startingIndex - 1);
                }
                else
                {
                    retVal = strToSearch.IndexOf(sVal, startingIndex - 1);
                }
                if (retVal < 0)
                {
                    return 0;
                }
                else
                {
                    return retVal + 1;
                }
            }
            catch
            {
                return 0;
            }
        }
        public int InStr(String strToSearch, String sVal, Boolean binaryComare = false)
        {
            try
            {
                int retVal;
                if (!binaryComare)
                {
                    retVal = strToSearch.ToUpper().IndexOf(sVal.ToUpper());
                }
                else
                {
                    retVal = strToSearch.IndexOf(sVal);
                }
                if (retVal < 0)
                {
                    return 0;
                }
                else
                {
                    return retVal + 1;
                }
            }
            catch
            {
                return 0;
            }
        }
        public void BlockAndWaitFor(int milliseconds)
        {
            ManualResetEvent oSignal = new ManualResetEvent(false);
            oSignal.WaitOne(milliseconds);
        }
        /// <summary>
        /// A string replace function.
        /// </summary>
        /// <param name="source">The text to be modified</param>
        /// <param name="findStr">The expression to be found in the source text.</param>
        /// <param name="replaceStr">The text that will replace the findStr in the source string.</param>
        /// <returns></returns>
        public String Replace(string source, string findStr, string replaceStr)
        {
            try
            {
                return source.Replace(findStr, replaceStr);
            }
            catch
            {
                return source;
            }
        }


        public String Replace(string source, VBSReplaceItems oReplaceItems)
        {
            try
            {
                string r = source;
                foreach (VBSReplaceItem one in oReplaceItems.Items)
                {
                    r = r.Replace(one.FindStr, one.ReplaceStr);
                }
                return r;
            }
            catch
            {
                return source;
            }
        }

        public String Replace(string source, VBSReplaceItem oReplace)
        {
            try
            {
                return source.Replace(oReplace.FindStr, oReplace.ReplaceStr);
            }
            catch
            {
                return source;
            }
        }


        /// <summary>
        /// Saves Text
        /// </summary>
        /// <param name="fileName">Either just the file name, in which case it is saved in the working dir, or the fully qualified file name.</param>
        /// <param name="fileValue">The text to be saved in the file.</param>
        /// <returns></returns>
        public bool ScramFile(string fileName, StringBuilder fileValue)
        {
            return ScramFile(fileName, fileValue.ToString());
        }

        /// <summary>
        /// Saves Lines
        /// </summary>
        /// <param name="fileName">Either just the file name, in which case it is saved in the working dir, or the fully qualified file name.</param>
        /// <param name="fileValue">The text to be saved in the file.</param>
        /// <returns></returns>
        public bool ScramFile(string fileName, List<string> fileValue)
        {
            StringBuilder myVal = new StringBuilder("");
            for (int x = 0; x < fileValue.Count; x++)
            {
                myVal.AppendLine(fileValue[x]);
            }
            return ScramFile(fileName, myVal.ToString());
        }
        /// <summary>
        /// Eraces any existing file - overwrites with file given.
        /// </summary>
        /// <param name="fileName">Either just the file name, in which case it is saved in the working dir, or the fully qualified file name.</param>
        /// <param name="fileValue">The text to be saved in the file.</param>
        /// <returns></returns>
        public bool ScramFile(string fileName, string fileValue)
        {
            try
            {
                string strFname = fileName;
                if (!fileName.Contains(MyUsefulStrings.folderSeparator))
                {
                    strFname = ApplicationPath() + fileName;
                }
                if (File.Exists(strFname))
                    File.Delete(strFname);
                File.WriteAllText(strFname, fileValue);
                return true;
            }
            catch
            {
                return false;
            }
        }


    }
    /// <summary>
    /// An object that can be used in the Replace function.
    /// </summary>
    internal class VBSReplaceItems
    {
        /// <summary>
        /// For parameter-less ease of use.
        /// </summary>
        public VBSReplaceItems()
        {
        }
        /// <summary>
        /// For ease of use of single item.
        /// </summary>
        /// <param name="item"></param>
        public VBSReplaceItems(VBSReplaceItem item)
        {
            Add(item);
        }
        /// <summary>
        /// for ease of a one-time use when doing a replace.
        /// </summary>
        /// <param name="findStr"></param>
        /// <param name="replaceStr"></param>
        public VBSReplaceItems(string findStr, string replaceStr)
        {
            Add(findStr, replaceStr);
        }
        /// <summary>
        /// Adds an item to the Items collection.
        /// </summary>
        /// <param name="item"></param>
        public void Add(VBSReplaceItem item)
        {
            Items.Add(item);
        }
        /// <summary>
        /// Adds an Item to the collection.
        /// </summary>
        /// <param name="findStr"></param>
        /// <param name="replaceStr"></param>
        public void Add(string findStr, string replaceStr)
        {
            VBSReplaceItem oItem = new VBSReplaceItem(findStr, replaceStr);
            Items.Add(oItem);
        }
        /// <summary>
        /// A list to hold all the items added to this object.
        /// </summary>
        public List<VBSReplaceItem> Items { get; set; } = new List<VBSReplaceItem>();
    }
    /// <summary>
    /// Used in the Replace function of VBSFunctions
    /// </summary>
    internal class VBSReplaceItem
    {
        /// <summary>
        /// A constructor that sets the 2 public properties in 1 call.
        /// </summary>
        /// <param name="findStr"></param>
        /// <param name="replaceStr"></param>
        public VBSReplaceItem(string findStr, string replaceStr)
        {
            this.FindStr = findStr;
            this.ReplaceStr = replaceStr;
        }
        /// <summary>
        /// Makes a copy of the item
        /// </summary>
        /// <returns></returns>
        public VBSReplaceItem Copy()
        {
            VBSReplaceItem r = new VBSReplaceItem(this.FindStr, this.ReplaceStr);
            return r;
        }
        public string FindStr { get; set; } = "";
        public string ReplaceStr { get; set; } = "";
    }
}
