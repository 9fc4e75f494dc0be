using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Data;
using System.Threading;
using System.Reflection;

namespace UltraPortSQLObjects
{
    class VBFunctions
    {
        private string _DoubleQuote = "";

        public VBFunctions()
        {
            InitUsefulStrings();
        }
        internal string SQLAPI_Encrypt(string strIN,
 string strKey)
        {
            try
            {
                // Encrypt the specified string, 
                // returning the encrypted value
                string strTemp = "";
                StringBuilder sb = new StringBuilder("");
                int P = 0;
                int encryptThis;
                int intKey = 0;
                int intLenKey = strKey.ToString().Length;
                for (P = 1; P <= strIN.Length; P++)
                {
                    intKey++;
                    if (intKey > intLenKey)
                    {
                        intKey = 1;
                    }
                    byte byteKey = Convert.ToByte(strKey.Substring(intKey - 1, 1)[0]);
                    encryptThis = Convert.ToByte(strIN.Substring(P - 1, 1)[0]) ^ byteKey;
                    string tmp = String.Format("{0:x2}", encryptThis);
                    if (tmp.Length == 1)
                    {
                        tmp = tmp.PadLeft(2, '0');
                    }
                    sb.Append(tmp);
                }
                strTemp = sb.ToString();
                strTemp = this.EncodeBase64(strTemp);
                return strTemp;
            }
            catch
            {
                return "";
            }
        }
        internal string SQLAPI_Decrypt(string strToDecrypt,
 string strKey)
        {
            try
            {
                // Decrypt the specified string, returning 
                // the decrypted value
                string decryptMe = "";
                string strTemp = "";
                StringBuilder sbTemp = new StringBuilder("");
                int P = 0, X = 0, Y = 0;
                byte ord;
                int iAsciiCode = 0;
                decryptMe = DecodeBase64(strToDecrypt);
                strTemp = "";
                X = 0;
                Y = strKey.Length;
                P = 1;
                while (P <= decryptMe.Length)
                {
                    X++;
                    if (X > Y)
                    {
                        X = 1;
                    }
                    iAsciiCode = int.Parse(decryptMe.Substring(P - 1, 2),
                        System.Globalization.NumberStyles.HexNumber);
                    ord = Convert.ToByte(strKey.Substring(X - 1, 1)[0]);
                    char tmpChar = Convert.ToChar(iAsciiCode ^ ord);
                    sbTemp.Append(tmpChar);
                    P += 2;
                    iAsciiCode++;
                }
                strTemp = sbTemp.ToString();
                if (strTemp.Length < (decryptMe.Length / 2))
                {
                    strTemp = strTemp.PadRight((decryptMe.Length / 2), ' ');
                }
                return strTemp;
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
            string retValue = Value;
            while (retValue.Length < 10)
            {
                retValue += Value;
            }
            if (retValue.Length > 10)
            {
                return (retValue.Substring(0, 10));
            }
            else
            {
                return retValue;
            }
        }
        internal bool InitUsefulStrings()
        {
            try
            {
                if (UsefulStrings.IsInitialized)
                {
                    return true;
                }

                string applicationPath = "";
                applicationPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location.ToString());


                if (applicationPath.Contains("\\"))
                {
                    UsefulStrings.folderSeparator = "\\";
                }
                else
                {
                    UsefulStrings.folderSeparator = "/";
                }
                if (applicationPath.Length > 0)
                {
                    if (applicationPath.Substring(applicationPath.Length - 1) !=
                            UsefulStrings.folderSeparator)
                    {
                        UsefulStrings.ApplicationPath = applicationPath + UsefulStrings.folderSeparator;
                    }
                    else
                    {
                        UsefulStrings.ApplicationPath = applicationPath;
                    }
                }

                StringBuilder oSB = new StringBuilder("");
                oSB.Append(Convert.ToChar(13));
                UsefulStrings.vbCr = oSB.ToString();
                oSB.Clear();
                oSB.Append(Convert.ToChar(10));
                UsefulStrings.vbLf = oSB.ToString();

                UsefulStrings.vbCrLf = UsefulStrings.vbCr + UsefulStrings.vbLf;
                UsefulStrings.MarkInitialized();
                return true;
            }
            catch
            {
                return false;
            }
        }
        public string FolderSeparator
        {
            get
            {
                string FolderSeparator = "";
                if (!this.InitUsefulStrings())
                {
                    return FolderSeparator;
                }
                return UsefulStrings.folderSeparator;
            }
        }
        public string ApplicationPath()
        {
            try
            {
                string ApplicationPath = "";
                if (!this.InitUsefulStrings())
                {
                    return ApplicationPath;
                }
                return UsefulStrings.ApplicationPath;
            }
            catch
            {
                return "";
            }
        }
        public string VBCr
        {
            get
            {
                string VBCr = "";
                if (!this.InitUsefulStrings())
                {
                    return VBCr;
                }
                return UsefulStrings.vbCr;
            }
        }
        public string VBLf
        {
            get
            {
                string VBLf = "";
                if (!this.InitUsefulStrings())
                {
                    return VBLf;
                }
                return UsefulStrings.vbLf;
            }
        }
        public string VBCrLf
        {
            get
            {
                string VBCrLf = "";
                if (!this.InitUsefulStrings())
                {
                    return VBCrLf;
                }
                return UsefulStrings.vbCrLf;
            }
        }
        public string AddBackSlash(string source)
        {
            try
            {
                string addBackSlash = source;
                if (!this.InitUsefulStrings())
                {
                    return addBackSlash;
                }
                if (String.IsNullOrEmpty(source))
                {
                    return "";
                }
                if (this.VBRight(source, 1) != UsefulStrings.folderSeparator)
                {
                    addBackSlash += UsefulStrings.folderSeparator;
                }
                return addBackSlash;
            }
            catch
            {
                return source;
            }
        }
        public string DataSetToXML(DataSet ds)
        {
            try
            {
                System.IO.StringWriter xmlData = new System.IO.StringWriter();
                ds.WriteXml(xmlData, XmlWriteMode.WriteSchema);
                return xmlData.ToString();
            }
            catch
            {
                return "";
            }
        }
        public DataSet XMLToDataSet(string sourceXML)
        {
            try
            {
                DataSet ds = new DataSet();
                // make the DataSet read the string as XML
                System.IO.StringReader xmlData = new System.IO.StringReader(sourceXML);
                ds.ReadXml(xmlData, XmlReadMode.ReadSchema);
                return ds;
            }
            catch
            {
                return new DataSet();
            }
        }
        public string UniversalDateString(DateTime src)
        {
            return src.ToString(UsefulStrings.DTFormatUniversal);    
        }
        public string VBRight(string strSource, int length)
        {
            try
            {
                string retStr = strSource;

                if (String.IsNullOrEmpty(strSource))
                {
                    return "";
                }
                if (length >= strSource.Length)
                {
                    return retStr;
                }
                return retStr.Substring(retStr.Length - length);
            }
            catch
            {
                return strSource;
            }
        }
        public int IntFromDB(object var,
                                    int defaultValue = 0)
        {
            try
            {
                string tmpStr = StringFromDB(var);

                if (tmpStr.Length == 0)
                {
                    return defaultValue;
                }
                return int.Parse(tmpStr);
            }
            catch
            {
                return defaultValue;
            }
        }
        public float FloatFromDB(object var,
                                     float defaultValue = 0)
        {
            try
            {
                string tmpStr = this.StringFromDB(var);

                if (tmpStr.Length == 0)
                {
                    return defaultValue;
                }
                return float.Parse(tmpStr);
            }
            catch
            {
                return defaultValue;
            }
        }
        public double DoubleFromDB(object var,
                                     double defaultValue = 0)
        {
            try
            {

                string tmpStr = this.StringFromDB(var);

                if (tmpStr.Length == 0)
                {
                    return defaultValue;
                }
                return double.Parse(tmpStr);
            }
            catch
            {
                return defaultValue;
            }
        }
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
        public DateTime DateTimeFromDB(object var)
        {
            try
            {
                return (DateTime)var;
            }
            catch
            {
                return UltraPortSQLObjects.UsefulStrings.UndefinedDate();
            }
        }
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
        public string NLString(string source)
        {
            try
            {
                if (String.IsNullOrEmpty(source))
                {
                    return Environment.NewLine;
                }
                return source + Environment.NewLine;
            }
            catch
            {
                return Environment.NewLine;
            }
        }
        public bool IsValidHL7SegmentName(string segmentName)
        {
            if (String.IsNullOrEmpty(segmentName))
            {
                return false;
            }
            if (segmentName.Length != 3)
            {
                return false;
            }
            if (!this.IsAlphaNumeric(segmentName))
            {
                return false;
            }
            return true;
        }
        public bool IsAlphaNumeric(string sValue,
                                    string additionalAllowable = "")
        {
            string sAlphanumeric = UltraPortSQLObjects.UsefulStrings.Alphabet.ToUpper()
                                        + UltraPortSQLObjects.UsefulStrings.Numerals
                                        + additionalAllowable.ToUpper();
            for (int N = 0; N < sValue.Length; N++)
            {
                string testChar = sValue.ToUpper().Substring(N,1);
                if (!sAlphanumeric.Contains(testChar))
                {
                    return false;
                }
            }
            return true;
        }
        public bool IsAlpha(string sValue,
                             string additionalAllowable = "")
        {
            string sAlpha = UltraPortSQLObjects.UsefulStrings.Alphabet.ToUpper()
                            + additionalAllowable.ToUpper();
            for (int N = 0; N < sValue.Length; N++)
            {
                string testChar = sValue.ToUpper().Substring(N, 1);
                if (!sAlpha.Contains(testChar))
                {
                    return false;
                }
            }
            return true;
        }
        public bool IsNumerals(string sValue,
                                     string additionalAllowable = "")
        {
            string sNumbers = UltraPortSQLObjects.UsefulStrings.Numerals
                                + additionalAllowable.ToUpper();
            for (int N = 0; N < sValue.Length; N++)
            {
                string testChar = sValue.ToUpper().Substring(N, 1);
                if (!sNumbers.Contains(testChar))
                {
                    return false;
                }
            }
            return true;
        }
        public string TruncateTo(string source,
                                    int length)
        {
            string truncStr =  source ;
            if (String.IsNullOrEmpty(source))
            {
                return "";
            }
            if (length <= 0)
            {
                return "";
            }
            if (length >= source.Length)
            {
                return truncStr;
            }
            truncStr = this.Mid(source, 1, length);
            return truncStr;
        }
        public string YesNo(bool var)
        {
            try
            {
                if (var)
                {
                    return "Yes";
                }
                return "No";
            }
            catch
            {
                return "No";
            }
        }
        public string EncodeBase64(string strText)
        {
            try
            {
                if (strText.Length == 0)
                {
                    return "";
                }
                string toEncode = strText;
                byte[] encDataBytes = new byte[toEncode.Length];
                return Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(toEncode));
            }
            catch
            {
                return "";
            }

        }
        public string DecodeBase64(string strText)
        {
            try
            {
                if (String.IsNullOrEmpty(strText))
                {
                    return "";
                }
                string workStr = strText.Trim();
                if (workStr.Contains(this.VBCr))
                {
                    workStr = this.Replace(workStr, this.VBCr, "");
                }
                if (workStr.Contains(this.VBLf))
                {
                    workStr = this.Replace(workStr, this.VBLf, "");
                }

                byte[] encDataBytes;
                encDataBytes = Convert.FromBase64String(workStr);
                return System.Text.Encoding.Default.GetString(encDataBytes);
            }
            catch
            {
                return "";
            }
        }
        public string FromAsciiHexString(string HexValues)
        {
            try
            {
                if (HexValues.Length == 0)
                {
                    return "";
                }
                byte[] toEncodeAsBytes = FromHex(HexValues);
                return System.Text.Encoding.ASCII.GetString(toEncodeAsBytes);
            }
            catch
            {
                return "";
            }
        }
        private static byte[] FromHex(string hex)
        {
            hex = hex.Replace("-", "");
            byte[] raw = new byte[hex.Length / 2];
            for (int i = 0; i < raw.Length; i++)
            {
                raw[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return raw;
        }
        public string ToAsciiHexString(string AsciiValue)
        {
            try
            {
                if (AsciiValue.Length == 0)
                {
                    return ""; 
                }
                string stringToConvert = AsciiValue;
                string resultString = BitConverter.ToString(System.Text.Encoding.ASCII.GetBytes(stringToConvert));
                resultString = resultString.ToUpper();
                //what if we get a 1 digit hex number?
                string endChar = "-";
                if(resultString.Contains(endChar))
                {
                    StringBuilder sb = new StringBuilder("");
                    string[] SA = resultString.Split(endChar[0]);
                    for (int N = 0; N < SA.Length; N++)
                    {
                        if(SA[N].Length == 1)
                        {
                            SA[N] = SA[N].PadLeft(2, '0');
                        }
                        if (N == 0)
                        {
                            sb.Append(SA[N]);
                        }
                        else
                        {
                            sb.Append(endChar + SA[N]);
                        }
                    }
                    resultString = sb.ToString();
                }
                return resultString;
            }
            catch
            {
                return "";
            }
        }
        public string DoubleQuote
        {
            get
            {
                if(_DoubleQuote.Length == 0)
                {
                    _DoubleQuote = this.FromAsciiHexString("34");
                }

                return _DoubleQuote;
            }
        }
        public string DQuote(string strToQuote)
        {
            StringBuilder sb = new StringBuilder(this.DoubleQuote);
            if (!String.IsNullOrEmpty(strToQuote))
            {
                string replStr = this.Replace(strToQuote, this.DoubleQuote, this.DoubleQuote + this.DoubleQuote);
                sb.Append(replStr);
            }
            sb.Append(this.DoubleQuote);
            return sb.ToString();
        }
        public string SQuote(string strToQuote)
        {
            StringBuilder sb = new StringBuilder("'");
            if (!String.IsNullOrEmpty(strToQuote))
            {
                string replStr = this.Replace(strToQuote, "'", "''");
#if MYSQL
                // MySQL reads a backslash in a literal as an escape (HL7's ^~\& would lose it).
                replStr = replStr.Replace("\\", "\\\\");
#endif
                sb.Append(replStr);
            }
            sb.Append("'");
            return sb.ToString();
        }
        public string Mid(string strSource,
                            int iStart,
                            int iLength)
        {
            if ((strSource.Length < iStart) ||
                (iStart <= 0) ||
                (iLength <= 0))
            {
                return "";
            }
            if (strSource.Length < (iStart + iLength))
            {
                return this.Mid(strSource, iStart);
            }
            return strSource.Substring((iStart - 1), iLength);
        }
        public string Mid(string strSource,
                            int iStart)
        {
            if (strSource.Length < iStart)
            {
                return "";
            }
            return strSource.Substring((iStart - 1));
        }
        public bool ScramFile(string fileName, HTProcessLog fileValue)
        {
            return this.ScramFile(fileName, fileValue.ToString());
        }
        public bool ScramFile(string fileName, StringBuilder fileValue)
        {
            return this.ScramFile(fileName, fileValue.ToString());
        }
        public bool ScramFile(string fileName, System.Collections.Generic.List<string> fileValue)
        {
            StringBuilder sb = new StringBuilder("");
            for (int N = 0; N < fileValue.Count; N++)
            {
                sb.AppendLine(fileValue[N]);
            }
            return this.ScramFile(fileName, sb.ToString());
        }
        public bool ScramFile(string fileName, string fileValue)
        {
            try
            {
                string workName = fileName;
                if (!fileName.Contains(UltraPortSQLObjects.UsefulStrings.folderSeparator))
                {
                    workName = this.ApplicationPath() + fileName;
                }
                if (File.Exists(workName))
                {
                    File.Delete(workName);
                }
                File.WriteAllText(workName, fileValue);
                return true;
            }
            catch
            {
                return false;
            }
        }
        public int InStr(int startingIndex,
                            string strToSearch,
                            string sVal,
                            bool binaryComare = false )
        {
            try
            {
                int retVal;
                if (!binaryComare)
                {
                    retVal = strToSearch.ToUpper().IndexOf(sVal.ToUpper(), (startingIndex - 1));
                }
                else
                {
                    retVal = strToSearch.IndexOf(sVal, (startingIndex - 1));
                }
                if (retVal < 0)
                {
                    return 0;
                }
                return (retVal + 1);
            }
            catch
            {
                return 0;
            }
        }
        public int InStr(string strToSearch,
                            string sVal,
                            bool binaryComare = false)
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
                return (retVal + 1);
            }
            catch
            {
                return 0;
            }
        }
        public void BlockAndWaitFor(int milliseconds)
        {
            using (var signal = new ManualResetEvent(false))
                signal.WaitOne(milliseconds);
        }
        public string Replace(string source,
                                string findStr,
                                string replaceStr)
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
        public string Replace(string source, VBReplaceItems oReplaceItems)
        {
            try
            {
                string newStr = source;
                foreach(VBReplaceItem oRep in oReplaceItems.Items)
                {
                    newStr = newStr.Replace(oRep.FindStr, oRep.ReplaceStr);
                }
                return newStr;
            }
            catch
            {
                return source;
            }
        }
        public string Replace(string source,
                                VBReplaceItem oReplace)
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
    }
}
