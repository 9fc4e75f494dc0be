namespace UltraPortMySQLOdbcObjects
{
    using System.Text;
    using System;


    /// <summary>
    /// Holds HL7 message delimiters: a default ANSI set built from fixed hex values, plus current
    /// values that may be changed and checked with Validate.
    /// </summary>
    public class HL7MessageEncoder
    {
        internal VBFunctions oVB;
        #region "Error and Exception Handling"
        /// <summary>
        /// Clears LastError and resets error status.
        /// </summary>
        public void ClearErrors()
        {
            this.LastException.Clear();
        }
        /// <summary>
        /// Returns False unless there is an active error condidtion.
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set { }
        }

        /// <summary>
        /// Returns the current HL7Exception Message.
        /// </summary>
        public string LastError
        {
            get
            {
                return this.LastException.ExceptionMessage;
            }
        }
        /// <summary>
        /// Your last HL7 exception.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        #endregion

        public string ANSIEncodingCharacters
        {
            get
            {
                // These are built from the Default values, not the current ones, and are always in
                // the order component, repeat, escape, subcomponent.
                return this.DefaultComponentDelimiter + this.DefaultRepeatDelimiter + this.DefaultEscapeDelimiter + this.DefaultSubComponentDelimiter;
            }
        }

        public string EncodingCharacters
        {
            get
            {
                // This is the current set in MSH-2 order (component, repeat, escape,
                // subcomponent); SetEncodingCharacters reads its input in the same order.
                return this.ComponentDelimiter + this.RepeatDelimiter + this.EscapeDelimiter + this.SubComponentDelimiter;
            }
        }


        #region "New Hospitals Methods"

        public bool IncludeBOMEOM { get; set; } = false;   // set to true to include Begin Of Message ([BOM]), and End Of Message ([EOM]) markers.


        /// <summary>
        /// Keeping False for now.
        /// </summary>
        public bool EndAllSegmentsWithFieldDelimiter { get; set; } = false;    // all segments often have a trailing field delimiter - not just last ones



        public bool EndLastSegmentWithSegmentDelimiter { get; set; } = true;
        public string BOM { get; set; }
        public string EOM { get; set; }
        public string SegmentDelimiter { get; set; }
        public string ComponentDelimiter { get; set; }
        public string SubComponentDelimiter { get; set; }
        public string RepeatDelimiter { get; set; }
        public string FieldDelimiter { get; set; }
        public string EscapeDelimiter { get; set; }

        public string DefaultBOM { get; internal set; }
        public string DefaultEOM { get; internal set; }
        public string DefaultSegmentDelimiter { get; internal set; }
        public string DefaultFieldDelimiter { get; internal set; }
        public string DefaultComponentDelimiter { get; internal set; }
        public string DefaultSubComponentDelimiter { get; internal set; }
        public string DefaultRepeatDelimiter { get; internal set; }
        public string DefaultEscapeDelimiter { get; internal set; }
        #endregion

        string HexBackSlash = "5C";



        /// <summary>
        /// Constructs a new HL7 encoding object based on HL7 specifications
        ///  - NewLine == CR == DEC 13 = [HEX 0D]
        /// -- BOM == 0B ([HEX 0B])  
        /// -- EOM == 1C-0D  ([HEX 1C/CR])
        /// -- Field Delimiter  // |
        /// -- Repeat Delimiter // ~
        /// -- Component Delimiter // ^
        /// -- Sub-Component Delimiter // &
        /// -- Escape Delimiter // \
        /// </summary>
        public HL7MessageEncoder()
        {
            oVB = new VBFunctions();
            InitializeMe();
        }

        /// <summary>
        /// Clones the provided HL7 encoder with explicit new object references for each property.
        /// </summary>
        /// <param name="sourceEncoder"></param>
        public HL7MessageEncoder(HL7MessageEncoder sourceEncoder)
        {
            // The oVB helper object is shared with the source, not copied; all delimiter strings
            // are copied by reference, which is fine because strings are immutable.
            oVB = sourceEncoder.oVB;
            InitializeMe(sourceEncoder);
        }


        // NEW USED FOR SQL NOW.
        internal HL7MessageEncoder(SQLSchemaAPIKey oKey)
        {
            // The helper object comes from the key, so encoders made through the key share it.
            oVB = oKey.oVB;
            InitializeMe();
        }

        /// <summary>
        /// Initializes a copy of another encoder (Clone) with the properties
        /// provided by the source encoder.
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
        /// Initializes/Builds a new standard ANSI HL7 encoder to provide delimiter encoding.
        /// </summary>
        private void InitializeMe()
        {
            this.IncludeBOMEOM = false;
            this.EndAllSegmentsWithFieldDelimiter = false;
            this.EndLastSegmentWithSegmentDelimiter = true;


            // Build Default Encoding Objects
            this.DefaultBOM = oVB.FromAsciiHexString("0B");
            // EOM is two characters, so it fails the one-character rule Validate applies to field
            // and encoding delimiters. BOM and EOM are only checked for repeats.
            this.DefaultEOM = oVB.FromAsciiHexString("1C-0D");
            this.DefaultSegmentDelimiter = oVB.FromAsciiHexString("0D");
            this.DefaultRepeatDelimiter = oVB.FromAsciiHexString("7E");
            this.DefaultFieldDelimiter = oVB.FromAsciiHexString("7C");
            this.DefaultComponentDelimiter = oVB.FromAsciiHexString("5E");
            this.DefaultSubComponentDelimiter = oVB.FromAsciiHexString("26");
            this.DefaultEscapeDelimiter = oVB.FromAsciiHexString(this.HexBackSlash);

            // Set all encoders to Defaults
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
        /// Resets the HL7 Encoding object to the current US ANSI standard
        ///   - Only for segment and field delimiters.
        /// </summary>
        public void ResetToANSI()
        {
            ClearErrors();
            // InitializeMe also resets IncludeBOMEOM and both segment-ending flags, not just the
            // delimiters.
            this.InitializeMe();  // return to defaults.

        }




        /// <summary>
        /// Sets an unusual encoding in HL7 messages [Advanced Usage only]
        /// </summary>
        /// <param name="encodingChars"> 4 Sequential Encoding Characters. </param>
        /// <returns></returns>
        public bool SetEncodingCharacters(string encodingChars)
        {
            try
            {                
                if (string.IsNullOrEmpty(encodingChars))
                {
                    LastException.SetException("Invalid Encoding Characters. Must be 4 characters.");
                    return false;
                }
                if (encodingChars.Length != 4)
                {
                    LastException.SetException("Invalid Encoding Characters. Must be 4 characters.");
                    return false;
                }
                // Characters are taken in MSH-2 order: position 1 is component, 2 repeat, 3
                // escape, 4 subcomponent. The new values stay set even if Validate then rejects
                // them.
                this.ComponentDelimiter = oVB.Mid(encodingChars, 1, 1);
                this.RepeatDelimiter = oVB.Mid(encodingChars, 2, 1);
                this.EscapeDelimiter = oVB.Mid(encodingChars, 3, 1);
                this.SubComponentDelimiter = oVB.Mid(encodingChars, 4, 1);
                return this.Validate();
            }
            catch (Exception EX)
            {
                LastException.SetException(EX.Message, "SetEncodingCharacters()", 400123);
                return false;
            }
        }

        /// <summary>
        /// This is very important to use before doing any encoding to encode
        /// messages in HL7 format.
        /// </summary>
        /// <returns></returns>
        public bool Validate()
        {
            this.ClearErrors();
            // An encoder that still matches the defaults returns true without any further checks.
            if (this.IsANSI() == true) { return true; }   // no need to validate a standard US ANSI HL7 encoder. Always valid.

            // encoders can't be the same, and they can't be alphanumeric.
            string sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter
                + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            // The second argument is passed as " "; whether a space is accepted or rejected
            // depends on IsAlphaNumeric, which is not shown here.
            if (oVB.IsAlphaNumeric(sTest, " "))  // ensure no delimiter is alpha-numeric. White space is allowed as a delimiter, but this would be very unusual.
            {
                this.LastException.SetException("Your encoder characters must NOT be Alpha-Numeric characters OR a SPACE", "Validate()");
                return false;
            }
            // Empty or multi-character values change the total length, so this requires each of
            // the five single delimiters to be exactly one character. Example: "^~\&" + "|" has
            // length 5.
            if ((this.EncodingCharacters + this.FieldDelimiter).Length != 5)
            {
                this.LastException.SetException("All of your EncodingCharacters + FieldDelimiter must be exactly 1 character.", "Validate()");
                return false;
            }
            sTest = this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter + this.SubComponentDelimiter + this.EscapeDelimiter;
            // Each check below builds a string from every other delimiter and tests whether it
            // contains the one being checked, so any repeat is reported under the first delimiter
            // tested. A null value would make Contains throw.
            if (sTest.Contains(this.BOM))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [BOM]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.EOM))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [EOM]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.SegmentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [SegmentDelimiter]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.RepeatDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.FieldDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [FieldDelimiter]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.RepeatDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [RepeatDelimiter]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.ComponentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [ComponentDelimiter]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter
                + this.ComponentDelimiter + this.EscapeDelimiter;
            if (sTest.Contains(this.SubComponentDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [SubComponentDelimiter]", "Validate()");
                return false;
            }
            sTest = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter;
            if (sTest.Contains(this.EscapeDelimiter))
            {
                this.LastException.SetException("Encoder characters cannot be repeated - invalid [EscapeDelimiter]", "Validate()");
                return false;
            }         
            return true;   // is good. Encoding if attempted would proceed correctly.
        }



        /// <summary>
        /// Returns true if this is a Standard US ANSI HL7 Encoding scheme with regard to 
        /// segment, field, and message delimiters.
        /// </summary>
        /// <returns></returns>
        public bool IsANSI()
        {
            // Concatenation hides boundaries, so a different split of the same characters across
            // delimiters would still count as ANSI.
            string sAnsi = this.DefaultBOM + this.DefaultEOM + this.DefaultSegmentDelimiter + this.DefaultFieldDelimiter
                         + this.DefaultRepeatDelimiter + this.DefaultComponentDelimiter + this.DefaultSubComponentDelimiter + this.DefaultEscapeDelimiter;
            string sEncode = this.BOM + this.EOM + this.SegmentDelimiter + this.FieldDelimiter + this.RepeatDelimiter + this.ComponentDelimiter
                + this.SubComponentDelimiter + this.EscapeDelimiter;
            if (sEncode != sAnsi) { return false; }   // return early.  
            return true;
        }


        /// <summary>
        /// A very easy way to clone an active encoder. (Usually not needed
        /// because most functions automatically clone and protect everything.)
        /// </summary>
        /// <returns></returns>
        public HL7MessageEncoder Copy()
        {
            return new HL7MessageEncoder(this);
        }


        /// <summary>
        /// Produces an English string report of the current encoding used.
        /// </summary>
        /// <returns></returns>       

        public string Report()
        {
            StringBuilder oSB = new StringBuilder("");
            try
            {
                oSB.AppendLine("--HL7 Message Encoder--");
                oSB.AppendLine("Is ANSI Standard: " + oVB.YesNo(this.IsANSI()));
                // Validate clears LastError first, so after Report the error state reflects only
                // this validation.
                if (this.Validate())
                {
                    oSB.AppendLine("Encoder is Valid: Yes");
                }
                else
                {
                    oSB.AppendLine("Encoder is Valid: NO! LastError = " + oVB.SBracket(this.LastError));
                }

                oSB.AppendLine("-HEX Values-");
                oSB.AppendLine("Begin Message (BOM): " + oVB.SBracket(" " + oVB.ToAsciiHexString(this.BOM) + " "));
                oSB.AppendLine("End Message (EOM): " + oVB.SBracket(" " + oVB.ToAsciiHexString(this.EOM) + " "));
                oSB.AppendLine("Segment Delimiter (SOM): " + oVB.SBracket(" " + oVB.ToAsciiHexString(this.SegmentDelimiter) + " "));
                oSB.AppendLine("-End HEX Values-");
                oSB.AppendLine("Field Delimiter: [ " + this.FieldDelimiter + " ]");

                oSB.AppendLine("Component Delimiter: [ " + this.ComponentDelimiter + " ]");

                oSB.AppendLine("Repeat Delimiter: [ " + this.RepeatDelimiter + " ]");

                oSB.AppendLine("Escape Delimiter: [ " + this.EscapeDelimiter + " ]");

                oSB.AppendLine("Sub-Component Delimiter: [ " + this.SubComponentDelimiter + " ]");

                return oSB.ToString();
            }
            catch (Exception EX)
            {
                oSB.AppendLine("System Exception: " + EX.Message);
                return oSB.ToString();
            }
        }

    }
}
