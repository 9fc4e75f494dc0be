using System;
using System.Text;

namespace SchemaEngineAPI
{
    /// <summary>
    /// Contains the bytes useful for encoding and decoding HL7 messages
    /// </summary>
    public class HL7MessageEncoder
    {
        internal VBSFunctions oVB;

        /// <summary>
        /// Clears any existing errors with this object.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }
        /// <summary>
        /// Boolean - True if there are errors in the properties of the object. False if no errors.
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set
            {
                // do nothing;
            }
        }

        /// <summary>
        /// The last error associated with operations performed by this object.
        /// </summary>
        public string LastError
        {
            get
            {
                return LastException.ExceptionMessage;
            }
        }
        /*--------------------Public methods------------------------*/
        /// <summary>
        /// The encoding char as SBracket(ANSI) where ANSI = componentdelimiter repeatdelimiter escapedelimiter subcomponentdelimiter
        /// </summary>
        public string ANSIEncodingCharacters
        {
            get
            {
                string s = "";
                s += this.DefaultComponentDelimiter;
                s += this.DefaultRepeatDelimiter;
                s += this.DefaultEscapeDelimiter;
                s += this.DefaultSubComponentDelimiter;
                return s;
            }
        }
        /// <summary>
        /// The encoding char as SBracket(AppEncoder) where ANSI = componentdelimiter repeatdelimiter escapedelimiter subcomponentdelimiter
        /// </summary>
        public string EncodingCharacters
        {
            get
            {
                string s = "";
                s += this.ComponentDelimiter;
                s += this.RepeatDelimiter;
                s += this.EscapeDelimiter;
                s += this.SubComponentDelimiter;
                return s;
            }
        }
        /*-------------------Public Variables----------------------*/
        /// <summary>
        /// Boolean - True if the parsers should automatically include BOM and EOM character(s). False if they should not.
        /// </summary>
        public bool IncludeBOMEOM { get; set; }
        /// <summary>
        /// Boolean - True if the Serializer should end all function codes with a FieldDelimiter. False if it should not.
        /// </summary>
        public bool EndAllSegmentsWithFieldDelimiter { get; set; }
        /// <summary>
        /// Boolean - True if the Serializer should end the last segment with a SegmentDelimiter that does not have any fields coached with it.
        /// </summary>
        public bool EndLastSegmentWithSegmentDelimiter { get; set; } = true;
        /// <summary>
        /// The actual ASC II String used for BOM
        /// </summary>
        public string BOM { get; set; }
        /// <summary>
        /// The actual ASC II String used for EOM
        /// </summary>
        public string EOM { get; set; }
        /// <summary>
        /// The actual ASC II String used for SegmentDelimiter
        /// </summary>
        public string SegmentDelimiter { get; set; }
        /// <summary>
        /// The actual ASC II String used for ComponentDelimiter
        /// </summary>
        public string ComponentDelimiter { get; set; }
        /// <summary>
        /// The actual ASC II String used for SubComponentDelimiter
        /// </summary>
        public string SubComponentDelimiter { get; set; }
        /// <summary>
        /// The actual ASC II String used for RepeatDelimiter
        /// </summary>
        public string RepeatDelimiter { get; set; }
        /// <summary>
        /// The actual ASC II String used for FieldDelimiter
        /// </summary>
        public string FieldDelimiter { get; set; }
        /// <summary>
        /// The actual ASC II String used for EscapeDelimiter
        /// </summary>
        public string EscapeDelimiter { get; set; }
        /*-----------------Defaults--------------------------*/
        /// <summary>
        /// The 'Standard' ASC II String used for BOM
        /// </summary>
        public string DefaultBOM { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for EOM
        /// </summary>
        public string DefaultEOM { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for SegmentDelimiter
        /// </summary>
        public string DefaultSegmentDelimiter { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for FieldDelimiter
        /// </summary>
        public string DefaultFieldDelimiter { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for ComponentDelimiter
        /// </summary>
        public string DefaultComponentDelimiter { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for SubComponentDelimiter
        /// </summary>
        public string DefaultSubComponentDelimiter { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for RepeatDelimiter
        /// </summary>
        public string DefaultRepeatDelimiter { get; internal set; }
        /// <summary>
        /// The 'Standard' ASC II String used for EscapeDelimiter
        /// </summary>
        public string DefaultEscapeDelimiter { get; internal set; }

        public APIException LastException { get; private set; } = new APIException();

        private string HexBackSlash = "5C";

        /// <summary>
        /// Conbstructor
        /// </summary>
        public HL7MessageEncoder()
        {
            this.oVB = new VBSFunctions();
            this.InitializeMe();
        }
        /// <summary>
        /// Deep Copy Constructor
        /// </summary>
        /// <param name="sourceEncoder"></param>
        public HL7MessageEncoder(HL7MessageEncoder sourceEncoder)
        {
            this.oVB = sourceEncoder.oVB;
            this.InitializeMe(sourceEncoder);
        }
        internal HL7MessageEncoder(APIKeyReader oKey)
        {
            this.oVB = oKey.oVB;
            this.InitializeMe();
        }

        /// <summary>
        /// Deep copy Constructor
        /// </summary>
        /// <param name="sourceEncoder"></param>
        private void InitializeMe(HL7MessageEncoder sourceEncoder)
        {
            this.IncludeBOMEOM = sourceEncoder.IncludeBOMEOM;
            this.EndAllSegmentsWithFieldDelimiter = sourceEncoder.EndAllSegmentsWithFieldDelimiter;
            this.EndLastSegmentWithSegmentDelimiter = sourceEncoder.EndLastSegmentWithSegmentDelimiter;

            this.DefaultBOM = sourceEncoder.DefaultBOM;
            this.DefaultEOM = sourceEncoder.DefaultEOM;
            this.DefaultSegmentDelimiter = sourceEncoder.DefaultSegmentDelimiter;
            this.DefaultRepeatDelimiter = sourceEncoder.DefaultRepeatDelimiter;
            this.DefaultFieldDelimiter = sourceEncoder.DefaultFieldDelimiter;
            this.DefaultComponentDelimiter = sourceEncoder.DefaultComponentDelimiter;
            this.DefaultSubComponentDelimiter = sourceEncoder.DefaultSubComponentDelimiter;
            this.DefaultEscapeDelimiter = sourceEncoder.DefaultEscapeDelimiter;

            this.BOM = sourceEncoder.BOM;
            this.EOM = sourceEncoder.EOM;
            this.SegmentDelimiter = sourceEncoder.SegmentDelimiter;
            this.FieldDelimiter = sourceEncoder.FieldDelimiter;
            this.ComponentDelimiter = sourceEncoder.ComponentDelimiter;
            this.SubComponentDelimiter = sourceEncoder.SubComponentDelimiter;
            this.EscapeDelimiter = sourceEncoder.EscapeDelimiter;
            this.RepeatDelimiter = sourceEncoder.RepeatDelimiter;
        }
        /// <summary>
        /// Initialize Me standard Constructor
        /// </summary>
        private void InitializeMe()
        {
            this.IncludeBOMEOM = false;
            this.EndAllSegmentsWithFieldDelimiter = false;
            this.EndLastSegmentWithSegmentDelimiter = true;
            this.DefaultBOM = this.oVB.FromAsciiHexString("0B");
            this.DefaultEOM = this.oVB.FromAsciiHexString("1C-0D");
            this.DefaultSegmentDelimiter = this.oVB.FromAsciiHexString("0D");
            this.DefaultRepeatDelimiter = this.oVB.FromAsciiHexString("7E");
            this.DefaultFieldDelimiter = this.oVB.FromAsciiHexString("7C");
            this.DefaultComponentDelimiter = this.oVB.FromAsciiHexString("5E");
            this.DefaultSubComponentDelimiter = this.oVB.FromAsciiHexString("26");
            this.DefaultEscapeDelimiter = this.oVB.FromAsciiHexString(this.HexBackSlash);

            this.BOM = this.DefaultBOM;
            this.EOM = this.DefaultEOM;
            this.SegmentDelimiter = this.DefaultSegmentDelimiter;
            this.FieldDelimiter = this.DefaultFieldDelimiter;
            this.RepeatDelimiter = this.DefaultRepeatDelimiter;
            this.ComponentDelimiter = this.DefaultComponentDelimiter;
            this.EscapeDelimiter = this.DefaultEscapeDelimiter;
            this.SubComponentDelimiter = this.DefaultSubComponentDelimiter;
        }

        /// <summary>
        /// Resets the object to ANSI standard
        /// </summary>
        public void ResetToANSI()
        {
            this.ClearErrors();
            this.InitializeMe();
        }
        /// <summary>
        /// Tells the encoder what 4 encoding characters to use <for>Component Repeat Escape SubComponent</for>. (Field Delimiter is not considered an encoding character)
        /// </summary>
        /// <param name="encodingChars"></param>
        /// <returns></returns>
        public bool SetEncodingCharacters(string encodingChars)
        {
            try
            {
                if (string.IsNullOrEmpty(encodingChars))
                {
                    this.LastException.SetException("Invalid Encoding Characters. Must be 4 characters.");
                    return false;
                }
                else if (encodingChars.Length != 4)
                {
                    this.LastException.SetException("Invalid Encoding Characters. Must be 4 characters.");
                    return false;
                }
                this.ComponentDelimiter = this.oVB.Mid(encodingChars, 1, 1);
                this.RepeatDelimiter = this.oVB.Mid(encodingChars, 2, 1);
                this.EscapeDelimiter = this.oVB.Mid(encodingChars, 3, 1);
                this.SubComponentDelimiter = this.oVB.Mid(encodingChars, 4, 1);
                return this.Validate();
            }
            catch (Exception ex)
            {
                this.LastException.SetException(ex.Message, "SetEncodingCharacters()", 400123);
                return false;
            }
        }
        /// <summary>
        /// Checks to see of the encoder delimiters do not duplicate each other and therefore can be used as a legit message parser.
        /// </summary>
        /// <returns></returns>
        public bool Validate()
        {
            this.ClearErrors();
            if (this.IsANSI())
            {
                return true;
            }
            string s = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (this.oVB.IsAlphaNumeric(s, " "))
            {
                this.LastException.SetException("Your encoder characters must NOT be Alpha-Numeric characters OR a SPACE", "Validate()");
                return false;
            }
            if ((this.EncodingCharacters + this.FieldDelimiter).Length != 5)
            {
                this.LastException.SetException("All of your EncodingCharacters + FieldDelimiter must be exactly 1 character.", "Validate()");
                return false;
            }

            s = this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.BOM))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [BOM]", "Validate()");
                return false;
            }

            s = this.BOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.EOM))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [EOM]", "Validate()");
                return false;
            }

            s = this.BOM + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.SegmentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [SegmentDelimiter]", "Validate()");
                return false;
            }

            s = this.BOM + this.EOM + this.SegmentDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.FieldDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [FieldDelimiter]", "Validate()");
                return false;
            }

            s = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.RepeatDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [RepeatDelimiter]", "Validate()");
                return false;
            }

            s = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.ComponentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [ComponentDelimiter]", "Validate()");
                return false;
            }

            s = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.EscapeDelimiter;
            if (s.Contains(this.SubComponentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [SubComponentDelimiter]", "Validate()");
                return false;
            }

            s = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter;
            if (s.Contains(this.EscapeDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [EscapeDelimiter]", "Validate()");
                return false;
            }

            return true;
        }
        /// <summary>
        /// If the Encoding Characters + FieldDelim are ANSI standard for HL7 - this returns TRUE
        /// </summary>
        /// <returns></returns>
        public bool IsANSI()
        {
            string ansi = this.DefaultBOM + this.DefaultEOM + this.DefaultSegmentDelimiter + this.DefaultFieldDelimiter + this.DefaultRepeatDelimiter + this.DefaultComponentDelimiter
                + this.DefaultSubComponentDelimiter + this.DefaultEscapeDelimiter;
            string curr = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter
                + this.EscapeDelimiter;
            if (curr != ansi)
                return false;
            return true;
        }
        /// <summary>
        /// Creates a copy of this object
        /// </summary>
        /// <returns></returns>
        public HL7MessageEncoder Copy()
        {
            return new HL7MessageEncoder(this);
        }
        /// <summary>
        /// Creates a text string containing ALL the properties of the encoder
        /// </summary>
        /// <returns></returns>
        public string Report()
        {
            StringBuilder s = new StringBuilder("");
            try
            {
                s.AppendLine("--HL7 Message Encoder--");
                s.AppendLine("Is ANSI Standard: " + this.oVB.YesNo(this.IsANSI()));
                if (this.Validate())
                {
                    s.AppendLine("Encoder is Valid: Yes");
                }
                else
                {
                    s.AppendLine("Encoder is Valid: NO! LastError = " + this.oVB.SBracket(this.LastError));
                }
                s.AppendLine("-HEX Values-");
                s.AppendLine("Begin Message (BOM): " + this.oVB.SBracket(" " + this.oVB.ToAsciiHexString(this.BOM) + " "));
                s.AppendLine("End Message (EOM): " + this.oVB.SBracket(" " + this.oVB.ToAsciiHexString(this.EOM) + " "));
                s.AppendLine("Segment Delimiter (SOM): " + this.oVB.SBracket(" " + this.oVB.ToAsciiHexString(this.SegmentDelimiter) + " "));
                s.AppendLine("-End HEX Values-");
                s.AppendLine("Field Delimiter: [ " + this.FieldDelimiter + " ]");
                s.AppendLine("Component Delimiter: [ " + this.ComponentDelimiter + " ]");
                s.AppendLine("Repeat Delimiter: [ " + this.RepeatDelimiter + " ]");
                s.AppendLine("Escape Delimiter: [ " + this.EscapeDelimiter + " ]");
                s.AppendLine("Sub-Component Delimiter: [ " + this.SubComponentDelimiter + " ]");
                return s.ToString();
            }
            catch (Exception ex)
            {
                s.AppendLine("System Exception: " + ex.Message);
                return s.ToString();
            }
        }
    }
}
