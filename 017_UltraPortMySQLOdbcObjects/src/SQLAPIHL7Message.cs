using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects {
    /// <summary>
    /// One segment of a parsed HL7 message, holding its fields as 1-based children. Each segment
    /// keeps its own LastException, so a failed lookup here does not set an error on the parent
    /// message.
    /// </summary>
    public class HTSQLHL7Segment {

        internal VBFunctions oVB;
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

        private StringBuilder myRB = new StringBuilder("");

        /// <summary>
        /// The constructor reads the encoder and oVB from this parent, so the parent must already
        /// have both set when a segment is created.
        /// </summary>
        public HTSQLHL7Message ParentMessage { get; internal set; } //! < Any segment must have a valid parent message to be developed

        internal HL7MessageEncoder MyEncoder { get; set; }
        public string SegmentName { get; internal set; } = "";
        public int Index { get; internal set; }

        internal string RawValue { get; set; } = "";
        /// <summary>
        /// The table name is built from the schema prefix in upper case and the segment name as it
        /// was stored. The setter upper-cases the name, so a prefix "ab" and segment PID give
        /// "AB_SEGMENT_PID_A".
        /// </summary>
        public string ATableName {
            get {
                return ParentMessage.myKey.SchemaPrefix.ToUpper() + "_SEGMENT_" + SegmentName + "_A";
            }
        }
        public string BTableName {
            get {
                return ParentMessage.myKey.SchemaPrefix.ToUpper() + "_SEGMENT_" + SegmentName + "_B";
            }
        }

        /// <summary>
        /// For MSH the first two entries are empty placeholders for MSH-1 and MSH-2. List position
        /// and HL7 field number therefore line up for every segment type.
        /// </summary>
        internal List<HTSQLHL7Field> Fields { get; set; } = new List<HTSQLHL7Field>();

        public int FieldCount {
            get {
                return Fields.Count;
            }
        }

        /// <summary>
        /// New fields get Index = current count + 1, so indexes stay continuous after padding.
        /// Padding to a number at or below FieldCount adds nothing.
        /// </summary>
        internal bool PadFieldsTo(int numberDesired) {
            //!*******************************************************************
            //!  PadFieldsTo
            //!  Function:  Adds Fields As Required
            //!
            //!  Inputs:    numberDesired
            //!  Returns:    Boolean
            //!
            //!  Revisions:  [Date Time](Initials) Descr0
            //!******************************************************************-
            try {
                while (FieldCount < numberDesired) {
                    // Padded fields are empty, so they come back out as empty slots between field
                    // delimiters when the segment is rebuilt.
                    HTSQLHL7Field oField = new HTSQLHL7Field(this) { Index = FieldCount + 1, RawValue = "", Value = "" };
                    Fields.Add(oField);
                }
                return true;
            } catch (Exception e) {
                SetException(e.Message, "PadFieldsTo()", 912300);
                return false;
            }
        }
        //!* /

        public HTSQLHL7Field Field(int index) {
            //Returns The Field At The 1 Based Index, Or Null If Not Found
            try {
                HTSQLHL7Field oField = null;
                int fieldIndex = index - 1;
                if (fieldIndex < 0) {
                    SetException("Invalid Field Index <=0", "Segment.Field()", 920056);
                    return oField;
                }
                if (fieldIndex >= Fields.Count) {
                    SetException("Invalid Field Index >=Count()", "Segment.Field()", 920056);
                    return oField;
                }
                oField = Fields[fieldIndex];
                return oField;
            } catch (Exception e) {
                SetException(e.Message, "Segment.Field()", 920056);
                return null;
            }
        }
        //!* /

        internal HTSQLHL7Segment(HTSQLHL7Message oParentMessage) {
            //!*******************************************************************
            //!  Segment
            //!  Function: Constructor
            //!
            //!  Inputs:   HL7Message
            //!  Returns:  None
            //!
            //!  Revisions:  [Date Time](Initials) Descr1
            //!******************************************************************-
            oVB = oParentMessage.oVB;
            ParentMessage = oParentMessage;

            MyEncoder = ParentMessage.MyEncoder;
        }
        //!* /
        internal void Clear() {
            //!*******************************************************************
            //!  Clear
            //!  Function:  Clears Segment Values And Last Error Identifier
            //!
            //!  Inputs:
            //!  Returns:
            //!
            //!  Revisions:  [Date Time](Initials) Descr2
            //!******************************************************************-
            SegmentName = "";
            RawValue = "";
            Fields.Clear();
            ClearErrors();
        }
        //!* /

        public bool IsLoaded() {
            //!*******************************************************************
            //!  IsLoaded
            //!  Function:  Returns True If Any Segment Value Exists
            //!
            //!  Inputs:
            //!  Returns:    Boolean
            //!
            //!  Revisions:  [Date Time](Initials) Descr3
            //!******************************************************************-
            if (Fields.Count > 0) {
                return true;
            }
            if (SegmentName.Length > 0) {
                return true;
            }
            return false;
        }
        //!* /
        internal void SetValue(string sVal, int index) {
            //!*******************************************************************
            //!  SetValue
            //!  Function:  Overloaded Value Setter
            //!
            //!  Inputs:     sVal, Index
            //!  Returns:    None
            //!
            //!  Revisions:  [Date Time](Initials) Descr4
            //!******************************************************************-
            Index = index;
            Value = sVal;
        }
        //!* /

        internal string ValueFromField(int fieldIndex, bool includeFieldDelimiters = false) {
            //Ignores Previous Fields AND ReCreates Segment.Value By Acquiring Values Starting At Specified Field Until End
            //Does NOT Include The Segment Name And First Separator Value Prior To Field Data
            //Field 4 Of 'OBX|1|SN|1359^Thrombolysis In Myocardial Infarction Score^N^^|Value|M^Mult^HL70061' Is:
            //  '1359^Thrombolysis In Myocardial Infarction Score^N^^|Value|M^Mult^HL70061'

            if (!IsLoaded()) {
                return "";
            }
            // Any index outside 1..FieldCount gives an empty string, not an error.
            if (fieldIndex > Fields.Count) {
                return "";
            }
            if (fieldIndex <= 0) {
                return "";
            }
            // myRB is shared by every builder on this segment. Two calls on the same instance from
            // different threads would mix their output.
            myRB.Clear();
            // With this flag the result starts with a delimiter, so it can be appended straight
            // after a segment name.
            if (includeFieldDelimiters) {
                myRB.Append(MyEncoder.FieldDelimiter);
            }
            for (int i = fieldIndex; i <= Fields.Count; i++) {
                if (i > fieldIndex) {
                    myRB.Append(MyEncoder.FieldDelimiter);
                }
                myRB.Append(Fields[i - 1].Value);
            }

            // The trailing delimiter is added only when the encoder asks for it, matching what the
            // Value getter does.
            if (MyEncoder.EndAllSegmentsWithFieldDelimiter) {
                myRB.Append(MyEncoder.FieldDelimiter);
            }

            return myRB.ToString();
        }

        public string Value // Full StringBuilder Value
        {
            get {
                if (!IsLoaded()) {
                    return "";
                }
                //!*******************************************************************
                //!  Value Get
                //!  Function:  Returns HL7 String Value Of Segment
                //!
                //!  Inputs:     None
                //!  Returns:    String
                //!
                //!  Revisions:  [Date Time](Initials) Descr6
                //!******************************************************************-
                myRB.Clear();

                myRB.Append(SegmentName);


                // MSH is rebuilt from the encoder rather than from the stored fields. MSH-1 is the
                // field delimiter itself and MSH-2 comes from EncodingCharacters, so whatever was
                // parsed into placeholders 1 and 2 is never written back.
                if (SegmentName == "MSH") {
                    myRB.Append(MyEncoder.FieldDelimiter);
                    myRB.Append(MyEncoder.EncodingCharacters);

                    // The loop starts at list position 2, which holds MSH-3, because MSH-1 and
                    // MSH-2 were already written above.
                    for (int i = 2; i < Fields.Count; i++) {
                        //2 Is Because We Started At Field 3 In The Field List...
                        myRB.Append(MyEncoder.FieldDelimiter);
                        //Since We Acquired Encoding Characters, We Can Start With HL7Fields.Name
                        myRB.Append(Fields[i].Value);

                    }
                    if (MyEncoder.EndAllSegmentsWithFieldDelimiter) {
                        myRB.Append(MyEncoder.FieldDelimiter);
                    }

                    return myRB.ToString();
                }
                // A named segment with no fields still emits one delimiter, so "NTE" rebuilds as
                // "NTE|" with a pipe delimiter.
                if (Fields.Count == 0) {
                    myRB.Append(MyEncoder.FieldDelimiter);
                    return myRB.ToString();
                }

                // Every non-MSH field is preceded by a delimiter, giving NAME|f1|f2. Fields padded
                // in by PadFieldsTo come out as empty slots.
                for (int i = 0; i < Fields.Count; i++) {
                    //0 Is Because We Did NOT Start At Field 3 In The Field List...
                    myRB.Append(MyEncoder.FieldDelimiter);
                    //Since We Did Not Acquire Encoding Characters, We Appended Default
                    myRB.Append(Fields[i].Value);

                }

                if (MyEncoder.EndAllSegmentsWithFieldDelimiter) {
                    myRB.Append(MyEncoder.FieldDelimiter);
                }

                return myRB.ToString();
            }

            internal set {
                //!*******************************************************************
                //!  Value Let
                //!  Function:  Sets Value - If Valid String Builder, Creates
                //!             Child Objects Of Segment Being Loaded
                //!
                //!  Inputs:     String
                //!             Parent Message
                //!  Returns:    None
                //!
                //!  Revisions:  Date Time (Initials) Descr 7
                //!               [2022-08-06 12h25m11s]
                //!     Added:  Initial Code
                //!             [2022-09-15 12h55m45s]
                //!     Corrected Parent To Account For Proper Pathway
                //!          To Global Constants Rather Than Places
                //!             [2022-10-09 18h07m41s]
                //!     Corrected: Hid Member Objects In VBScript / Vb Semantics
                //!******************************************************************-

                Clear();
                // Clear runs first, so a null, empty or rejected value always leaves the segment
                // empty and IsLoaded false.
                if (string.IsNullOrEmpty(value)) {
                    return;
                }

                string tempValue = value;
                //If Segment Cannot Be A Segment (Minimum Is 3 Characters)...
                if (tempValue.Length < 3) {
                    return;
                }

                //Lazy Break-Up
                string[] myFields = tempValue.Split(MyEncoder.FieldDelimiter[0]);
                RawValue = tempValue;

                SegmentName = myFields[0].ToUpper();

                // A non-alphanumeric name is rejected with error 43310 and the segment is cleared
                // again, so no fields from that text survive.
                if (!oVB.IsAlphaNumeric(SegmentName)) {
                    string badName = SegmentName;
                    Clear();
                    LastException.SetException($"Segment Names must be alpha numeric - Invalid [{badName}]", "~Value", 43310);
                    return;
                }

                if (myFields.Length > 1) {
                    // For MSH, myFields[1] is the encoding characters and is skipped. myFields[2]
                    // becomes MSH-3 with Index 3 at list position 2, after the two placeholders.
                    if (SegmentName == "MSH") {
                        //Special Logic For MSH To Get Correct Field Counts
                        HTSQLHL7Field oMSH1 = new HTSQLHL7Field(this) {
                            Index = 1,
                            Value = ""
                        }; // Added Field At Runtime
                        HTSQLHL7Field oMSH2 = new HTSQLHL7Field(this) {
                            Index = 2,
                            Value = ""
                        }; // Added Field At Runtime
                        Fields.Add(oMSH1);
                        Fields.Add(oMSH2);

                        for (int i = 2; i < myFields.Length; i++) {
                            HTSQLHL7Field oField = new HTSQLHL7Field(this);
                            oField.SetValue(myFields[i], i + 1);
                            Fields.Add(oField);
                        }
                    } else {
                        // For other segments, myFields[i] is field i. "PID|1|X" gives PID-1 = "1"
                        // and PID-2 = "X".
                        for (int i = 1; i < myFields.Length; i++) {
                            HTSQLHL7Field oField = new HTSQLHL7Field(this);
                            oField.SetValue(myFields[i], i);
                            Fields.Add(oField);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uses the same 1-based list position as Field(), but returns an empty string instead of
        /// null and sets no error when out of range.
        /// </summary>
        public string FieldValue(int fieldIndex) {
            if (!IsLoaded()) {
                return "";
            }
            if (fieldIndex > Fields.Count) {
                return "";
            }
            if (fieldIndex <= 0) {
                return "";
            }
            return Fields[fieldIndex - 1].Value;
        }
    }
    /// <summary>
    /// One field, stored as a list of repeat instances, each a list of components. An empty field
    /// has zero instances. Any non-empty text has at least one.
    /// </summary>
    public class HTSQLHL7Field {

        internal VBFunctions oVB;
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

        private StringBuilder myRB = new StringBuilder("");

        public HTSQLHL7Segment ParentSegment { get; internal set; }
        internal HL7MessageEncoder MyEncoder { get; set; }
        public int Index { get; internal set; }

        internal string RawValue { get; set; } = "";
        /// <summary>
        /// Outer index is the repeat instance (0-based), inner index is the component. Public
        /// methods take both as 1-based.
        /// </summary>
        internal List<List<HTSQLHL7Component>> Components = new List<List<HTSQLHL7Component>>();
        public int Instances {
            get {
                return Components.Count;
            }
        }

        internal HTSQLHL7Field(HTSQLHL7Segment oParentSegment) {
            //!*******************************************************************
            //!  Field
            //!  Function: Constructor
            //!
            //!  Inputs:   HL7Segment
            //!  Returns:  None
            //!******************************************************************-
            oVB = oParentSegment.oVB;
            ParentSegment = oParentSegment;

            MyEncoder = ParentSegment.MyEncoder;
        }

        internal void Clear() {
            //Clears Field Wide Properties
            RawValue = "";
            Components.Clear();
        }

        internal void SetValue(string sValue, int index) {
            //Overloaded Value Setter
            Index = index;
            Value = sValue;
        }

        /// <summary>
        /// Returns 0 for an empty field, an out-of-range instance, or any failure, so 0 does not
        /// tell these cases apart.
        /// </summary>
        public int ComponentCount(int fieldInstance = 1) {
            ////https://www.hl7.eu/refactored/dt.html#D2.1.2
            ////OVERALL STRUCTURE - ARRAY OF ARRAY OF ARRAY OF STRINGS

            try {
                if (Instances == 0) {
                    return 0;
                }
                if (fieldInstance < 1 || fieldInstance > Instances) {
                    return 0;
                }

                int instanceIndex = fieldInstance - 1;      //Since We Do not have a field0 in HL7
                return Components[instanceIndex].Count;
            } catch {
                return 0;
            }

        }

        /// <summary>
        /// A missing instance gives a new empty list that is not stored, so adding to it has no
        /// effect on the field.
        /// </summary>
        internal List<HTSQLHL7Component> GetFieldInstance(int instanceID = 1) {

            List<HTSQLHL7Component> iA = new List<HTSQLHL7Component>();

            if (Instances == 0) {
                return iA;
            }
            int instanceIndex = instanceID - 1;
            if (instanceIndex < 0) {
                return iA;
            }
            if (instanceID > Instances) {
                return iA;
            }
            return Components[instanceIndex];
        }

        /// <summary>
        /// Padded instances are empty lists. When rebuilt they show up as consecutive repeat
        /// delimiters.
        /// </summary>
        internal void PadInstancesTo(int desiredNumber) {
            //Adds Instances As Required
            while (Components.Count < desiredNumber) {
                var newInstance = new List<HTSQLHL7Component>();
                Components.Add(newInstance);
            }
        }
        internal void PadComponentsInInstanceTo(List<HTSQLHL7Component> oIA, int desiredNumber) {
            //Adds Components As Required
            while (oIA.Count < desiredNumber) {
                HTSQLHL7Component oComponent = new HTSQLHL7Component(this) { Value = "" };
                oIA.Add(oComponent);
            }
        }
        /// <summary>
        /// componentNumber 0 replaces and re-parses the whole field. Otherwise missing instances
        /// and components are padded with empty ones first, so setting component 3 of instance 2 on
        /// an empty field creates 2 instances, and 3 components in the second one.
        /// </summary>
        internal bool SetComponentValue(string cValue, int componentNumber, int instance = 1, int subComponentNumber = 1) {
            if (componentNumber == 0) {
                Value = cValue;
                return true;
            }
            // A negative or zero instance is refused, but a negative componentNumber is not
            // checked here.
            if (instance <= 0) {
                return false;
            }
            if (this.Instances < instance) {
                PadInstancesTo(instance);
            }
            var iA = GetFieldInstance(instance);
            if (iA.Count < componentNumber) {
                PadComponentsInInstanceTo(iA, componentNumber);
            }
            var index = componentNumber - 1;
            return iA[index].SetSubComponentValue(cValue, subComponentNumber);
        }

        public bool ComponentExists(int componentNumber, int instance = 1) {
            if (componentNumber <= 0) {
                return false;
            }
            if (instance <= 0) {
                return false;
            }
            if (this.Instances < instance) {
                return false;
            }
            var iA = GetFieldInstance(instance);
            if (componentNumber > iA.Count) {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Each failure returns null with its own error number: 43310 for a bad component number,
        /// 43311 for a missing instance, 43313 for a missing component.
        /// </summary>
        public HTSQLHL7Component Component(int componentNumber, int instance = 1) {
            if (componentNumber <= 0) {
                SetException("Component number not valid", "Component()", 43310);
                return null;
            }
            if (instance <= 0 || instance > Instances) {
                SetException($"Instance {instance} not found!", "Component()", 43311);
                return null;
            }
            List<HTSQLHL7Component> iA = GetFieldInstance(instance);
            if (componentNumber > iA.Count) {
                SetException($"Component #{componentNumber} of instance #{instance} not found!", "Component()", 43313);
                return null;
            }
            return iA[componentNumber - 1];
        }

        /// <summary>
        /// An instance that does not exist yields an empty list, so the result is an empty string,
        /// not an error.
        /// </summary>
        public string GetComponentValue(int componentNumber, int instance = 1, int subComponentNumber = 1) {
            List<HTSQLHL7Component> iA = GetFieldInstance(instance);
            if (iA.Count == 0) {
                return "";
            }
            if (iA.Count < componentNumber) {
                return "";
            }
            int index = componentNumber - 1;
            return iA[index].GetSubComponentValue(subComponentNumber);
        }
        internal string GetLongestComponentValue(int componentNumber) {
            string sReturnValue = "";
            if (Instances <= 0) {
                return "";
            }
            if (Components.Max(c => c.Count) < componentNumber) {
                return "";
            }
            if (componentNumber <= 0) {
                return "";
            }
            for (int i = 1; i <= Instances; i++) {
                string s = GetComponentValue(componentNumber, i);
                if (s.Length > sReturnValue.Length) {
                    sReturnValue = s;
                }
            }
            return sReturnValue;
        }
        internal int GetLongestValueLength(int componentNumber) {
            return GetComponentValue(componentNumber).Length;
        }
        /// <summary>
        /// Repeating fields and fields with subcomponents always go to the C0 column. Length is
        /// checked only when the message warning level is enSQLUseColumnC0.
        /// </summary>
        internal bool UseC0Column(int componentNumber, int definedSize) {
            if (IsRepeatingField == true) {
                return true;
            }
            if (ContainsSubComponentData == true) {
                return true;
            }
            if (ParentSegment.ParentMessage.DataTruncationWarningLevel == SQL_IMPORTAPIWARNINGLEVEL.enSQLUseColumnC0) {
                if (GetLongestValueLength(componentNumber) > definedSize) {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// True as soon as any component in any instance was split into more than one subcomponent.
        /// </summary>
        internal bool ContainsSubComponentData {
            get {
                if (Instances <= 0) {
                    return false;
                }
                for (int i = 0; i < Instances; i++) {
                    List<HTSQLHL7Component> iA = Components[i];
                    if (iA.Count > 0) {
                        for (int j = 0; j < iA.Count; j++) {
                            if (iA[j].ComponentValues.Count > 1) {
                                return true;
                            }
                        }
                    }
                }
                return false;
            }
        }
        public bool IsRepeatingField {
            get {
                if (Instances > 1) {
                    return true;
                }
                return false;
            }
        }

        public string Value // Full StringBuilder Value
        {
            get {
                //!*******************************************************************
                //!  Value Get
                //!  Function:  Returns HL7 String Value Of Field
                //!
                //!  Inputs:     None
                //!  Returns:    String
                //!
                //!  Revisions:  Date Time (Initials) Descr 6
                //!               [2021-03-19 19h09m51s]
                //!     Corrected: Broke Each Component Out To Also Work For
                //!     Repeating Fields (10/19 To include | Issue) - Whew!
                //!******************************************************************-
                if (Instances == 0) {
                    return "";
                }
                // The field is rebuilt as instances joined by RepeatDelimiter, and components
                // joined by ComponentDelimiter inside each instance. Instances ["A","B"] and ["C"]
                // give A^B~C with the usual delimiters.
                myRB.Clear();
                //iComponents       -            A   B       C
                //[ 0 ] [ 0 ]     -      SUBA SUBB SUBC SUBD SUBE
                //                |
                //[ 0 ] [ 1 ]     -      SUBA SUBB SUBC SUBD SUBE
                //                o
                //[ 0 ] [ 2 ]     -       A    B  SUBA SUBB SUBC/SUBD/SUBE
                //                                            /  ~  /
                //[ 1 ] [ 0 ]     -       A    B       C      CC    D
                //                |
                //[ 1 ] [ 1 ]     -      SUBA SUBB SUBC SUBD SUBE
                //                o
                //[ 1 ] [ 2 ]     -       A    B  SUBA SUBB SUBC/SUBD/SUBE
                //                                            /  ~  /
                //[ 2 ] [ 0 ]     -       A    B  SUBA SUBB SUBC/SUBD/SUBE
                //                                            /  ~  /
                for (int iInst = 0; iInst < Components.Count; iInst++) {
                    if (iInst > 0) {
                        myRB.Append(MyEncoder.RepeatDelimiter);                         //|
                    }
                    List<HTSQLHL7Component> iA = Components[iInst];                     //|/o/  //All Comps For Inst
                    for (int comp = 0; comp < iA.Count; comp++) {
                        if (comp > 0) {
                            myRB.Append(MyEncoder.ComponentDelimiter);                  //^
                        }
                        HTSQLHL7Component oComponent = iA[comp];                        //This Comp
                        myRB.Append(oComponent.Value);
                    }//comp
                }//iInst


                return myRB.ToString();
            }

            internal set {
                //!*******************************************************************
                //!  Value Let
                //!  Function:  Sets Value - If Valid String Builder, Creates
                //!             Child Objects Of Field Being Loaded
                //!
                //!  Inputs:     oField, String
                //!  Returns:    None
                //!
                //!  Revisions:  Date Time (Initials) Descr 7
                //!               [2022-08-06 13h36m22s]
                //!     Added:  Initial Code
                //!             [2022-09-15 12h55m45s]
                //!     Corrected Parent To Account For Proper Pathway
                //!          To Global Constants Rather Than Places
                //!******************************************************************-

                Clear();
                // Clear runs first, so null or empty leaves zero instances and the getter returns
                // an empty string.
                if (string.IsNullOrEmpty(value)) {
                    return;
                }

                string tempValue = value;
                // Only the first character of each delimiter is used for splitting. "A^B~C" gives
                // two instances: ["A","B"] and ["C"].
                if (tempValue.Contains(MyEncoder.RepeatDelimiter)) { //>>>>This Field Has Repeating Instances<<<<<<<<<<
                    string[] myInstances = tempValue.Split(MyEncoder.RepeatDelimiter[0]);
                    for (int inst = 0; inst < myInstances.Length; inst++) {
                        List<HTSQLHL7Component> iA = new List<HTSQLHL7Component>();
                        // An empty instance, such as the tail of "A~", still gets one component.
                        // That component has an empty value, so it rebuilds as empty text.
                        string[] myComponents = myInstances[inst].Split(MyEncoder.ComponentDelimiter[0]);
                        for (int comp = 0; comp < myComponents.Length; comp++) {
                            HTSQLHL7Component c = new HTSQLHL7Component(this) {
                                Value = myComponents[comp]  //This Will Expand To HTSQLHL7Component::ComponentValue
                            };
                            iA.Add(c);
                        }
                        Components.Add(iA);
                    }
                } else {//>>>>This Field Does Not Have Repeating Instances<<<<<<<<<<
                    // Text with no repeat delimiter always becomes exactly one instance, so
                    // IsRepeatingField is false for it.
                    List<HTSQLHL7Component> iA = new List<HTSQLHL7Component>();
                    string[] myComponents = tempValue.Split(MyEncoder.ComponentDelimiter[0]);
                    for (int c = 0; c < myComponents.Length; c++) {
                        HTSQLHL7Component oComponent = new HTSQLHL7Component(this) {
                            Value = myComponents[c]
                        };
                        iA.Add(oComponent);
                    }
                    Components.Add(iA);
                }
            }
        }
    }
    /// <summary>
    /// One component, holding its subcomponent strings in order. An empty component holds no
    /// strings at all.
    /// </summary>
    public class HTSQLHL7Component {

        internal VBFunctions oVB;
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

        private StringBuilder myRB = new StringBuilder("");
        internal HL7MessageEncoder MyEncoder { get; set; }
        public HTSQLHL7Field ParentField { get; internal set; }
        /// <summary>
        /// Set only by the Value setter. SetSubComponentValue changes ComponentValues without
        /// updating it.
        /// </summary>
        internal String RawValue { get; set; } = ""; //RawValue From Actual HL7

        internal List<string> ComponentValues = new List<string>();
        public int Count {
            get {
                return ComponentValues.Count;
            }
        }

        internal HTSQLHL7Component(HTSQLHL7Field oParentField) {

            //!*******************************************************************
            //!  Component
            //!  Function: Constructor
            //!
            //!  Inputs:   HL7Field
            //!  Returns:  None
            //!
            //!  Revisions:  Date Time (Initials) Descr 1
            //!               [2022-09-15 01h36m19s]
            //!     Added:  Initial Code
            //!             [2022-09-15 12h55m45s]
            //!     Corrected Parent To Account For Proper Pathway
            //!          To Global Constants Rather Than Places
            //!******************************************************************-

            oVB = oParentField.oVB;
            ParentField = oParentField;

            MyEncoder = ParentField.MyEncoder;
        }

        internal void Clear() {
            //!*******************************************************************
            //!  Clear
            //!  Function:  Clears Component Wide Properties
            //!
            //!  Inputs:
            //!  Returns:
            //!
            //!  Revisions:  Date Time (Initials) Descr 2
            //!               [2022-09-15 01h38m54s]
            //!     Added:  Initial Code
            //!             [2022-09-15 12h55m45s]
            //!     Corrected Parent To Account For Proper Pathway
            //!          To Global Constants Rather Than Places
            //!******************************************************************-

            RawValue = "";
            ComponentValues.Clear();
        }

        public string Value // Full StringBuilder Value
        {
            get {
                //!*******************************************************************
                //!  Value Get
                //!  Function:  Returns HL7 String Value Of Component
                //!
                //!  Inputs:     None
                //!  Returns:    String
                //!
                //!  Revisions:  Date Time (Initials) Descr 6
                //!               [2022-09-15 01h41m15s]
                //!     Added:  Initial Code
                //!             [2022-09-15 12h55m45s]
                //!     Corrected Parent To Account For Proper Pathway
                //!          To Global Constants Rather Than Places
                //!******************************************************************-

                if (ComponentValues.Count == 0) {
                    return "";
                }
                // A single entry is returned as it is. Several entries are joined with
                // SubComponentDelimiter, so ["A","","C"] rebuilds as A&&C when that delimiter is
                // &.
                if (ComponentValues.Count == 1) {
                    return ComponentValues[0];
                }
                myRB.Clear();

                for (int i = 0; i < ComponentValues.Count; i++) {
                    if (i == 0) {
                        myRB.Append(ComponentValues[i]);
                    } else {
                        myRB.Append(MyEncoder.SubComponentDelimiter + ComponentValues[i]);
                    }
                }

                return myRB.ToString();
            }

            internal set {
                //!*******************************************************************
                //!  Value Let
                //!  Function:  Sets Value
                //!
                //!  Inputs:     String
                //!  Returns:    None
                //!
                //!  Revisions:  Date Time (Initials) Descr 7
                //!               [2022-09-15 01h41m15s]
                //!     Added:  Initial Code
                //!             [2022-09-15 12h55m45s]
                //!     Corrected Parent To Account For Proper Pathway
                //!          To Global Constants Rather Than Places
                //!******************************************************************-

                Clear();
                // Empty input leaves no entries, so Count is 0 and not 1 for an empty component.
                if (string.IsNullOrEmpty(value)) {
                    return;
                }

                string tempValue = value;

                RawValue = tempValue; // Check This For Base64 Encoding For Binary *I.E. Images*

                // Text without the subcomponent delimiter becomes a single entry. Splitting uses
                // only the delimiter's first character.
                if (!RawValue.Contains(MyEncoder.SubComponentDelimiter)) {
                    ComponentValues.Add(RawValue);
                    return;
                }
                string[] mySubComponents = tempValue.Split(MyEncoder.SubComponentDelimiter[0]);
                for (int subC = 0; subC < mySubComponents.Length; subC++) {
                    ComponentValues.Add(mySubComponents[subC]);
                }
            }
        }
        /// <summary>
        /// The index is 1-based. Zero or negative returns the whole component text, and a value
        /// past the end returns an empty string.
        /// </summary>
        public string GetSubComponentValue(int iSubComponent = 1) {
            if (iSubComponent <= 0) {
                return Value;
            }
            if (iSubComponent > ComponentValues.Count) {
                return "";
            }
            int index = iSubComponent - 1;
            return ComponentValues[index];
        }
        internal bool SetSubComponentValue(string sValue, int iSubComponent = 1) {
            // A value that contains the delimiter replaces the whole component and is re-split,
            // whatever subcomponent number was asked for.
            if (sValue.Contains(MyEncoder.SubComponentDelimiter)) {
                Value = sValue;                 //This Makes Sure The Sub Constants Are Handled As A Sub Of This Component
                return true;
            }
            if (iSubComponent <= 0) {
                Value = sValue;                 //This Makes Sure The Sub Constants Are Handled As A Sub Of This Component
                return true;
            }
            // Missing subcomponents are filled with empty strings. Setting 3 on ["A"] gives
            // ["A","","C"].
            if (iSubComponent > ComponentValues.Count) {
                while (iSubComponent > ComponentValues.Count) {
                    ComponentValues.Add("");
                }
            }
            int index = iSubComponent - 1;
            ComponentValues[index] = sValue;     //This Makes Sure The Sub Constants Are Handled As A Sub Of This Component
            return true;
        }
    }
}
