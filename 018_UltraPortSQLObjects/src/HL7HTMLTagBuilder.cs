using System;
using System.Linq;
using System.Text;
using System.Xml;

namespace UltraPortSQLObjects
{
	/// <summary>
	/// The tag builder class for HTML documents or segments.
	/// </summary>
	internal class HL7HTMLTagBuilder
	{

		#region	//	Construction and destruction

		/// <summary>
		/// Constructor accepting a class reference to the VBFunctions class.
		/// </summary>
		/// <param name="vbOBJ">A VBFunctions class reference from the caller.</param>
		/// <param name="strTag">The HTML tag of this class instance.</param>
		/// <param name="strClass">If using CSS, the class to assign the tag to.</param>
		public HL7HTMLTagBuilder(VBFunctions vbOBJ, string strTag, string strClass = "")
		{
			this.oVB = vbOBJ;
			string strDefaultTag;
			// The tag starts as an empty open/close pair so it parses as XML and Value can later
			// split it at the close tag.
			strDefaultTag = "<" + strTag + "></" + strTag + ">";
			this.TagName = strTag;
			this.TagBaseXML = strDefaultTag;
			this.ClassName = strClass;
		}
		/// <summary>
		/// Constructor creates an internal instance of the VBFunctions class.
		/// </summary>
		/// <param name="strTag">The HTML tag of this class instance.</param>
		/// <param name="strClass">If using CSS, the class to assign the tag to.</param>
		public HL7HTMLTagBuilder(string strTag, string strClass = "")
		{
			// This overload creates its own VBFunctions, so each tag built this way, including
			// every Clone, carries a separate instance.
			this.oVB = new VBFunctions();
			string strDefaultTag;
			strDefaultTag = "<" + strTag + "></" + strTag + ">";
			this.TagName = strTag;
			this.TagBaseXML = strDefaultTag;
			this.ClassName = strClass;
		}

		/// <summary>
		/// Puts every style and attribute back to empty and clears the inner text, so a tag can be
		/// reused as a different element without old styles carrying over.
		/// </summary>
		public void Reset(string strTag, string strClass = "")
		{
			string strDefaultTag;
			strDefaultTag = "<" + strTag + "></" + strTag + ">";
			this.TagName = strTag;
			this.TagBaseXML = strDefaultTag;
			this.ClassName = strClass;
			this.Float = "";
			this.FontFamily = "";
			this.FontWeight = "";
			this.FontSize = "";
			this.ForeColor = "";
			this.Height = "";
			this.HRef = "";
			this.Padding = "";
			this.PaddingBottom = "";
			this.PaddingLeft = "";
			this.PaddingTop = "";
			this.PaddingRight = "";
			this.MarginLeft = "";
			this.InnerText.Clear();
			this.Src = "";
			this.Target = "";
			this.TextAlign = "";
			this.TextDecoration = "";
			this.TipText = "";
			this.VerticalAlign = "";
			this.WhiteSpace = "";
			this.Width = "";

		}

		public HL7HTMLTagBuilder Clone()
		{
			// The copy gets a new VBFunctions and its own InnerText buffer, so appending to the
			// copy never changes this tag.
			HL7HTMLTagBuilder newCopy = new HL7HTMLTagBuilder(this.TagName);
			newCopy.ClassName = this.ClassName;
			newCopy.Float = this.Float;
			newCopy.ForeColor = this.ForeColor;
			newCopy.FontFamily = this.FontFamily;
			newCopy.FontSize = this.FontSize;
			newCopy.FontWeight = this.FontWeight;
			newCopy.Height = this.Height;
			newCopy.HRef = this.HRef;
			newCopy.Padding = this.Padding;
			newCopy.PaddingLeft = this.PaddingLeft;
			newCopy.PaddingRight = this.PaddingRight;
			newCopy.PaddingTop = this.PaddingTop;
			newCopy.PaddingBottom = this.PaddingBottom;
			newCopy.Src = this.Src;
			newCopy.TextAlign = this.TextAlign;
			newCopy.TextDecoration = this.TextDecoration;
			newCopy.Target = this.Target;
			newCopy.MarginLeft = this.MarginLeft;
			newCopy.TipText = this.TipText;
			newCopy.WhiteSpace = this.WhiteSpace;
			newCopy.Width = this.Width;
			newCopy.VerticalAlign = this.VerticalAlign;
			// Copies the text through the string property so the copy gets its own StringBuilder
			// rather than sharing this one.
			newCopy.InnerTextValue = this.InnerTextValue;

			return newCopy;
		}
		#endregion


		#region Custom Properties
		private VBFunctions oVB;
		private HTXml MyXML = new HTXml();
		private XmlElement MyRoot;

		/// <summary>
		/// Inner text or body of the tag
		/// </summary>
		public string InnerTextValue 
		{
			get
			{
				return this.InnerText.ToString();
			}
			set
			{
				this.InnerText.Clear();
				// Reading Length throws on a null value, so callers pass an empty string to clear
				// the text.
				if (value.Length > 0)
				{
					this.InnerText.Append(value);
				}
			}
		}
		/// <summary>
		/// Inner text buffer of the tag
		/// </summary>
		public StringBuilder InnerText { get; set; } = new StringBuilder("");
		/// <summary>
		/// CSS vertical align tag style
		/// </summary>
		public string VerticalAlign { get; set; } = "";
		/// <summary>
		/// CSS float tag style
		/// </summary>
		public string Float { get; set; } = "";
		/// <summary>
		/// CSS height tag style
		/// </summary>
		public string Height { get; set; } = "";
		/// <summary>
		/// CSS source path tag style
		/// </summary>
		public string Src { get; set; } = "";
		/// <summary>
		/// Tag name
		/// </summary>
		public string TagName { get; set; } = "";
		/// <summary>
		/// CSS padding bottom tag style
		/// </summary>
		public string PaddingBottom { get; set; } = "";
		/// <summary>
		/// CSS padding top tag style
		/// </summary>
		public string PaddingTop { get; set; } = "";
		/// <summary>
		/// CSS padding left tag style
		/// </summary>
		public string PaddingLeft { get; set; } = "";
		/// <summary>
		/// CSS padding right tag style
		/// </summary>
		public string PaddingRight { get; set; } = "";
		/// <summary>
		/// CSS text color tag style
		/// </summary>
		public string ForeColor { get; set; } = "";
		/// <summary>
		/// CSS width tag style
		/// </summary>
		public string Width { get; set; } = "";
		/// <summary>
		/// CSS white space tag style
		/// </summary>
		public string WhiteSpace { get; set; } = "";
		/// <summary>
		/// CSS font family tag style
		/// </summary>
		public string FontFamily { get; set; } = "";
		/// <summary>
		/// CSS class reference tag style
		/// </summary>
		public string ClassName { get; set; } = "";
		/// <summary>
		/// CSS/HTML tip text as tag style or tag attribute.
		/// </summary>
		public string TipText { get; set; } = "";
		/// <summary>
		/// CSS margin left tag style
		/// </summary>
		public string MarginLeft { get; set; } = "";
		/// <summary>
		/// CSS font size tag style
		/// </summary>
		public string FontSize { get; set; } = "";
		/// <summary>
		/// CSS font weight tag style
		/// </summary>
		public string FontWeight { get; set; } = "";
		/// <summary>
		/// HTML target tag atribute
		/// </summary>
		public string Target { get; set; } = "";
		/// <summary>
		/// CSS padding tag style
		/// </summary>
		public string Padding { get; set; } = "";
		/// <summary>
		/// HTML hyperlink path tag atribute
		/// </summary>
		public string HRef { get; set; } = "";
		/// <summary>
		/// CSS text decoration tag style
		/// </summary>
		public string TextDecoration { get; set; } = "";
		/// <summary>
		/// CSS text align tag style
		/// </summary>
		public string TextAlign { get; set; } = "";
		/// <summary>
		/// The empty open/close pair that Value parses on each read; set only by the constructors
		/// and Reset.
		/// </summary>
		private string TagBaseXML { get; set; } = "";
		#endregion
		#region //	Properties

		/// <summary>
		/// The full tag content.
		/// </summary>
		public string Value
		{
			get
			{
				try
				{
					// The document is parsed again from the base string on every read, so
					// attributes from an earlier read do not build up on the root.
					MyXML.OpenFromString(TagBaseXML);
					MyRoot = MyXML.GetRootElement();
					//..Class name
					if (ClassName.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "class", ClassName);
					}
					//..Style attribute
					string strStyle = this.GetStyleTags();
					if (strStyle.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "style", strStyle);
					}
					//..Tip Text
					if (TipText.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "title", TipText);
					}
					//..Target
					if (Target.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "target", Target);
					}
					//..HREF
					if (HRef.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "href", HRef);
					}
					//..Source path
					if (Src.Length > 0)
					{
						MyXML.SetAttribute(MyRoot, "src", Src);
					}

					//	Return the open tag and store the close tag index
					string xmlBase = MyXML.Value;
					// Finds the close tag in the serialized XML; the text before it is the open
					// tag with its attributes and the text from it on is the close tag.
					int iTemp = oVB.InStr(xmlBase, "</" + TagName + ">", false);

					// Mid and InStr are 1-based here: if the close tag starts at position 20, the
					// open tag is characters 1 to 19.
					string strOpenTag = oVB.Mid(xmlBase, 1, iTemp - 1);
					string strCloseTag = oVB.Mid(xmlBase, iTemp);

					// Inner text is joined as a string after serializing, so markup in it is not
					// escaped by the XML writer.
					xmlBase = strOpenTag + this.InnerTextValue + strCloseTag;

					return xmlBase;
				}
				catch
				{
					// Any failure while parsing or splitting yields an empty string instead of an
					// exception, so a bad tag name drops out of the page silently.
					return "";
				}
			}
		}
		/// <summary>
		/// Tag style generated from the public properties.
		/// </summary>
		/// <returns></returns>
		public string GetStyleTags()
		{
			// Each CSS pair ends in a semicolon and the properties come out in this fixed order;
			// with none set the result is empty and no style attribute is written.
			StringBuilder strList = new StringBuilder("");
			if (this.FontFamily.Length > 0)
			{
				strList.Append("font-family:" + this.FontFamily + ";");
			}
			if (this.FontSize.Length > 0)
			{
				strList.Append("font-size:" + this.FontSize + ";");
			}
			if (this.FontWeight.Length > 0)
			{
				strList.Append("font-weight:" + this.FontWeight + ";");
			}
			if (this.TextDecoration.Length > 0)
			{
				strList.Append("text-decoration:" + this.TextDecoration + ";");
			}
			if (this.TextAlign.Length > 0)
			{
				strList.Append("text-align:" + this.TextAlign + ";");
			}
			if (this.VerticalAlign.Length > 0)
			{
				strList.Append("vertical-align:" + this.VerticalAlign + ";");
			}
			if (this.WhiteSpace.Length > 0)
			{
				strList.Append("white-space:" + this.WhiteSpace + ";");
			}
			if (this.ForeColor.Length > 0)
			{
				strList.Append("color:" + this.ForeColor + ";");
			}
			if (this.Width.Length > 0)
			{
				strList.Append("width:" + this.Width + ";");
			}
			if (this.Height.Length > 0)
			{
				strList.Append("height:" + this.Height + ";");
			}
			if (this.Padding.Length > 0)
			{
				strList.Append("padding:" + this.Padding + ";");
			}
			if (this.PaddingLeft.Length > 0)
			{
				strList.Append("padding-left:" + this.PaddingLeft + ";");
			}
			if (this.PaddingRight.Length > 0)
			{
				strList.Append("padding-right:" + this.PaddingRight + ";");
			}
			if (this.PaddingTop.Length > 0)
			{
				strList.Append("padding-top:" + this.PaddingTop + ";");
			}
			if (this.PaddingBottom.Length > 0)
			{
				strList.Append("padding-bottom:" + this.PaddingBottom + ";");
			}
			if (this.Float.Length > 0)
			{
				strList.Append("float:" + this.Float + ";");
			}

			return strList.ToString();
		}
		#endregion
		/// <summary>
		/// Appends text to the InnerText
		/// </summary>
		/// <param name="s">The text to append.</param>
		public void AddToInnerText(string s)
		{
			this.InnerText.Append(s);
		}
		/// <summary>
		/// Adds a standard HTML line break to the InnerText
		/// </summary>
		/// <param name="numberOfBreaks">The number of line breaks to apply in the InnerText</param>
		public void AddBreaks(int numberOfBreaks = 1)
		{
			// Zero or a negative count adds nothing.
			for(int i = 0; i < numberOfBreaks; i++)
			{
				InnerText.Append("<br />");
			}
			
		}
		/// <summary>
		/// Adds CRLF as defined as Environment.NewLine to the InnerTextContent
		/// </summary>
		/// <param name="numberOfBreaks"></param>
		public void AddCRLF(int numberOfBreaks = 1)
		{
			for(int i = 0; i < numberOfBreaks; i++)
			{
				this.InnerText.Append(Environment.NewLine);
			}
		}
		/// <summary>
		/// Appends an XHTML-style horizontal rule to the inner text.
		/// </summary>
		public void AddHR()
		{
			InnerText.Append("<hr />");
		}
	}


}
