/*
 * Builds standalone HTML reports that describe the HL7 vendor definition held by a schema API key.
 * There are four kinds: one segment, all segments, one data type and all data types, and each ends
 * with a shared three-cell footer. Every public report method clears the last error, checks that
 * the key is runnable, assembles markup through tag and table builder objects into a
 * StringBuilder, and on any exception records it in LastException and returns an empty string. The
 * color properties, set by name through the Set...Color methods, feed the CSS from
 * GetInternalClasses and GetInternalClassesForReports, whose class names match those written by
 * the delimiter helpers and the report bodies. All text escaping goes through one scratch XML
 * element shared by every call, and MySchemaInfo is created lazily by the first segment report.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Text;
using System.Xml;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Report generator bound to one SQLSchemaAPIKey. A report method that returns an empty string
    /// has recorded why, and callers read it through LastError and IsError.
    /// </summary>
    public class HTMLHL7Reports
    {
        /// <summary>
        /// Helper taken from the key in the constructor. It supplies the line break placed between
        /// top-level HTML parts and the quoting used by DQ, so it must be set before any report or
        /// delimiter method runs.
        /// </summary>
        internal VBFunctions oVB;
        /// <summary>
        /// Key that supplies the vendor definition, the runnable state and the schema info factory.
        /// It is stored even when the key is not runnable, so IsRunnable can still copy the key's
        /// error.
        /// </summary>
        internal SQLSchemaAPIKey MyKey;
        /// <summary>
        /// Schema information used to look up a segment's data tables. It stays null until the
        /// first segment report, which creates it from MyKey and keeps it. The data type reports
        /// never need it.
        /// </summary>
        internal UPSInfo MySchemaInfo;
        /// <summary>
        /// Resets the stored error so IsError reads false. Every public report calls this first,
        /// and each successful color setter calls it after storing the color.
        /// </summary>
        public void ClearErrors()
        {
            LastException.Clear();
        }
        /// <summary>
        /// Recomputed from LastException on every read, so it follows any error stored by this
        /// class or copied from the key.
        /// </summary>
        public bool IsError
        {
            get
            {
                return LastException.HasException();
            }
            private set
            {

            }
        }
        /// <summary>
        /// Records an error on LastException. The defaults mark calls that give no method name or
        /// number.
        /// </summary>
        private void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        /// <summary>
        /// Message of the last recorded error, read straight from LastException.
        /// </summary>
        public string LastError
        {
            get
            {
                return LastException.ExceptionMessage;
            }
        }
        /// <summary>
        /// Root of the one-element XML document created in the constructor. HTMLEscaped overwrites
        /// its text on every call, so it serves as scratch space shared by all escaping in this
        /// object.
        /// </summary>
        private XmlElement aaXMLRoot;
        internal bool IncludeDataLinks { get; set; }
        /// <summary>
        /// When true (the default), HTMLFooterString places the page-number fields from
        /// PageXofYHTML in the footer's center cell. When false, that cell is left empty.
        /// </summary>
        public bool IncludePageNumbers { get; set; } = true;
        /// <summary>
        /// Mirrors the key's runnable state. As a side effect it copies the key's error into
        /// LastException when the key is not runnable; the report methods then replace that message
        /// with their own fatal error.
        /// </summary>
        public bool IsRunnable
        {
            get
            {
                if (!MyKey.IsRunnable)
                {
                    LastException.SetException(MyKey.LastException);
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Base font size in pixels for the generated CSS and inline styles. Other sizes are
        /// offsets from it: at the default 11, headings are 13px, credits and tables 10px, and
        /// footer version text 9px.
        /// </summary>
        public int FontSize { get; set; } = 11;
        /// <summary>
        /// Colors read by the CSS builders for segment names, the page background and each
        /// delimiter class. Each color except EscapeColor has a Set...Color method taking a color
        /// name; EscapeColor can only be changed by code in this assembly.
        /// </summary>
        public System.Drawing.Color SegmentColor { get; internal set; } = System.Drawing.Color.RoyalBlue;
        public System.Drawing.Color BackColor { get; internal set; } = System.Drawing.Color.White;
        public System.Drawing.Color FieldColor { get; internal set; } = System.Drawing.Color.Blue;
        public System.Drawing.Color SubComponentColor { get; internal set; } = System.Drawing.Color.Purple;
        public System.Drawing.Color EscapeColor { get; internal set; } = System.Drawing.Color.Purple;
        public System.Drawing.Color ComponentColor { get; internal set; } = System.Drawing.Color.Purple;
        public System.Drawing.Color RepeatColor { get; internal set; } = System.Drawing.Color.Blue;
        /// <summary>
        /// DataColor is the body text color and also marks a generated column name that exists in
        /// the segment table. UndefinedColor marks missing tables and columns and colors the
        /// a.udata and a.useg classes.
        /// </summary>
        public System.Drawing.Color DataColor { get; internal set; } = System.Drawing.Color.Black;
        public System.Drawing.Color UndefinedColor { get; internal set; } = System.Drawing.Color.Red;
        public System.Drawing.Color HighlightColor { get; internal set; } = System.Drawing.Color.Yellow;
        /// <summary>
        /// Error holder shared by every method here. Its setter is private, so only this class
        /// replaces the instance.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();
        /// <summary>
        /// Turns embedded project images into the img src values used in report headers.
        /// </summary>
        private ImageHelperClass ImageHelper = new ImageHelperClass();
        /// <summary>
        /// Named-color table that the Set...Color methods use to validate and resolve color names.
        /// </summary>
        internal HTMLColorsClass MyColors = new HTMLColorsClass();
        /// <summary>
        /// XML document whose root element is the scratch node for HTMLEscaped.
        /// </summary>
        private HTXml aaXML = new HTXml();
        internal BaseHL7SyntaxColors MyBaseColors = new BaseHL7SyntaxColors();

        /// <summary>
        /// Builds the escaping element first, then stores the helper and key, then stops early if
        /// the key is not runnable. In that case the key's error is recorded and MyApplicationName
        /// and MyApplicationVersion stay null.
        /// </summary>
        public HTMLHL7Reports(SQLSchemaAPIKey oKey)
        {
            // This element must exist before any escaping, because HTMLEscaped writes into this
            // root and reads it back.
            aaXML.OpenFromString("<b></b>");
            aaXMLRoot = aaXML.GetRootElement();
            oVB = oKey.oVB;
            MyKey = oKey;
            if (!oKey.IsRunnable)
            {
                LastException.SetException(oKey.LastException);
                return;
            }
            // Name and version feed the left cell of every report footer through
            // HTMLFooterString().
            MyApplicationName = "UltraPort SQL Schema Engine (Enterprise)";
            MyApplicationVersion = MyKey.SchemaEngineVersion;
        }
        /// <summary>
        /// Footer text with page fields. Applications that honor the mso-field-code style replace
        /// the spans with the current page number and the page count. A plain browser ignores the
        /// style and shows the literal "Page 1 of 1".
        /// </summary>
        public string PageXofYHTML
        {
            get
            {
                return "Page <span style='mso-field-code:PAGE'>1</span> of <span style='mso-field-code:NUMPAGES'>1</span>";
            }
        }
        /// <summary>
        /// Shown on the left of every footer and escaped there. The constructor sets it only when
        /// the key is runnable.
        /// </summary>
        public string MyApplicationName { get; set; }
        public string MyApplicationVersion { get; set; }
        /// <summary>
        /// All color setters follow this pattern. The name must be known to MyColors; otherwise
        /// error 300501 is recorded and the color is left unchanged. On success the color is
        /// replaced and errors are cleared, and any exception is recorded as 34400. Every setter
        /// reports its method as "SetColor()".
        /// </summary>
        public bool SetSegmentColor(string ColorName)
        {
            
            try
            {
                

                // Validating first means GetColor is only called with a name MyColors recognizes.
                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                SegmentColor = MyColors.GetColor(ColorName);
                // Clearing after success means an error left by an earlier failed call no longer
                // shows in IsError.
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Changes the page background used by the body rule and, in the report CSS, by the table
        /// rule as well.
        /// </summary>
        public bool SetBackColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                BackColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Field delimiter color, applied through the hfd class that FieldDelimiterHTML emits.
        /// </summary>
        public bool SetFieldColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                FieldColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }

        /// <summary>
        /// Sub-component delimiter color, applied through the hscd class.
        /// </summary>
        public bool SetSubComponentColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                SubComponentColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Component delimiter color, applied through the hcd class.
        /// </summary>
        public bool SetComponentColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                ComponentColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Repeat delimiter color, applied through the hrd class.
        /// </summary>
        public bool SetRepeatColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                RepeatColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Besides the data classes, this color sets the default body text and the color of
        /// existing column names in segment reports.
        /// </summary>
        public bool SetDataColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                DataColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }

        /// <summary>
        /// Used for a.udata and a.useg, and for missing data tables and columns in the segment
        /// reports.
        /// </summary>
        public bool SetUndefinedColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                UndefinedColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        /// <summary>
        /// Same name validation and error codes as the other setters; the resolved color is stored
        /// in HighlightColor.
        /// </summary>
        public bool SetHighlightColor(string ColorName)
        {
            try
            {

                if (!MyColors.IsColor(ColorName))
                {
                    LastException.SetException("Color [" + ColorName + "] not found.", "SetColor()", 300501);
                    return false;
                }
                HighlightColor = MyColors.GetColor(ColorName);
                ClearErrors();
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "SetColor()", 34400);
                return false;
            }
        }
        
        /// <summary>
        /// Escapes text for HTML by setting it as the scratch element's text and reading back the
        /// serialized inner XML, so markup characters become entities. For example, "a&lt;b &amp;
        /// c" comes back as "a&amp;lt;b &amp;amp; c". Empty input returns "" without touching the
        /// element. Null input throws on Length, which is caught, so it also yields "", as does any
        /// other failure.
        /// </summary>
        private string HTMLEscaped(string sValue)
        {
            try
            {
                if (sValue.Length > 0)
                {
                    // Setting InnerText replaces whatever text the previous call left, so one
                    // call's result never carries over into the next.
                    aaXMLRoot.InnerText = sValue;
                    return aaXMLRoot.InnerXml;
                }
                return "";
            }catch { return ""; }
        }

        /// <summary>
        /// Shorthand for oVB.DQuote. Its result is written directly after "class=" or "title=" with
        /// no quotes added, so it alone determines how each attribute value is delimited.
        /// </summary>
        private string DQ(string sValue)
        {
           return oVB.DQuote(sValue);
        }
        /// <summary>
        /// Overload that takes the delimiter from the message's encoder and passes the segment and
        /// field arguments through.
        /// </summary>
        internal string FieldDelimiterHTML(HTSQLHL7Message oMessage,string sSegName = "", int intFieldNum = 0)
        {
            return FieldDelimiterHTML(oMessage.MyEncoder.FieldDelimiter, sSegName, intFieldNum);
        }
        /// <summary>
        /// Wraps the field delimiter in an anchor of class hfd with the tooltip "Field Delimiter",
        /// so the CSS from GetInternalClasses colors it with FieldColor. The character is escaped,
        /// so a delimiter such as "&amp;" arrives as "&amp;amp;". Any exception yields an empty
        /// string.
        /// </summary>
        internal string FieldDelimiterHTML(string sDelimiter, string sSegName = "", int intFieldNum = 0)
        {
            try
            {
                string sReturn = "";
                if (sSegName.Length > 0)
                {
                    sReturn = "<a class=" + DQ("hfd") + " title=" + DQ("Field Delimiter") + ">" + HTMLEscaped(sDelimiter) + "</a>";
                }
                else
                {
                    sReturn = "<a class=" + DQ("hfd") + " title=" + DQ("Field Delimiter") + ">" + HTMLEscaped(sDelimiter) + "</a>";
                    
                }
                return sReturn;
            }catch { return ""; }
        }
        /// <summary>
        /// Overload that reads the component delimiter from the message's encoder.
        /// </summary>
        internal string ComponentDelimiterHTML(HTSQLHL7Message oMessage, string sAdditionalInfo = "")
        {
            return ComponentDelimiterHTML(oMessage.MyEncoder.ComponentDelimiter, sAdditionalInfo);
        }

            /// <summary>
            /// Wraps the component delimiter in an anchor of class hcd. A non-empty sAdditionalInfo
            /// is appended to the tooltip: info "2" gives the title "Component Delimiter: 2". There
            /// is no try/catch here, so exceptions reach the caller.
            /// </summary>
            internal string ComponentDelimiterHTML(string sDelimiter, string sAdditionalInfo = "")
        {
            string sTitle = "";
            if (sAdditionalInfo.Length > 0)
            {
                sTitle = DQ("Component Delimiter: " + sAdditionalInfo);

            }
            else
            {
                sTitle = DQ("Component Delimiter");

            }
            return "<a class=" + DQ("hcd") + " title=" + sTitle + ">" + HTMLEscaped(sDelimiter) + "</a>";
        }
        /// <summary>
        /// Overload that reads the sub-component delimiter from the message's encoder.
        /// </summary>
        internal string SubComponentDelimiterHTML(HTSQLHL7Message oMessage)
        {
            return SubComponentDelimiterHTML(oMessage.MyEncoder.SubComponentDelimiter);
        }
        /// <summary>
        /// Sub-component delimiter as an hscd anchor with a fixed tooltip, colored through
        /// SubComponentColor.
        /// </summary>
        internal string SubComponentDelimiterHTML(string sDelimiter)
        {
            return "<a class=" + DQ("hscd") + " title=" + DQ("SubComponent Delimiter") + ">" + HTMLEscaped(sDelimiter) + "</a>";
        }
        /// <summary>
        /// Overload that reads the repeat delimiter from the message's encoder.
        /// </summary>
        internal string RepeatDelimiterHTML(HTSQLHL7Message oMessage)
        {
            return RepeatDelimiterHTML(oMessage.MyEncoder.RepeatDelimiter);
        }
        /// <summary>
        /// Repeat delimiter as an hrd anchor, colored through RepeatColor.
        /// </summary>
        internal string RepeatDelimiterHTML(string sDelimiter)
        {
            return "<a class=" + DQ("hrd") + " title=" + DQ("Repeat Delimiter") + ">" + HTMLEscaped(sDelimiter) + "</a>";
        }
        /// <summary>
        /// Overload that reads the escape delimiter from the message's encoder.
        /// </summary>
        internal string EscapeDelimiterHTML(HTSQLHL7Message oMessage)
        {
            return EscapeDelimiterHTML(oMessage.MyEncoder.EscapeDelimiter);
        }
        /// <summary>
        /// Escape delimiter as an hed anchor, colored through EscapeColor.
        /// </summary>
        internal string EscapeDelimiterHTML(string sDelimiter)
        {
            return "<a class=" + DQ("hed") + " title=" + DQ("Escape Delimiter") + ">" + HTMLEscaped(sDelimiter) + "</a>";
        }

        /// <summary>
        /// Builds the column name for one component of a segment field. For example, ("PID", 3, 1)
        /// gives "PID_F3_C1". OBX field 5, in any letter case, maps to the single column
        /// "OBX_ResultData" whatever the component. Otherwise the segment text is kept as given, so
        /// "pid" gives "pid_F3_C1".
        /// </summary>
        private string GetColumnName(string strSegment, int intField, int intColumn)
        {
            if (strSegment.ToUpper() == "OBX" && intField == 5)
            {
                return "OBX_ResultData";
            }
            else
            {
                return strSegment + "_F" + intField.ToString() + "_C" + intColumn.ToString();
            }

        }
        /// <summary>
        /// CSS for displaying raw messages: a body rule built from BackColor, DataColor and
        /// FontSize, one anchor rule per delimiter class, the undefined and data classes, and the
        /// segment class. With blnIncludeStyleTags the rules are wrapped in a style element ready
        /// to place in a head section.
        /// </summary>
        public string GetInternalClasses(bool blnIncludeStyleTags = false)
        {
            StringBuilder sbReturn = new StringBuilder("");
            string strCrLf = oVB.VBCrLf;
            string strReturn = "";
            if (blnIncludeStyleTags)
            {
                sbReturn.Append("<style>" + strCrLf);
            }
            // One ColorHTMLRGB instance is reused, and each rule reads its current color. The
            // order of the Reset calls therefore decides which color each rule gets.
            ColorHTMLRGB oColor = new ColorHTMLRGB(BackColor);
            ColorHTMLRGB oData = new ColorHTMLRGB(DataColor);
            // Body rule. With the default settings it gives a white background, black text and an
            // 11px tahoma font.
            strReturn = "body {background-color:" + oColor.HTMLValueRGB() + ";color:" + oData.HTMLValueRGB() + ";font-family: tahoma;font-size:" + FontSize.ToString() + "px;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(FieldColor);
            strReturn = "a.hfd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(ComponentColor);
            strReturn = "a.hcd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(SubComponentColor);
            strReturn = "a.hscd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(RepeatColor);
            strReturn = "a.hrd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(EscapeColor);
            strReturn = "a.hed {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(UndefinedColor);
            strReturn = "a.udata {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            // There is no Reset before this line, so a.useg shares UndefinedColor with a.udata and
            // only adds bold, for undefined segment names.
            strReturn = "a.useg {color:" + oColor.HTMLValueRGB() + ";font-weight: bold;text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(DataColor);
            strReturn = "a.cdata {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            // p.data also keeps DataColor from the previous Reset. It uses a monospaced font with
            // preserved whitespace so message text keeps its spacing.
            strReturn = "p.data {color:" + oColor.HTMLValueRGB() + ";font-family: courier;white-space: pre;font-size: " + FontSize.ToString() + "px;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(SegmentColor);
            strReturn = "a.seg {color:" + oColor.HTMLValueRGB() + ";font-weight: bold;text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            if (blnIncludeStyleTags)
            {
                sbReturn.Append("</style>" + strCrLf);
            }
            return sbReturn.ToString();

        }
        /// <summary>
        /// CSS for the generated reports. It contains the same delimiter and data classes as
        /// GetInternalClasses plus the layout classes the report bodies use: h3 headings, credits,
        /// four indent levels and label and data spans.
        /// </summary>
        public string GetInternalClassesForReports(bool blnIncludeStyleTags = false)
        {
            StringBuilder sbReturn = new StringBuilder("");
            string strCrLf = oVB.VBCrLf;
            string strReturn = "";
            if (blnIncludeStyleTags)
            {
                sbReturn.Append("<style>" + strCrLf);
            }
            ColorHTMLRGB oColor = new ColorHTMLRGB(BackColor);
            // oColor holds DataColor for the body and table text, while both background values
            // come from HTMLColorValueRGB(BackColor).
            oColor.Reset(DataColor);
            strReturn = "body {font-family: tahoma;color:" + oColor.HTMLValueRGB() + ";background-color:" + HTMLColorValueRGB(BackColor) + ";font-size:" + FontSize.ToString() + "px;}" + strCrLf;
            sbReturn.Append(strReturn);

            strReturn = "table {font-family: tahoma;color:" + oColor.HTMLValueRGB() + ";background-color:" + HTMLColorValueRGB(BackColor) + ";font-size:" + FontSize.ToString() + "px;border:none}" + strCrLf;
            sbReturn.Append(strReturn);
            // Heading and credit sizes are offsets of FontSize: at 11 they are 13px and 10px.
            strReturn = "div.h3 {font-weight: bold;font-size:" + (FontSize + 2).ToString() + "px;text-align:center;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "div.credits {font-weight: bold;font-size:" + (FontSize - 1).ToString() + "px;text-align:right;}" + strCrLf;
            sbReturn.Append(strReturn);
            // Indent levels step by about 15px (1, 15, 30 and 45px). The segment report nests
            // field lines in level1 and component tables in level2.
            strReturn = "div.level0 {margin-left:1px;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "div.level1 {margin-left:15px;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "div.level2 {margin-left:30px;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "div.level3 {margin-left:45px;}" + strCrLf;
            sbReturn.Append(strReturn);


            strReturn = "span.label {font-weight:bold;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "span.data {font-weight:normal;}" + strCrLf;
            sbReturn.Append(strReturn);
            // These two span classes use fixed blue and red rather than the configurable colors,
            // so the Set...Color methods do not change them.
            strReturn = "span.datablue {font-weight:normal;color:blue;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "span.datared {font-weight:normal;color:red;}" + strCrLf;
            sbReturn.Append(strReturn);




            oColor.Reset(FieldColor);
            strReturn = "a.hfd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(ComponentColor);
            strReturn = "a.hcd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(SubComponentColor);
            strReturn = "a.hscd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(RepeatColor);
            strReturn = "a.hrd {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(EscapeColor);
            strReturn = "a.hed {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(UndefinedColor);
            strReturn = "a.udata {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            // As in GetInternalClasses, a.useg keeps UndefinedColor because no Reset comes between
            // the two rules.
            strReturn = "a.useg {color:" + oColor.HTMLValueRGB() + ";font-weight: bold;text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(DataColor);
            strReturn = "a.cdata {color:" + oColor.HTMLValueRGB() + ";text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            strReturn = "p.data {color:" + oColor.HTMLValueRGB() + ";font-family: courier;white-space: pre;font-size: " + FontSize.ToString() + "px;}" + strCrLf;
            sbReturn.Append(strReturn);
            oColor.Reset(SegmentColor);
            strReturn = "a.seg {color:" + oColor.HTMLValueRGB() + ";font-weight: bold;text-decoration: none;}" + strCrLf;
            sbReturn.Append(strReturn);
            if (blnIncludeStyleTags)
            {
                sbReturn.Append("</style>" + strCrLf);
            }
            return sbReturn.ToString();

        }
        /// <summary>
        /// Uppercases the name, looks the segment up in the key's vendor definition and renders it
        /// with the definition overload. Failures are recorded under 45012 and return "".
        /// </summary>
        public string CreateSegmentReport(string segmentName, string sReportTitle = "HL7 Segments")
        {
            try
            {
                ClearErrors();
                if (!IsRunnable)
                {
                    SetException("Key is not runnable!", "Fatal Error", 100003);
                    return "";
                }
                // Created on first use and kept, so later segment reports reuse the same schema
                // info.
                if (MySchemaInfo == null)
                {
                    MySchemaInfo = MyKey.NewSQLSchemaInfo();
                }

                // Uppercasing means "pid" and "PID" resolve to the same definition.
                HL7DataSegmentDef oSegDef = MyKey.VendorDefinition.GetSegment(segmentName.ToUpper());
                return CreateSegmentReport(oSegDef, sReportTitle);
            }catch(Exception ex)
            {
                LastException.SetException(ex.Message, "CreateSegmentReport()", 45012);
                return "";
            }
        }
        /// <summary>
        /// Renders a full HTML page for one segment. It contains a header with an icon, the segment
        /// name, description, field count and table status; then a vendor block; then one entry per
        /// field with its data type and a component table from DataTypeReportHTML; and finally the
        /// shared footer. The same builders are reused for each piece by resetting them to a new
        /// tag and class.
        /// </summary>
        public string CreateSegmentReport(HL7DataSegmentDef oSegDef, string sReportTitle = "HL7 Segment Report")
        {
            try
            {
                // Clearing first means IsError afterwards reflects only this call. IsRunnable may
                // then copy in the key's error, which SetException replaces with a fatal message
                // numbered 100003.
                ClearErrors();
                if (!IsRunnable)
                {
                    SetException("Key is not runnable!", "Fatal Error", 100003);
                    return "";
                }
                if (MySchemaInfo == null)
                {
                    MySchemaInfo = MyKey.NewSQLSchemaInfo();
                }

                // The helper's line break separates the top-level parts of the page.
                string strCrLf = oVB.VBCrLf;
                StringBuilder sbReturn = new StringBuilder("");
                HL7HTMLTagBuilder oBody = new HL7HTMLTagBuilder("body", "");
                HL7HTMLTagBuilder oSpan = new HL7HTMLTagBuilder("span", "");
                HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("div", "");
                HL7HTMLTagBuilder oHeader = new HL7HTMLTagBuilder("header", "");
                HL7HTMLTagBuilder oImage = new HL7HTMLTagBuilder("img", "");
                // The caller's title is escaped before it goes into the title element.
                string strTemp = "<html>" + strCrLf + "<title>" + HTMLEscaped(sReportTitle) + "</title>" + strCrLf + "<head>" + strCrLf;
                sbReturn.Append(strTemp);
                // The styles are embedded in the head so the page needs no external stylesheet.
                strTemp = GetInternalClassesForReports(true);
                sbReturn.Append(strTemp + "</head>" + strCrLf);
                // The icon is converted from a project resource into an img src value as PNG and
                // floated left at 48px, so the heading text flows beside it.
                oImage.Src = ImageHelper.ImageToHTMLSRCValue(UltraPortSQLObjects.Properties.Resources.HL7GreyGlobe, ImageFormat.Png);
                oImage.Width = "48px";
                oImage.Height = "48px";
                oImage.Float = "left";
                oImage.PaddingRight = "15px";
                oHeader.AddToInnerText(oImage.Value);
                oHeader.AddCRLF(1);
                //The span tag will be reused but not kept for use.
                oDiv.Reset("div", "h3");
                // Heading lines, each separated by a break: the segment name in blue between
                // brackets, the escaped description, then the field count.
                oDiv.InnerTextValue = "Report for HL7 Segment [ ";
                oSpan.Reset("span", "datablue");
                oSpan.InnerTextValue = oSegDef.SegmentName;
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddToInnerText(" ]");
                oDiv.AddBreaks(1);
                oSpan.Reset("span", "label");
                oSpan.InnerTextValue = "Description: ";
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "datablue");
                oSpan.InnerTextValue = HTMLEscaped(oSegDef.Description);
                oSpan.FontWeight = "Normal";
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddBreaks(1);
                oSpan.Reset("span", "");
                oSpan.FontSize = FontSize.ToString() + "px";
                oSpan.FontWeight = "Normal";
                // The count covers every defined field, including the reserved MSH fields that are
                // later shown without a data type.
                oSpan.InnerTextValue = oSegDef.Fields.Count.ToString() + " Defined HL7 Data Fields";
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddBreaks(1);
                // Table status has three cases: no tables (a message in UndefinedColor), only the
                // A table, or both A and B tables named together.
                UPSHL7SegmentTables oSegs = MySchemaInfo.GetUPSHL7SegmentTables(oSegDef.SegmentName);
                oSpan.Reset("span", "data");
                if (!oSegs.Exists)
                {
                    oSpan.ForeColor = HTMLColorValueRGB(UndefinedColor);
                    oSpan.FontSize = FontSize.ToString() + "px";
                    oSpan.InnerTextValue = HTMLEscaped("No Segment Data Tables!");
                    oDiv.AddToInnerText(oSpan.Value);
                }
                else if (!oSegs.BTableExists)
                {
                    oSpan.AddToInnerText("Segment Data Table: ");
                    oSpan.FontSize = FontSize.ToString() + "px";
                    oDiv.AddToInnerText(oSpan.Value);
                    oSpan.Reset("span", "datablue");
                    oSpan.FontSize = FontSize.ToString() + "px";
                    oSpan.AddToInnerText(HTMLEscaped(oSegs.ATable.TableName));
                    oDiv.AddToInnerText(oSpan.Value);
                }
                else
                {
                    oSpan.AddToInnerText("2 Segment Data Tables: ");
                    oSpan.FontSize = FontSize.ToString() + "px";
                    oDiv.AddToInnerText(oSpan.Value);
                    oSpan.Reset("span", "datablue");
                    oSpan.FontSize = FontSize.ToString() + "px";
                    string strShow = oSegs.ATable.TableName + " and " + oSegs.BTable.TableName;
                    oSpan.AddToInnerText(HTMLEscaped(strShow));
                    oDiv.AddToInnerText(oSpan.Value);
                }

                // The header closes with a horizontal rule and becomes the first content of the
                // body.
                oHeader.AddToInnerText(oDiv.Value);
                oHeader.AddHR();
                oBody.AddToInnerText(oHeader.Value);
                // Vendor block showing the name, version and description of the definition loaded
                // in the key, each value escaped.
                oDiv.Reset("div", "level0");
                oSpan.Reset("span", "label");
                oSpan.InnerTextValue = "HL7 Vendor: ";
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "datablue");
                oSpan.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.VendorName);
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "label");
                oSpan.InnerTextValue = " Version: ";
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "datablue");
                oSpan.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.VendorVersion);
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddBreaks(1);

                oSpan.Reset("span", "label");
                oSpan.InnerTextValue = "Description: ";
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "datablue");
                oSpan.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.VendorDescription);
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddHR();
                oDiv.AddBreaks(1);
                oDiv.AddCRLF(1);
                oBody.AddToInnerText(oDiv.Value);
                // Reusable spans for the field entries. oLevel1 collects every field's markup
                // across the whole loop and is added to the body only once, after the loop.
                HL7HTMLTagBuilder oLabel = new HL7HTMLTagBuilder("span", "label");
                HL7HTMLTagBuilder oData = new HL7HTMLTagBuilder("span", "data");
                HL7HTMLTagBuilder oDataBlue = new HL7HTMLTagBuilder("span", "datablue");
                HL7HTMLTagBuilder oLevel1 = new HL7HTMLTagBuilder("div", "level1");
                HL7HTMLTagBuilder oLevel2 = new HL7HTMLTagBuilder("div", "level2");
                HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(1, "", "", "");
               
                int intR;
                oTable.AddRows(oSegDef.Fields.Count, "" , "");
                // Fields are stored 0-based but shown 1-based through intF, so index 0 prints as
                // "Field #1".
                for (intR = 0; intR < oSegDef.Fields.Count; intR++)
                {   
                    HL7DataFieldDef oField;
                    oLevel2.InnerTextValue = "";
                    oLevel2.FontSize = (FontSize - 1).ToString();
                    int intF = intR + 1;

                    oField = oSegDef.Fields[intR];
                    // The first two MSH fields hold the delimiter characters themselves. They get
                    // a fixed explanation from the vendor definition instead of a data type and
                    // table. Only a segment named exactly "MSH" matches.
                    if (oSegDef.SegmentName == "MSH" && intF < 3)
                    {
                        if (intF == 1)
                        {
                            oLabel.InnerTextValue = "Field #" + intF.ToString();
                            oData.InnerTextValue = " of the MSH segment is reserved for the field delimiter character [ ";
                            oDataBlue.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.FieldDelimiter);
                            oData.AddToInnerText(oDataBlue.Value + " ]");
                            oLabel.AddToInnerText(oData.Value);
                            // Field 1 ends with two breaks, while field 2 ends with a horizontal
                            // rule that separates the reserved pair from the normal fields.
                            oLabel.AddBreaks(2);
                            oLabel.AddCRLF(1);
                            oLevel1.AddToInnerText(oLabel.Value);
                        }
                        if (intF == 2)
                        {
                            oLabel.InnerTextValue = "Field #" + intF.ToString();
                            oData.InnerTextValue = " of the MSH segment is reserved for the encoding characters [ ";
                            oDataBlue.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.EncodingCharacters);
                            oData.AddToInnerText(oDataBlue.Value + " ]");
                            oLabel.AddToInnerText(oData.Value);
                            oLabel.AddHR();
                            oLabel.AddBreaks(1);
                            oLabel.AddCRLF(1);
                            oLevel1.AddToInnerText(oLabel.Value);
                        }

                    }
                    else
                    {
                        // Line for a normal field: the data type name and its number of components
                        // in blue between brackets, followed by the escaped field description.
                        oLabel.InnerTextValue = "Field #" + intF.ToString() + " Data Type: [";
                        oDataBlue.InnerTextValue = HTMLEscaped(oField.HL7DataType.DataTypeName);
                        oLabel.AddToInnerText(oDataBlue.Value);
                        oLabel.AddToInnerText("] Components [");
                        oDataBlue.InnerTextValue = oField.HL7DataType.NumberOfComponents.ToString();
                        oLabel.AddToInnerText(oDataBlue.Value);
                        oLabel.AddToInnerText("] - ");
                        oData.InnerTextValue = HTMLEscaped(oField.Description);
                        oLabel.AddToInnerText(oData.Value);
                        oLabel.AddBreaks(1);
                        oLevel1.AddToInnerText(oLabel.Value);
                        oLevel1.AddCRLF(1);
                        // OBX field 5 can hold any data type, so its entry gets a note and the
                        // single column name OBX_ResultData, matching GetColumnName.
                        // DataTypeReportHTML returns "" for this field, so the nested div that
                        // follows stays empty.
                        if (oSegDef.SegmentName == "OBX" && intF == 5)
                        {
                            oLevel2.Reset("span", "");
                            oLevel2.FontSize = (FontSize - 1).ToString() + "px";
                            oLevel2.ForeColor = "blue";
                            string strNote = "NOTE: Field #5 of the OBX segment can contain ANY HL7 data type. The actual data type is derived from the VALUE in Field #2 Component #1.";
                            oLevel2.AddToInnerText(HTMLEscaped(strNote));
                            oLevel2.AddBreaks(1);
                            oLevel1.AddToInnerText(oLevel2.Value);
                            oLevel2.Reset("span", "data");
                            oLevel2.AddToInnerText("Data Column: ");
                            oLevel1.AddToInnerText(oLevel2.Value);
                            oLevel2.Reset("span", "datablue");
                            oLevel2.AddToInnerText("OBX_ResultData");
                            oLevel1.AddToInnerText(oLevel2.Value);
                            oLevel1.AddBreaks(1);
                            oLevel1.AddCRLF(1);

                        }
                        // The component table sits in a level2 div inside the field's level1
                        // block, and each field entry ends with a horizontal rule.
                        oLevel2.Reset("div", "level2");
                        oLevel2.InnerTextValue = DataTypeReportHTML(oField, oSegDef, oSegs);
                        oLevel1.AddToInnerText(oLevel2.Value);
                        oLevel1.AddHR();
                        oLevel1.AddBreaks(1);
                        oLevel1.AddCRLF(1);
                    }
                }
                // After the loop the body receives all field entries and the footer. The page then
                // ends with the body builder's markup followed by the closing html tag.
                oBody.AddCRLF(1);
                oBody.AddToInnerText(oLevel1.Value); 
                oBody.AddToInnerText(HTMLFooterString());
                oBody.AddCRLF(1);
                strTemp = oBody.Value + strCrLf + "</html>";
                sbReturn.Append(strTemp);
                return sbReturn.ToString();
            }catch(Exception ex)
            {
                // A failure anywhere, such as a field whose data type is null, leaves IsError set
                // with code 45012 and returns "".
                LastException.SetException(ex.Message, "CreateSegmentReport()", 45012);
                return "";
            }
        }
        /// <summary>
        /// Builds the four-column component table for one field: component number, generated column
        /// name, component type and description. A column name is colored DataColor when that
        /// column exists in the segment's table and UndefinedColor when it does not.
        /// </summary>
        internal string DataTypeReportHTML(HL7DataFieldDef oField, HL7DataSegmentDef oSeg, UPSHL7SegmentTables oSegs)
        {
            try
            {
                // OBX field 5 has no fixed type, so no table is produced for it.
                if(oField.FieldNumber == 5 && oSeg.SegmentName == "OBX")
                {
                    return "";
                }
                HL7DataTypeDef oType = oField.HL7DataType;
                HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(4, "", "", "");
                HL7HTMLTagBuilder oTD = new HL7HTMLTagBuilder("td", "");
                HL7HTMLTagBuilder oTDCol = new HL7HTMLTagBuilder("td", "");
                HL7HTMLTagBuilder oTDType = new HL7HTMLTagBuilder("td", "");
                HL7HTMLTagBuilder oTDDesc = new HL7HTMLTagBuilder("td", "");
                oTable.TableMain.FontSize = (FontSize-1).ToString() + "px";
                // One header row plus one row per component: a type with 3 components gives 4
                // rows, indexes 0 to 3.
                oTable.AddRows(oType.NumberOfComponents+1, "","");
                oTD.PaddingRight = "5px";
                oTD.WhiteSpace = "nowrap";
                oTD.TextAlign = "center";
                oTD.FontWeight = "bold";
                oTD.VerticalAlign = "top";
                // Cells are cloned from template builders so each cell holds its own styles. Later
                // changes to a template do not reach cells already placed.
                oTDCol = oTD.Clone();
                oTDType = oTD.Clone();
                oTDDesc = oTD.Clone();
                // The description column takes the remaining width and may wrap, while the other
                // columns stay narrow and unwrapped.
                oTDDesc.PaddingRight = "";
                oTDDesc.Width = "100%";
                oTDDesc.WhiteSpace = "";
                oTDDesc.TextAlign = "left";
                oTDDesc.VerticalAlign = "top";
                oTable.Rows[0].MyColumns[0] = oTD.Clone();
                oTable.Rows[0].MyColumns[1] = oTDCol.Clone();
                oTable.Rows[0].MyColumns[2] = oTDType.Clone();
                oTable.Rows[0].MyColumns[3] = oTDDesc.Clone();
                oTable.Rows[0].MyColumns[0].AddToInnerText("Component");
                oTable.Rows[0].MyColumns[1].AddToInnerText("Column");
                oTable.Rows[0].MyColumns[2].AddToInnerText("Type");
                oTable.Rows[0].MyColumns[3].AddToInnerText("Description");
                // After the header row the templates drop bold, and oTDCol and oTDType are cloned
                // again so data rows are not bold. oTDDesc keeps its left alignment and full
                // width.
                oTD.TextDecoration = "";
                oTD.WhiteSpace = "nowrap"; 
                oTDDesc.TextDecoration = "";
                oTD.FontWeight = "";
                oTDDesc.FontWeight = "";
                oTDCol = oTD.Clone();
                oTDType = oTD.Clone();
                int intC;
                for (int intR = 1; intR < oTable.Rows.Count; intR++)
                {
                    intC = intR;
                    oTable.Rows[intR].MyColumns[0] = oTD.Clone();
                    oTable.Rows[intR].MyColumns[1] = oTDCol.Clone();
                    oTable.Rows[intR].MyColumns[2] = oTDType.Clone();
                    oTable.Rows[intR].MyColumns[3] = oTDDesc.Clone();

                    oTable.Rows[intR].MyColumns[0].InnerTextValue = "# " + intC.ToString() + " ";
                    // Column names follow segment_F{field}_C{component}: field 3, component 2 of
                    // PID gives "PID_F3_C2".
                    string col = oSeg.SegmentName + "_F" + oField.FieldNumber.ToString() + "_C" + intR.ToString();
                    bool blnIsUPS = false;
                    // Fields 1 to 40 are checked against the A table when the segment has tables;
                    // higher field numbers are checked against the B table only when it exists.
                    // The key is the uppercased "TABLE.COLUMN", so an A table named PidTable gives
                    // "PIDTABLE.PID_F3_C2".
                    if (oField.FieldNumber <= 40)
                    {
                        if (oSegs.Exists)
                        {
                            string strKey = "";
                            strKey = oSegs.ATable.TableName.ToUpper() + "." + col.ToUpper();
                            // A non-negative IndexOfKey means the column is present in the table's
                            // column list.
                            if ((oSegs.ATable.UPSColumns.IndexOfKey(strKey)) >= 0) { blnIsUPS = true; }
                        }

                        if (blnIsUPS)
                        {

                            oTable.Rows[intR].MyColumns[1].ForeColor = HTMLColorValueRGB(DataColor);
                        }
                        else
                        {
                            oTable.Rows[intR].MyColumns[1].ForeColor = HTMLColorValueRGB(UndefinedColor);

                        }
                        oTable.Rows[intR].MyColumns[1].InnerTextValue = HTMLEscaped(col);
                        
                    }
                    else
                    {
                        if (oSegs.BTableExists)
                        {
                            string strKey = "";
                            strKey = oSegs.BTable.TableName.ToUpper() + "." + col.ToUpper();
                            if ((oSegs.BTable.UPSColumns.IndexOfKey(strKey)) >= 0) { blnIsUPS = true; }
                        }
                        if (blnIsUPS)
                        {

                            oTable.Rows[intR].MyColumns[1].ForeColor = HTMLColorValueRGB(DataColor);
                        }
                        else
                        {
                            oTable.Rows[intR].MyColumns[1].ForeColor = HTMLColorValueRGB(UndefinedColor);

                        }
                        oTable.Rows[intR].MyColumns[1].InnerTextValue = HTMLEscaped(col);
                    }
                    // The component list is 0-based, so row intR shows ComponentList[intR - 1]. If
                    // the list holds fewer entries than NumberOfComponents, this lookup throws and
                    // the whole table becomes "".
                    oTable.Rows[intR].MyColumns[2].InnerTextValue = "[" + oType.ComponentList[intC - 1].ComponentTypeName + "]";
                    string strDesc = HTMLEscaped(oType.ComponentList[intC - 1].Description);
                    oTable.Rows[intR].MyColumns[3].InnerTextValue = strDesc;
                }
                // Any failure returns "" without recording an error, so the field entry simply
                // lacks its table.
                return oTable.Value;
            }catch  { return ""; }
        }
        /// <summary>
        /// Three-column version of the component table for a data type alone, without column names.
        /// It uses the same header styling and row count and also falls back to "" on failure.
        /// </summary>
        internal string DataTypeReportHTML(HL7DataTypeDef oType)
        {
            try
            {
                HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(3, "", "", "");
                HL7HTMLTagBuilder oTD = new HL7HTMLTagBuilder("td", "");
                HL7HTMLTagBuilder oTDType = new HL7HTMLTagBuilder("td", "");
                HL7HTMLTagBuilder oTDDesc = new HL7HTMLTagBuilder("td", "");
                // Table text is one pixel smaller than FontSize.
                oTable.TableMain.FontSize = (FontSize - 1).ToString() + "px";
                oTable.AddRows(oType.NumberOfComponents + 1, "", "");
                oTD.PaddingRight = "5px";
                oTD.WhiteSpace = "nowrap";
                oTD.TextAlign = "center";
                oTD.FontWeight = "bold";
                oTD.VerticalAlign = "top";
                oTDType = oTD.Clone();
                oTDDesc = oTD.Clone();
                oTDDesc.PaddingRight = "";
                oTDDesc.Width = "100%";
                oTDDesc.WhiteSpace = "";
                oTDDesc.TextAlign = "left";
                oTDDesc.VerticalAlign = "top";
                oTable.Rows[0].MyColumns[0] = oTD.Clone();
                oTable.Rows[0].MyColumns[1] = oTDType.Clone();
                oTable.Rows[0].MyColumns[2] = oTDDesc.Clone();
                oTable.Rows[0].MyColumns[0].AddToInnerText("Component");
                oTable.Rows[0].MyColumns[1].AddToInnerText("Type");
                oTable.Rows[0].MyColumns[2].AddToInnerText("Description");
                oTD.TextDecoration = "";
                oTD.WhiteSpace = "nowrap";
                oTDDesc.TextDecoration = "";
                oTD.FontWeight = "";
                oTDDesc.FontWeight = "";
                oTDType = oTD.Clone();
                int intC;
                for (int intR = 1; intR < oTable.Rows.Count; intR++)
                {
                    intC = intR;
                    oTable.Rows[intR].MyColumns[0] = oTD.Clone();
                    oTable.Rows[intR].MyColumns[1] = oTDType.Clone();
                    oTable.Rows[intR].MyColumns[2] = oTDDesc.Clone();

                    oTable.Rows[intR].MyColumns[0].InnerTextValue = "# " + intC.ToString() + " ";
                    oTable.Rows[intR].MyColumns[1].InnerTextValue = "[" + oType.ComponentList[intC - 1].ComponentTypeName + "]";
                    string strDesc = HTMLEscaped(oType.ComponentList[intC - 1].Description);
                    oTable.Rows[intR].MyColumns[2].InnerTextValue = strDesc;
                }
                return oTable.Value;
            }
            catch { return ""; }
        }
        /// <summary>
        /// Renders one HTML page listing every segment in the vendor definition with its field
        /// count, description and data table status. These entries follow a summary and the
        /// definition's delimiter and framing characters.
        /// </summary>
        public string CreateAllSegmentsReport(string sReportTitle = "HL7 Segments")
        {
            try
            {
                ClearErrors();
                if (!IsRunnable)
                {
                    SetException("Key is not runnable!", "Fatal Error", 100003);
                    return "";
                }
                if (MySchemaInfo == null)
                {
                    MySchemaInfo = MyKey.NewSQLSchemaInfo();
                }
                string strCrLf = oVB.VBCrLf;
                StringBuilder sbReturn = new StringBuilder("");
                // The segments are listed in the order the definition returns them.
                List<HL7DataSegmentDef> oSegs = MyKey.VendorDefinition.GetAllSegments();
                string strTemp = "<html>" + strCrLf + "<title>" + HTMLEscaped(sReportTitle) + "</title>" + strCrLf + "<head>" + strCrLf;
                HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("div", "");
                HL7HTMLTagBuilder oDiv2 = new HL7HTMLTagBuilder("div", "");
                // This builder produces the header element that holds the icon and summary, and
                // its markup is appended straight to the output.
                HL7HTMLTagBuilder oBody = new HL7HTMLTagBuilder("header", "");
                sbReturn.Append(strTemp);
                strTemp = GetInternalClassesForReports(true);
                sbReturn.Append(strTemp + "</head>" + strCrLf);

                oDiv.Reset("div", "");
                HL7HTMLTagBuilder oImage = new HL7HTMLTagBuilder("img", "");
                HL7HTMLTagBuilder oSpan = new HL7HTMLTagBuilder("span", "");
                oImage.Src = ImageHelper.ImageToHTMLSRCValue(UltraPortSQLObjects.Properties.Resources.HL7Large128, ImageFormat.Png);
                oImage.Width = "48px";
                oImage.Height = "48px";
                oImage.Float = "left";
                oImage.PaddingRight = "15px";
                oBody.AddToInnerText(oImage.Value);
                oBody.AddCRLF(1);
                oDiv.FontSize = (FontSize + 2).ToString() + "px";
                oDiv.FontWeight = "bold";
                oDiv.AddCRLF(1);
                oDiv.AddToInnerText("HL7 Definition");
                oDiv2.AddToInnerText(oDiv.Value);
                oDiv.Reset("div", "");
                oSpan.Reset("span", "");
                oSpan.FontSize = (FontSize + 1).ToString() + "px";
                oSpan.FontWeight = "bold";
                // The summary counts both segments and data types; the data type list is fetched
                // only to count it.
                oSpan.InnerTextValue = oSegs.Count.ToString() + " Defined Segments / " + MyKey.VendorDefinition.GetAllDataTypes().Count.ToString() + " Defined HL7 Data Types";
                oSpan.AddBreaks(1);
                HL7HTMLTagBuilder oSpan2 = new HL7HTMLTagBuilder("span", "");
                oSpan2.FontSize = FontSize.ToString() + "px";
                // The long date format follows the current culture.
                oSpan2.InnerTextValue = System.DateTime.Now.ToLongDateString();
                oSpan2.FontWeight = "normal";
                oSpan2.AddBreaks(1);
                oSpan.AddToInnerText(oSpan2.Value);
                oSpan.AddBreaks(1);
                oSpan.AddHR();
                oDiv.AddToInnerText(oSpan.Value);
                oDiv2.AddToInnerText(oDiv.Value);
                oDiv2.AddCRLF(1);
                oBody.AddToInnerText(oDiv2.Value);
                sbReturn.Append(oBody.Value);
                oDiv2.Reset("div", "");

                oDiv.Reset("div", "level0");
                oSpan.Reset("span", "");
                oSpan.FontWeight = "bold";
                oSpan.AddToInnerText("Definition Name: ");
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "");
                oSpan.ForeColor = "blue";
                oSpan.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorName));
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "");
                oSpan.FontWeight = "bold";
                oSpan.AddToInnerText(" Version: ");
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "");
                oSpan.ForeColor = "blue";
                oSpan.AddToInnerText(MyKey.VendorDefinition.VendorVersion);
                oDiv.AddToInnerText(oSpan.Value);
                oDiv2.AddToInnerText(oDiv.Value);
                oDiv2.AddCRLF(1);
                oDiv.Reset("div", "level0");
                oSpan.Reset("span", "");
                oSpan.FontWeight = "bold";
                oSpan.AddToInnerText("Description: ");
                oDiv.AddToInnerText(oSpan.Value);
                oSpan.Reset("span", "");
                oSpan.ForeColor = "blue";
                oSpan.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorDescription));
                oDiv.AddToInnerText(oSpan.Value);
                oDiv.AddBreaks(1);
                HL7HTMLTagBuilder oLabel = new HL7HTMLTagBuilder("span", "label");
                HL7HTMLTagBuilder oData = new HL7HTMLTagBuilder("span", "datablue");
                oData.FontWeight = "normal";
                // oD and oBlue are clones, so the encoding characters get their own tooltip
                // without changing the span used for the field delimiter.
                HL7HTMLTagBuilder oD = oLabel.Clone();
                HL7HTMLTagBuilder oBlue = oData.Clone();
                oData.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.FieldDelimiter);
                oD.InnerTextValue = " Encoding Characters [ ";
                oBlue.InnerTextValue = HTMLEscaped(MyKey.VendorDefinition.EncodingCharacters);
                oBlue.TipText = "Component, Repeat, Escape, and Sub-Component Delimiters";
                // The field delimiter and the encoding characters share one label line, each value
                // shown in blue between brackets.
                oLabel.InnerTextValue = "Field Delimiter [ " + oData.Value + " ] " + oD.Value + oBlue.Value + " ]";
                oDiv.AddToInnerText(oLabel.Value);
                oDiv.AddBreaks(1);

                // The segment delimiter and the begin- and end-of-message characters are shown as
                // hex text from MyKey.Utils.ToAsciiHexString, because they can be non-printing
                // characters.
                oData.InnerTextValue = HTMLEscaped(MyKey.Utils.ToAsciiHexString(MyKey.VendorDefinition.SegmentDelimiter));
                oLabel.InnerTextValue = "SOM [ " + oData.Value + " ] ";
                // Each label's tooltip is set after its text, and the same builder is then reused
                // for the next value.
                oLabel.TipText = "Segment Delimiter Character(s) in Hex";
                oDiv.AddToInnerText(oLabel.Value);
                oData.InnerTextValue = HTMLEscaped(MyKey.Utils.ToAsciiHexString(MyKey.VendorDefinition.BOM));
                oLabel.InnerTextValue = "BOM [ " + oData.Value + " ] ";
                oLabel.TipText = "Beginning of Message Character(s) in Hex";
                oDiv.AddToInnerText(oLabel.Value);
                oData.InnerTextValue = HTMLEscaped(MyKey.Utils.ToAsciiHexString(MyKey.VendorDefinition.EOM));
                oLabel.InnerTextValue = "EOM [ " + oData.Value + " ]";
                oLabel.TipText = "End of Message Character(s) in Hex";
                oDiv.AddToInnerText(oLabel.Value);
                oDiv2.AddToInnerText(oDiv.Value);
                oDiv2.AddHR();
                oDiv2.AddBreaks(1);
                oDiv2.AddCRLF(1);
                sbReturn.Append(oDiv2.Value);
                // One block per segment: the field count line ("field" for exactly one, "fields"
                // otherwise), then the description and the table status.
                for (int intX = 0; intX < oSegs.Count; intX++)
                {
                    HL7DataSegmentDef oSeg = oSegs[intX];
                    oDiv.Reset("div", "level1");
                    oSpan.Reset("span", "label");
                    
                    if (oSeg.Fields.Count == 1)
                    {
                        oSpan.AddToInnerText("Segment [" + oSeg.SegmentName + "] " + oSeg.Fields.Count.ToString() + " defined field ");
                    }
                    else
                    {
                        oSpan.AddToInnerText("Segment [" + oSeg.SegmentName + "] " + oSeg.Fields.Count.ToString() + " defined fields ");
                    }
                    oDiv.AddToInnerText(oSpan.Value);
                    sbReturn.Append(oDiv.Value);
                    
                    oDiv.Reset("div", "level1");
                    oSpan.Reset("span", "label");
                    oSpan.InnerTextValue = "Description: ";
                    oDiv.AddToInnerText(oSpan.Value);
                    oSpan.Reset("span", "datablue");
                    oSpan.AddToInnerText(HTMLEscaped(oSeg.Description));
                    oDiv.AddToInnerText(oSpan.Value);
                    oDiv.AddBreaks(1);
                    oSpan.Reset("span", "label");

                    UPSHL7SegmentTables oSegTables = MySchemaInfo.GetUPSHL7SegmentTables(oSeg.SegmentName);
                    // Unlike CreateSegmentReport, BTableExists is tested before the single-table
                    // case. Two tables give "2 Segment Data Tables" with both names; otherwise the
                    // A table is named alone.
                    if (!oSegTables.Exists)
                    {
                        oSpan.ForeColor = HTMLColorValueRGB(UndefinedColor);
                        oSpan.InnerTextValue = "There are no HL7 data tables for this segment.";
                        oDiv.AddToInnerText(oSpan.Value);
                    }
                    else if (oSegTables.BTableExists)
                    {
                        oSpan.InnerTextValue = "2 Segment Data Tables: ";
                        oDiv.AddToInnerText(oSpan.Value);
                        oSpan.Reset("span", "datablue");
                        string strShow = oSegTables.ATable.TableName + " and " + oSegTables.BTable.TableName;
                        oSpan.InnerTextValue = HTMLEscaped(strShow);
                        oDiv.AddToInnerText(oSpan.Value);
                    }
                    else
                    {
                        oSpan.InnerTextValue = "1 Segment Data Table: ";
                        oDiv.AddToInnerText(oSpan.Value);
                        oSpan.Reset("span", "datablue");
                        oSpan.InnerTextValue = HTMLEscaped(oSegTables.ATable.TableName);
                        oDiv.AddToInnerText(oSpan.Value);
                    }
                    oDiv.AddBreaks(2);
                    sbReturn.Append(oDiv.Value);
                    // An empty div after each segment separates the blocks.
                    oDiv.Reset("div", "");
                    sbReturn.Append(oDiv.Value);
                }
                oDiv.Reset("div", "");
                oDiv.InnerTextValue = " ";
                oDiv.AddBreaks(2);
                oDiv.AddCRLF(1);
                sbReturn.Append(oDiv.Value);
                sbReturn.Append(HTMLFooterString());
                // The footer from HTMLFooterString precedes the closing body and html tags.
                strTemp = strCrLf + "</body>" + strCrLf + "</html>";
                sbReturn.Append(strTemp);
                return sbReturn.ToString();
            }
            catch (Exception ex)
            {
                // Failures are recorded under 45012 with this method's name, and an empty page
                // string is returned.
                LastException.SetException(ex.Message, "CreateAllSegmentsReport()", 45012);
                return "";
            }
        }
        /// <summary>
        /// Renders an HTML page for every data type in the vendor definition. It has a header with
        /// the count and date, the definition's name, version and description, then a heading and a
        /// component table for each type. It does not use MySchemaInfo, so it never creates it.
        /// </summary>
        public string CreateAllDataTypesReport(string sReportTitle = "HL7 Data Types")
        {
            try
            {
                ClearErrors();
                if (!IsRunnable)
                {
                    SetException("Key is not runnable!", "Fatal Error", 100003);
                    return "";
                }

                List<HL7DataTypeDef> oTypes = MyKey.VendorDefinition.GetAllDataTypes();
                string strCrLf = oVB.VBCrLf;
                StringBuilder sbReturn = new StringBuilder("");
                // The head opens without a trailing line break, and the body tag is written
                // explicitly a few lines below.
                string strTemp = "<html>" + strCrLf + "<title>" + HTMLEscaped(sReportTitle) + "</title>" + strCrLf + "<head>";
                // These builders start as paragraphs but are reset to header, div and span tags
                // before their output is used.
                HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("p", "");
                HL7HTMLTagBuilder oDiv2 = new HL7HTMLTagBuilder("p", "");
                HL7HTMLTagBuilder oBody = new HL7HTMLTagBuilder("p", "");
                sbReturn.Append(strTemp);
                strTemp = GetInternalClassesForReports(true);
                sbReturn.Append(strTemp + "</head>");
                strTemp = strCrLf + "<body>" + strCrLf;
                sbReturn.Append(strTemp);
                oBody.Reset("header","");
                oDiv = new HL7HTMLTagBuilder("div", "h3");
                HL7HTMLTagBuilder oImage = new HL7HTMLTagBuilder("img", "");
                HL7HTMLTagBuilder oSpan = new HL7HTMLTagBuilder("span", "");
                oImage.Src = ImageHelper.ImageToHTMLSRCValue(UltraPortSQLObjects.Properties.Resources.HL7Large128, ImageFormat.Png);
                oImage.Width = "44px";
                oImage.Height = "44px";
                oImage.Float = "left";
                oDiv.AddToInnerText(oImage.Value);
                oDiv.AddToInnerText("HL7 Data Types Report");
                oBody.AddToInnerText(oDiv.Value);
                oDiv.Reset("div", "h3");
                // oDiv2 becomes a span holding the type count and the date in a smaller font,
                // followed by a rule, all inside an h3 div.
                oDiv2.Reset("span", "");
                oDiv2.InnerTextValue = oTypes.Count.ToString() + " Defined Types";
                oDiv2.AddBreaks(1);
                oSpan.FontSize = (FontSize - 1).ToString() + "px";
                oSpan.InnerTextValue = System.DateTime.Now.ToLongDateString();
                oDiv2.AddToInnerText(oSpan.Value);
                oDiv2.AddBreaks(1);
                oDiv2.AddHR();
                oDiv.AddToInnerText(oDiv2.Value);
                oBody.AddToInnerText(oDiv.Value);
                oBody.AddCRLF(1);
                sbReturn.Append(oBody.Value);
                oBody.Reset("div","");
                oDiv.Reset("div", "level0");
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText("HL7 Definition: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorName));
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText(" Version: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(MyKey.VendorDefinition.VendorVersion);
                oDiv.AddToInnerText(oDiv2.Value);
                oBody.AddToInnerText(oDiv.Value);
                oBody.AddCRLF(1);
                oDiv.Reset("div", "level0");
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText("Description: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorDescription));
                oDiv.AddToInnerText(oDiv2.Value);
                oBody.AddToInnerText(oDiv.Value);
                oBody.AddHR();
                oBody.AddBreaks(1);
                oBody.AddCRLF(1);
                sbReturn.Append(oBody.Value);

                //Enumerate through HL7 Datatypes appending HTML as necessary
                int intX = 0;
                for (intX = 0; intX < oTypes.Count; intX++)
                {
                    HL7DataTypeDef oType;
                    oType = oTypes[intX];

                    oDiv.Reset("div", "level0");
                    oDiv2.Reset("span", "label");
                    oDiv2.FontSize = (FontSize + 2).ToString() + "px";
                    // The singular "component" is used whenever the count is 1 or less, so a type
                    // with 0 components reads "(0 component)".
                    if (oType.NumberOfComponents > 1)
                    {
                        // Numbering is 1-based by list position, so the first type is labelled
                        // "#1".
                        oDiv2.AddToInnerText("#" + (intX + 1).ToString() + " Data Type [" + oType.DataTypeName + "] (" + oType.NumberOfComponents.ToString() + " components) ");
                    }
                    else
                    {
                        oDiv2.AddToInnerText("#" + (intX + 1).ToString() + " Data Type [" + oType.DataTypeName + "] (" + oType.NumberOfComponents.ToString() + " component) ");
                    }
                    oDiv.AddToInnerText(oDiv2.Value);



                    oDiv2.Reset("span", "data");
                    oDiv2.FontSize = (FontSize + 2).ToString() + "px";
                    oDiv2.AddToInnerText(HTMLEscaped(oType.Description));
                    oDiv.AddToInnerText(oDiv2.Value);
                    oDiv.AddBreaks(2);
                    sbReturn.Append(oDiv.Value);


                    oDiv.Reset("div", "level2");

                    // A new table per type: a bold, underlined header row, then one row per
                    // component.
                    HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(3, "", "", "");
                    oTable.AddRows(oType.NumberOfComponents + 1, "", "");
                    HL7HTMLTagBuilder oTD = new HL7HTMLTagBuilder("td", "");
                    oTD.PaddingRight = "5px";
                    oTD.WhiteSpace = "nowrap";
                    oTD.TextAlign = "center";
                    oTD.FontWeight = "bold";
                    // Header cells are underlined. Underline and bold are removed from the
                    // templates before the data rows are cloned.
                    oTD.TextDecoration = "underline";
                    HL7HTMLTagBuilder oTDType = oTD.Clone();
                    HL7HTMLTagBuilder oTDDesc = oTD.Clone();
                    oTDDesc.PaddingRight = "";
                    oTDDesc.Width = "100%";
                    oTDDesc.WhiteSpace = "";
                    oTDDesc.TextAlign = "left";
                    oTable.Rows[0].MyColumns[0] = oTD.Clone();
                    oTable.Rows[0].MyColumns[1] = oTDType.Clone();
                    oTable.Rows[0].MyColumns[2] = oTDDesc.Clone();
                    oTable.Rows[0].MyColumns[0].AddToInnerText("Component#");
                    oTable.Rows[0].MyColumns[1].AddToInnerText("Type");
                    oTable.Rows[0].MyColumns[2].AddToInnerText("Description");
                    oTD.TextDecoration = "";
                    oTDDesc.TextDecoration = "";
                    oTD.FontWeight = "";
                    oTDDesc.FontWeight = "";
                    oTDType = oTD.Clone();

                    
                    for (int intR = 1; intR < oTable.Rows.Count; intR++)
                    {
                        oTable.Rows[intR].MyColumns[0] = oTD.Clone();
                        oTable.Rows[intR].MyColumns[1] = oTDType.Clone();
                        oTable.Rows[intR].MyColumns[2] = oTDDesc.Clone();

                        // Row numbers start at 1 and index the 0-based component list at intR - 1.
                        oTable.Rows[intR].MyColumns[0].InnerTextValue = "#" + intR.ToString();
                        oTable.Rows[intR].MyColumns[1].InnerTextValue = "[" + oType.ComponentList[intR-1].ComponentTypeName + "]";
                        strTemp = HTMLEscaped(oType.ComponentList[intR-1].Description);
                        oTable.Rows[intR].MyColumns[2].InnerTextValue = strTemp;
                    }

                    oDiv.AddCRLF(1);
                    oDiv.AddToInnerText(oTable.Value);
                    
                    sbReturn.Append(oDiv.Value);
                    // Each type block ends with a horizontal rule and two breaks.
                    oDiv.Reset("div", "");
                    oDiv.AddHR();
                    oDiv.AddBreaks(2);

                    sbReturn.Append(oDiv.Value);
                }
                // The footer is appended only when it has content.
                strTemp = HTMLFooterString();
                if (strTemp.Length > 0)
                {
                    sbReturn.Append(strTemp);
                }

                strTemp = strCrLf + "</body></html>";
                sbReturn.Append(strTemp);
                return sbReturn.ToString();
            }
            catch (Exception ex)
            {
                // Failures are recorded under 45002 and return "".
                LastException.SetException(ex.Message, "CreateAllDataTypesReport()", 45002);
                return "";
            }

        }

        /// <summary>
        /// Renders an HTML page for one data type, looked up with the name passed unchanged. The
        /// page has a heading with the component count, description and category; the definition
        /// block; the component table; and the footer. Failures are recorded under 45001.
        /// </summary>
        public string CreateDataTypeReport(string sDataTypeName, string sReportTitle = "HL7 Data Type")
        {
            try
            {
                ClearErrors();
                if (!IsRunnable)
                {
                    SetException("Key is not runnable!", "Fatal Error", 100003);
                    return "";
                }
                string strCrLf = oVB.VBCrLf;
                StringBuilder sbReturn = new StringBuilder("");
                string strTemp = "<html>" + strCrLf + "<title>" + HTMLEscaped(sReportTitle) + "</title>" + strCrLf + "<head>";
                    // If no type matches and the lookup yields null, the first property read
                    // throws, and the report returns "" with error 45001.
                    HL7DataTypeDef oType = MyKey.VendorDefinition.GetHL7DataType(sDataTypeName);
                HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("p", "");
                HL7HTMLTagBuilder oDiv2= new HL7HTMLTagBuilder("p", "");
                HL7HTMLTagBuilder oBody = new HL7HTMLTagBuilder("p", "");
                sbReturn.Append(strTemp);
                strTemp = GetInternalClassesForReports(true);
                sbReturn.Append(strTemp + "</head>" + strCrLf);
                oBody.Reset("header", "");

                HL7HTMLTagBuilder oImage = new HL7HTMLTagBuilder("img", "");
                oImage.Src = ImageHelper.ImageToHTMLSRCValue(UltraPortSQLObjects.Properties.Resources.HL7GreyGlobe, ImageFormat.Png);
                oImage.Width = "48px";
                oImage.Height = "48px";
                oImage.Float = "left";

                oDiv = new HL7HTMLTagBuilder("div", "h3");
                oDiv.AddToInnerText(oImage.Value);
                oDiv.AddToInnerText("HL7 Data Type Report ");
                oDiv.AddToInnerText("[" + oType.DataTypeName + "] with ");
                // The heading counts ComponentList entries and says "components" for any count
                // other than 1, so 0 reads "0 components". The table below sizes itself from
                // NumberOfComponents instead.
                if (oType.ComponentList.Count != 1)
                {
                    oDiv.AddToInnerText(oType.ComponentList.Count.ToString() + " components");

                }
                else
                {
                    oDiv.AddToInnerText(oType.ComponentList.Count.ToString() + " component");
                }
                oBody.AddToInnerText(oDiv.Value);

                oDiv.Reset("div", "h3");
                oDiv2.Reset("span", "");
                oDiv2.InnerTextValue = "Description: ";
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.InnerTextValue = HTMLEscaped(oType.Description);
                oDiv2.FontWeight = "normal";
                oDiv2.ForeColor = "blue";
                oDiv.AddToInnerText(oDiv2.Value);
                oBody.AddToInnerText(oDiv.Value);
                oDiv.Reset("div", "h3");
                oDiv2.Reset("span", "");
                oDiv2.FontSize = FontSize.ToString() + "px";
                oDiv2.AddToInnerText("Category: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.InnerTextValue = "";
                oDiv2.FontWeight = "normal;";
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(HTMLEscaped(oType.Category));
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv.AddCRLF(1);
                oBody.AddToInnerText(oDiv.Value);
                sbReturn.Append(oBody.Value);
                oBody.Reset("div", "");
                oDiv.Reset("div", "level0");
                oDiv.AddHR();
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText("HL7 Definition: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorName));
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText(" Version: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(MyKey.VendorDefinition.VendorVersion);
                oDiv.AddToInnerText(oDiv2.Value);
                oBody.AddToInnerText(oDiv.Value);
                oBody.AddCRLF(1);

                oDiv.Reset("div", "level0");
                oDiv2.Reset("span", "");
                oDiv2.FontWeight = "bold";
                oDiv2.AddToInnerText("Description: ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "");
                oDiv2.ForeColor = "blue";
                oDiv2.AddToInnerText(HTMLEscaped(MyKey.VendorDefinition.VendorDescription));
                oDiv.AddToInnerText(oDiv2.Value);

                oBody.AddToInnerText(oDiv.Value);
                oBody.AddHR();
                oBody.AddBreaks(2);
                oBody.AddCRLF(1);
                sbReturn.Append(oBody.Value);

                oDiv.Reset("div", "level0");
                oDiv2.Reset("span", "label");
                oDiv2.FontSize = (FontSize + 2).ToString() + "px";
                oDiv2.AddToInnerText("Data Type [" + oType.DataTypeName + "] ");
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv2.Reset("span", "data");
                oDiv2.FontSize = (FontSize + 2).ToString() + "px";
                oDiv2.AddToInnerText(HTMLEscaped(oType.Description));
                oDiv.AddToInnerText(oDiv2.Value);
                oDiv.AddBreaks(2);
                sbReturn.Append(oDiv.Value);
                oDiv.Reset("div", "level2");

                HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(3, "", "", "");
                // One header row plus one row per component.
                oTable.AddRows(oType.NumberOfComponents+1, "", "");
                HL7HTMLTagBuilder oTD = new HL7HTMLTagBuilder("td", "");
                oTD.PaddingRight = "5px";
                oTD.WhiteSpace = "nowrap";
                oTD.TextAlign = "center";
                oTD.FontWeight = "bold";
                oTD.TextDecoration = "underline";
                HL7HTMLTagBuilder oTDType = oTD.Clone();
                HL7HTMLTagBuilder oTDDesc = oTD.Clone();
                oTDDesc.PaddingRight = "";
                oTDDesc.Width = "100%";
                oTDDesc.WhiteSpace = "";
                oTDDesc.TextAlign = "left";
                oTable.Rows[0].MyColumns[0] = oTD.Clone();
                oTable.Rows[0].MyColumns[1] = oTDType.Clone();
                oTable.Rows[0].MyColumns[2] = oTDDesc.Clone();
                oTable.Rows[0].MyColumns[0].AddToInnerText("Component#");
                oTable.Rows[0].MyColumns[1].AddToInnerText("Type");
                oTable.Rows[0].MyColumns[2].AddToInnerText("Description");
                oTD.TextDecoration = "";
                oTDDesc.TextDecoration = "";
                oTD.FontWeight = "";
                oTDDesc.FontWeight = "";
                oTDType = oTD.Clone();
                for (int intR = 1; intR < oTable.Rows.Count; intR++)
                {
                    oTable.Rows[intR].MyColumns[0] = oTD.Clone();
                    oTable.Rows[intR].MyColumns[1] = oTDType.Clone();
                    oTable.Rows[intR].MyColumns[2] = oTDDesc.Clone();

                    oTable.Rows[intR].MyColumns[0].InnerTextValue = "#" + intR.ToString();
                    oTable.Rows[intR].MyColumns[1].InnerTextValue = "[" + oType.ComponentList[intR-1].ComponentTypeName + "]";
                    strTemp = HTMLEscaped(oType.ComponentList[intR-1].Description);
                    oTable.Rows[intR].MyColumns[2].InnerTextValue = strTemp;
                }

                oDiv.AddCRLF(1);
                oDiv.AddToInnerText(oTable.Value);
                sbReturn.Append(oDiv.Value);
                // A paragraph holding a single space separates the table from the footer.
                oDiv.Reset("p", "");
                oDiv.AddToInnerText(" ");
                oDiv.AddCRLF(1);
                sbReturn.Append(oDiv.Value);
                strTemp = HTMLFooterString();
                if (strTemp.Length > 0)
                {
                    sbReturn.Append(strTemp);
                }

                strTemp = strCrLf + "</body>" + strCrLf + "</html>";
                sbReturn.Append(strTemp);
                return sbReturn.ToString();
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "CreateDataTypeReport()", 45001);
                return "";
            }

        }
        /// <summary>
        /// Default footer. The left cell holds the application name and, on the next line in a font
        /// two pixels smaller, its version; the center and right cells come from the one-argument
        /// overload. When MyApplicationName is null, HTMLEscaped returns "" and only "Version: "
        /// followed by the version shows.
        /// </summary>
        internal string HTMLFooterString()
        {
            string strLeftHTML = MyApplicationName;
            HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("span", "");
            HL7HTMLTagBuilder oSpan = new HL7HTMLTagBuilder("span", "");
            oDiv.InnerTextValue = HTMLEscaped(strLeftHTML);
            oDiv.AddBreaks(1);
            oSpan.FontSize = (FontSize - 2).ToString() + "px";
            oSpan.InnerTextValue = HTMLEscaped("Version: " + MyApplicationVersion);
            oDiv.AddToInnerText(oSpan.Value);
            return HTMLFooterString(oDiv.Value);
        }
        internal string HTMLFooterString(string strLeftHTML)
        {
            HL7HTMLTagBuilder oDiv = new HL7HTMLTagBuilder("span", "");
            HL7HTMLTagBuilder oSpan = new HL7HTMLTagBuilder("a", "");
            oSpan.HRef = "https://www.vendor.example/hl7";
            oSpan.TipText = "Visit the AlraRix Website";
            // The link opens in the top-level browsing context rather than inside a frame.
            oSpan.Target = "_top";

            // The year is read when the footer is built, so it follows the system clock.
            oSpan.InnerTextValue = "&copy;" + DateTime.Now.Year.ToString() + " AlraRix International";
            oDiv.InnerTextValue = oSpan.Value;
            oDiv.AddBreaks(1);
            oSpan.Reset("span", "");
            oSpan.FontSize = (FontSize - 2).ToString()+"px";
            oSpan.InnerTextValue = "A division of MilaTro Scribes";
            oDiv.AddToInnerText(oSpan.Value);
            if (IncludePageNumbers)
            {
                return HTMLFooterString(strLeftHTML, PageXofYHTML, oDiv.Value);
            }
            else
            {
                return HTMLFooterString(strLeftHTML, "", oDiv.Value);
            }
        }
        /// <summary>
        /// Lays out a footer as a horizontal rule and a one-row, three-cell table spanning the page
        /// width. The cells are left, center and right aligned at 33%, 33% and 34%, which total
        /// 100%. Any argument equal to "##PAGENUMBER" is replaced by the page-number fields, so
        /// callers can put numbering in any cell, and empty arguments leave their cell empty.
        /// </summary>
        internal string HTMLFooterString(string strLeftHTML, string strCenterHTML, string strRightHTML)
        {
            string strLeft = strLeftHTML;
            string strCenter = strCenterHTML;
            string strRight = strRightHTML;
            if (strLeft == "##PAGENUMBER")
            {
                strLeft = PageXofYHTML;
            }
            if (strCenter == "##PAGENUMBER")
            {
                strCenter = PageXofYHTML;
            }
            if (strRight == "##PAGENUMBER")
            {
                strRight = PageXofYHTML;
            }
            HL7HTMLTagBuilder oFoot = new HL7HTMLTagBuilder("footer", "");
            HL7HTMLTableBuilder oTable = new HL7HTMLTableBuilder(3, "", "", "");
            oTable.AddRows(1, "", "");
            oTable.TableMain.Width = "100%";
            // Footer text is one pixel below FontSize and uses DataColor.
            oTable.TableMain.FontSize = (FontSize - 1).ToString() + "px";
            oTable.TableMain.ForeColor = HTMLColorValueRGB(DataColor);
            oTable.Rows[0].MyColumns[0].TextAlign = "left";
            oTable.Rows[0].MyColumns[0].Width = "33%";
            if (strLeft.Length > 0)
            {
                oTable.Rows[0].MyColumns[0].AddToInnerText(strLeft);
            }
            oTable.Rows[0].MyColumns[1].TextAlign = "center";
            oTable.Rows[0].MyColumns[1].Width = "33%";
            if (strCenter.Length > 0)
            {
                oTable.Rows[0].MyColumns[1].AddToInnerText(strCenter);
            }
            oTable.Rows[0].MyColumns[2].TextAlign = "right";
            oTable.Rows[0].MyColumns[2].Width = "34%";
            if (strRight.Length > 0)
            {
                oTable.Rows[0].MyColumns[2].AddToInnerText(strRight);
            }
            oFoot.AddHR();
            oFoot.AddToInnerText(oTable.Value);
            return oFoot.Value;
        }
        /// <summary>
        /// Formats a color's red, green and blue bytes as a CSS rgba() value. The alpha part is
        /// added only when dTransParency is above 0 and is clamped to 1. For RoyalBlue, 0.5 gives
        /// "rgba(65,105,225,0.5)" under a culture with a period decimal separator, 3 gives
        /// "rgba(65,105,225,1)", and the default -1 or 0 gives "rgba(65,105,225)". The color's own
        /// alpha channel is not read.
        /// </summary>
        public string HTMLColorValueRGB(System.Drawing.Color nColor, float dTransParency = -1)
        {
            string strReturn = "";
            if (dTransParency > 0)
            {
                strReturn = "rgba(" + nColor.R.ToString() + "," + nColor.G.ToString() + "," + nColor.B.ToString();
                float dValue = dTransParency;
                if (dValue > 1) dValue = 1;
                strReturn = strReturn + "," + dValue.ToString() + ")";
            }
            else
            {
                strReturn = "rgba(" + nColor.R.ToString() + "," + nColor.G.ToString() + "," + nColor.B.ToString() + ")";
            }

            return strReturn;
        }

    }



}
