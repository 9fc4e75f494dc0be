using System;

namespace UltraPortMySQLOdbcObjects {
    /// <summary>
    /// Converts between DateTime and HL7 date strings. Every way of setting DateValue rebuilds all
    /// cached HL7 strings, and sets Converted.
    /// </summary>
    public class HL7DateConverter {
        private readonly VBFunctions oVB;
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

        public string LastError {
            get {
                return LastException.ExceptionMessage;
            }
        }
        public HTException LastException { get; private set; } = new HTException();
        private string _stringValue = "";
        private string _hl7DateString = "";
        private string _hl7DateTimeString = "";
        private string _hl7DateTimeStringMinute = "";
        private string _hl7LongDateTimeString = "";
        /// <summary>
        /// Starts as the time of construction, so a converter that never parses successfully still
        /// reports that moment.
        /// </summary>
        private DateTime _dateValue = DateTime.Now;

        /// <summary>
        /// The offset in effect at DateValue is used, so daylight saving time is applied.
        /// UTC-5 gives "-0500" and UTC+5:30 gives "+0530", with the sign added
        /// by hand.
        /// </summary>
        public string HL7TimeZoneOffset {
            get {
                //Returns The Timezone Offset From UTC. Formatted As: -0500
                TimeSpan tSpan = TimeZoneInfo.Local.GetUtcOffset(_dateValue);
                string sSign = "-";
                if (tSpan.TotalMinutes >= 0) {
                    sSign = "+";
                }
                return String.Format("{0}{1:00}{2:00}", sSign, Math.Abs(tSpan.Hours), Math.Abs(tSpan.Minutes));
            }
        }
        internal HL7DateConverter(SQLSchemaAPIKey oKey) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    SQLSchemaAPIKey
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-04-07 10h48m16s]
            //!******************************************************************
            oVB = oKey.oVB;
            DateValue = DateTime.Now;
        }

        internal HL7DateConverter(SQLSchemaAPIKey oKey, DateTime dateValue) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    SQLSchemaAPIKey, DateTime
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-04-07 10h48m16s]
            //!******************************************************************
            oVB = oKey.oVB;
            DateValue = dateValue;
        }
        public HL7DateConverter() {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    None
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-04-07 10h48m16s]
            //!******************************************************************
            oVB = new VBFunctions();
            DateValue = DateTime.Now;
        }

        public HL7DateConverter(DateTime dateValue) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    DateTime
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            oVB = new VBFunctions();
            DateValue = dateValue;
        }

        public HL7DateConverter(string hl7DateString) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    String
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            oVB = new VBFunctions();
            // This stores the raw text in _hl7DateString, and CarveOutDateString below is given
            // the same text.
            _hl7DateString = hl7DateString;

            //Reset To Current Datetime Since Empty...
            if (hl7DateString.Length == 0) {
                DateValue = DateTime.Now;
                return;
            }

            string s = CarveOutDateString(hl7DateString);
            if (s.Length == 0) {
                return;
            }
            ConvertToDate(hl7DateString);
        }

        internal HL7DateConverter(VBFunctions ovb) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    VBFunctions
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            oVB = ovb;
            DateValue = DateTime.Now;
        }

        internal HL7DateConverter(DateTime dateValue, VBFunctions ovb) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    DateTime, VBFunctions
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            oVB = ovb;
            DateValue = dateValue;
        }

        internal HL7DateConverter(string hl7DateString, VBFunctions ovb) {
            //!*******************************************************************
            //!  HL7DateConverter
            //!  Function:  Constructor
            //!
            //!  Inputs:    String, VBFunctions
            //!  Returns:   None
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            oVB = ovb;
            _hl7DateString = hl7DateString;

            //Reset To Current Datetime Since Empty...
            if (hl7DateString.Length == 0) {
                DateValue = DateTime.Now;
                return;
            }

            string s = CarveOutDateString(hl7DateString);
            if (s.Length == 0) {
                return;
            }
            ConvertToDate(hl7DateString);
        }

        /// <summary>
        /// The source string is replaced by the 17-digit yyyyMMddHHmmssfff form, so later carving
        /// works on that text and not on the original input.
        /// </summary>
        internal bool ConvertToStrings(DateTime DateValueToConvert) {
            //!*******************************************************************
            //!  ConvertToStrings
            //!  Function:  Calculates Appropriate HL7 Values Of Desired Datetime
            //!             Sets Converted Boolean When Complete
            //!
            //!  Inputs:    DateValueToConvert
            //!  Returns:   Boolean
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            _dateValue = DateValueToConvert;
            _stringValue = DateValue.ToString("yyyyMMddHHmmssfff");

            _hl7DateString = DateValue.ToString("yyyyMMdd");
            string sTZ = HL7TimeZoneOffset;

            // Minute precision always writes seconds as "00". Each full form is 14 digits, or 14
            // digits, a point and 3, plus the 5-character offset, for example 19 characters at
            // seconds precision.
            _hl7DateTimeStringMinute = DateValue.ToString("yyyyMMddHHmm") + "00" + sTZ;
            _hl7DateTimeString = DateValue.ToString("yyyyMMddHHmmss") + sTZ;
            _hl7LongDateTimeString = DateValue.ToString("yyyyMMddHHmmss.fff") + sTZ;

            Converted = true;
            return Converted;
        }

        public bool Converted { get; private set; } = false;

        internal string CarveOutDateString(string sValueToConvert) {
            //!*******************************************************************
            //!  CarveOutDateString
            //!  Function:  Returns Truncated SubSet Of DateString Being Processed
            //!             Properly Encapsulates 'Date' Values Between HL7 Timezone
            //!             Identifiers '+', '.', '-'
            //!
            //!  Inputs:    sValueToConvert
            //!  Returns:   String
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            _stringValue = sValueToConvert;
            return CarveOutDateString();
        }
        /// <summary>
        /// The text is cut at '+' or '-', kept to at most 14 characters, and refused below 8. The
        /// result is a text form that DateTime.TryParse can read.
        /// </summary>
        internal string CarveOutDateString() {
            //!*******************************************************************
            //!  CarveOutDateString
            //!  Function:  Returns Truncated SubSet Of DateString Being Processed
            //!             Properly Encapsulates 'Date' Values Between HL7 Timezone
            //!             Identifiers '+', '.', '-' - Uses _StringValue, Which Is The
            //!             Passed Date Not Yet Converted
            //!
            //!  Inputs:    None
            //!  Returns:   String
            //!
            //!  Revisions:
            //!             [2022-10-15 01h00m41s]
            //!           Undocking For UP64 Multi-Station IT It
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************

            try {
                // Converted is reset before carving and is never set back to true here, so only a
                // later DateValue assignment restores it.
                Converted = false;
                string s = _stringValue;

                int i = oVB.InStr(s, "+", false);
                if (i > 0) {
                    s = oVB.Mid(s, 1, i - 1);
                }
                i = oVB.InStr(s, "-", false);
                if (i > 0) {
                    s = oVB.Mid(s, 1, i - 1);
                }

                if (s.Length > 14) {
                    s = oVB.Mid(s, 1, 14);
                }

                if (s.Length < 8) {
                    return "";
                }

                string dtStr = "";
                // Only lengths 14 and 12 keep the time of day. Any length from 8 to 13 other than
                // 12 keeps only the date, so YYYYMMDDHH loses its hour.
                switch (s.Length) {
                    case 14:
                        //Known Format, From HL7 Listing. I.E. YYYYMMDDHHMMSS
                        dtStr = oVB.Mid(s, 1, 4) + "-" + oVB.Mid(s, 5, 2) + "-" + oVB.Mid(s, 7, 2) + " " + oVB.Mid(s, 9, 2) + ":" + oVB.Mid(s, 11, 2) + ":" + oVB.Mid(s, 13, 2);
                        break;
                    case 12:
                        //Known Format, From HL7 Listing. I.E. YYYYMMDDHHMM
                        dtStr = oVB.Mid(s, 1, 4) + "-" + oVB.Mid(s, 5, 2) + "-" + oVB.Mid(s, 7, 2) + " " + oVB.Mid(s, 9, 2) + ":" + oVB.Mid(s, 11, 2) + ":00";
                        break;
                    default:
                        //Known Format, From HL7 Listing. I.E. YYYYMMDD
                        dtStr = oVB.Mid(s, 1, 4) + "-" + oVB.Mid(s, 5, 2) + "-" + oVB.Mid(s, 7, 2);
                        break;
                }
                return dtStr;
            } catch (Exception e) {
                LastException.SetException(e.Message, "ConvertHL7DateString()", 33100);
                return "";
            }
        }

        public bool ConvertHL7DateString(string StringValueToConvert) {
            return ConvertToDate(StringValueToConvert);
        }
        /// <summary>
        /// Error 31004 means the input is under 8 characters. Error 31005 means carving or parsing
        /// failed. In both cases DateValue and the cached strings stay as they were.
        /// </summary>
        internal bool ConvertToDate(string StringValueToConvert) {
            //!*******************************************************************
            //!  ConvertToDate
            //!  Function:  Calculates Appropriate HL7 Values Of Desired Datetime
            //!             Sets Converted Boolean When Complete
            //!
            //!  Inputs:    StringValueToConvert
            //!  Returns:   Boolean
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            ClearErrors();

            try {
                Converted = false;

                if (StringValueToConvert.Length < 8) {
                    LastException.SetException($"Invalid DateString Parameter [{StringValueToConvert}]", "ConvertToDate()", 31004);
                    return false;
                }
                string dtStr = CarveOutDateString(StringValueToConvert);
                if (dtStr.Length == 0) {
                    LastException.SetException($"Invalid DateString Parameter [{StringValueToConvert}]", "ConvertToDate()", 31005);
                    return false;
                }

                // TryParse follows the current culture's rules. The dash-separated year-first form
                // is used because it is read the same way across cultures.
                if (!DateTime.TryParse(dtStr, out DateTime oDate)) {
                    LastException.SetException($"Invalid DateString Parameter [{StringValueToConvert}]", "ConvertToDate()", 31005);
                    return false;
                }
                // Assigning DateValue is what sets Converted to true, which is why the next line
                // returns Converted.
                DateValue = oDate;

                return Converted;
            } catch (Exception e) {
                LastException.SetException(e.Message, "ConvertToDate()", 31003);
                return false;
            }
        }

        /// <summary>
        /// The setter always runs ConvertToStrings, so assigning a value keeps every cached HL7
        /// string in step with it.
        /// </summary>
        public DateTime DateValue {
            get {
                //!*******************************************************************
                //!  DateValue
                //!  Function:  Get Value
                //!
                //!  Inputs:    None
                //!  Returns:   Datetime
                //!
                //!  Revisions:
                //!             [2021-04-07 10h48m16s]
                //!           Rectified HL7 Date And Time Issues With UTC Helpers
                //!              Many Hours Lost Over This!!!
                //!             [2020-10-24 12h00m53s]
                //!           Initialized[2020-10-24 12h00m53s]
                //!******************************************************************
                return _dateValue;
            }

            set {
                //!*******************************************************************
                //!  DateValue
                //!  Function:  Let Value
                //!
                //!  Inputs:    DateTime
                //!  Returns:   None
                //!
                //!  Revisions:
                //!             [2021-04-07 10h48m16s]
                //!           Rectified HL7 Date And Time Issues With UTC Helpers
                //!              Many Hours Lost Over This!!!
                //!             [2020-10-24 12h00m53s]
                //!           Initialized[2020-10-24 12h00m53s]
                //!******************************************************************
                ConvertToStrings(value);
            }
        }

        public string HL7Value(HL7DateTimePrecision enumPrecision = HL7DateTimePrecision.enSeconds) {
            //!*******************************************************************
            //!  HL7Value
            //!  Function:  Returns The Date And Time In Purely HL7 Format
            //!
            //!  Inputs:    DataTypePrecision
            //!  Returns:   String
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            if (!Converted) {
                // Returns an empty string, not an error, when no value has been converted.
                return "";
            }

            switch (enumPrecision) {
                case HL7DateTimePrecision.enSeconds:
                    return _hl7DateTimeString;
                case HL7DateTimePrecision.enMinute:
                    return _hl7DateTimeStringMinute;
                case HL7DateTimePrecision.enDay:
                    return _hl7DateString;
                case HL7DateTimePrecision.enMilliseconds:
                    return _hl7LongDateTimeString;
                // Reached only for an enum value outside the four handled ones. It records error
                // 500123.
                default:
                    LastException.SetException($"Unhandled precision error!", "HL7Value()", 500123);
                    return "";
            }
        }

        /// <summary>
        /// This replaces the stored DateValue and every cached string before formatting, so the
        /// converter keeps the date passed in here.
        /// </summary>
        public string HL7Value(DateTime dateValueToConvert, HL7DateTimePrecision enumPrecision = HL7DateTimePrecision.enSeconds) {
            //!*******************************************************************
            //!  HL7Value
            //!  Function:  Returns The Date And Time In Purely HL7 Format
            //!
            //!  Inputs:    DateTime, DataTypePrecision
            //!  Returns:   String
            //!
            //!  Revisions:
            //!             [2021-04-07 10h48m16s]
            //!           Rectified HL7 Date And Time Issues With UTC Helpers
            //!              Many Hours Lost Over This!!!
            //!             [2020-10-24 12h00m53s]
            //!           Initialized[2020-10-24 12h00m53s]
            //!******************************************************************
            DateValue = dateValueToConvert;
            if (!Converted) {
                return "";
            }

            switch (enumPrecision) {
                case HL7DateTimePrecision.enSeconds:
                    return _hl7DateTimeString;
                case HL7DateTimePrecision.enMinute:
                    return _hl7DateTimeStringMinute;
                case HL7DateTimePrecision.enDay:
                    return _hl7DateString;
                case HL7DateTimePrecision.enMilliseconds:
                    return _hl7LongDateTimeString;
                default:
                    LastException.SetException($"Unhandled precision error!", "HL7Value()", 500123);
                    return "";
            }
        }
    }
}
