using System;
using System.Drawing;
using System.Collections.Generic;



namespace UltraPortSQLObjects
{
	/// <summary>
	/// Base class for derived syntax color classes used in Ultraport Ultracommands and component controls.
	/// </summary>
	public class BaseHL7SyntaxColors 
	{
		/// <summary>
		/// Clears the error data within the HL7SyntaxColors object and HL7SyntaxColors.LastException instance.
		/// </summary>
		public void ClearErrors()
		{
			// Every setter calls this after it succeeds, so LastException only shows the failure
			// of the most recent call.
			this.LastException.Clear();
		}
		/// <summary>
		/// True when the LastException instance holds an exception.
		/// </summary>
		public bool IsError
		{
			get
			{
				return this.LastException.HasException();
			}
			// The setter does nothing; IsError is always worked out from LastException.
			private set
			{

			}
		}
		/// <summary>
		/// The combined last error including number and description detailed within the HL7SyntaxColors object. Access HL7SyntaxColors.LastException.LastException objects class for component class referce codes.
		/// </summary>
		public string LastError
		{
			get
			{
				return LastException.ExceptionMessage;

			}
		}

		/// <summary>
		/// The pointer to the internal exception class.  Use this object to trap and raise exceptions returned by the HL7 Syntax Tools class.
		/// </summary>
		public HTException LastException { get; private set; } = new HTException();
		/// <summary>
		/// The color table is built when each instance is created, so all setters look names up in
		/// the same fixed set of non-system colors.
		/// </summary>
		internal HTMLColorsClass MyColors = new HTMLColorsClass();

		
		/// <summary>
		/// Sets the font size of the HL7 syntax non user overridden text.
		/// </summary>
		public int FontSize { get; set; } = 11;
		/// <summary>
		/// Gets the color for the HL7 Segment Header.
		/// </summary>
		public Color SegmentColor { get; internal set; } = Color.RoyalBlue;
		/// <summary>
		/// Gets/Sets the back color for the control.  Set component color for setting all component colors to the specified value.
		/// </summary>
		public Color BackColor { get; internal set; } = Color.White;
		/// <summary>
		/// Gets the color for the field highlighter.  This is a narrow box with the HTML background color attribute set.
		/// </summary>
		public Color FieldColor { get; internal set; } = Color.Blue;
		/// <summary>
		/// Gets the color of the subcomponent escape or display text based on the value of the Escape property.
		/// </summary>
		public Color SubComponentColor { get; internal set; } = Color.Purple;
		/// <summary>
		/// Gets or sets the color of the escape code characters on the display based on the value of the Escape property.
		/// </summary>
		public Color EscapeColor { get; internal set; } = Color.Purple;
		/// <summary>
		/// Gets the component color of the output line based on the value of the Escape property.
		/// </summary>
		public Color ComponentColor { get; internal set; } = Color.Purple;
		/// <summary>
		/// Gets the  repeat color that subcomponent repeats are to be displayed in.
		/// </summary>
		public Color RepeatColor { get; internal set; } = Color.Blue;
		/// <summary>
		/// Gets the text color of the line that has data equal to the data defined data color.
		/// </summary>
		public Color DataColor { get; internal set; } = Color.Black;
		/// <summary>
		/// Gets the color for all escape codes found which are undefined. This is not an error. Use red with transparency of 255, 00, 00,25 for true Red. The A is 0-255 with 255 being opaque, 00 will return a blank control and the 25 is 25% red or 75% opaque.
		/// </summary>
		public Color UndefinedColor { get; internal set; } = Color.Red;
		/// <summary>
		/// Gets the color used to highlight any escape code using the Highlight font function. This can be used to find all within the entire HL7 Message
		/// </summary>
		public Color HighlightColor { get; internal set; } = Color.Yellow;

		#region Construction and Destruction

		/// <summary>
		/// Initialization of the class with the default colors.
		/// </summary>
		public BaseHL7SyntaxColors()
		{
		}
		#endregion  Construction and Destruction

		#region Public Methods

		//..Setters for individual colors listed in this class:

		/// <summary>
		/// Sets the color that the segment header will be in within the output control.  
		/// </summary>
		/// <param name="ColorName">Valid .Net forground: "AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen"</param>
		/// <returns></returns>
		public Boolean SetSegmentColor(string ColorName)
		{
			try
			{
				// An unknown name leaves the current color as it is and records code 300501 as the
				// error.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				// The color changes only after the lookup succeeds, so a failed call never leaves
				// a partly set color.
				SegmentColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				// Any exception thrown during the lookup, such as a null name, is recorded with
				// code 34400 and the method returns false instead of throwing.
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}

		}


		/// <summary>
		/// Sets the back color of the output control.
		/// </summary>
		/// <param name="ColorName">Valid .Net forground: "AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen"</param>
		/// <returns></returns>
		public Boolean SetBackColor(string ColorName)
		{
			try
			{
				// Same check as the other setters: an unknown name keeps the old back color and
				// records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				BackColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetBackColor

		/// <summary>
		/// Sets the color that the mouse over highlighted field will be displayed in.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetFieldColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old field color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				FieldColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetFieldColor


		/// <summary>
		/// Sets the color used to display subcomponent words within the output.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetSubComponentColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old subcomponent color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				SubComponentColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetSubComponentColor


		/// <summary>
		/// Sets the color used to display component words within the output.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetComponentColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old component color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				ComponentColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetComponentColor


		/// <summary>
		/// Sets the color that the repeat character and words will be displayed in within the output.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetRepeatColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old repeat color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				RepeatColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetRepeatColor


		/// <summary>
		/// Sets the color that valid data within the land mark test parameter in the active display settings file will be displayed in to highlight a line within the segment display.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetDataColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old data color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				DataColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetDataColor


		/// <summary>
		/// Sets the color for all escape code in a subcomponent area of an HL7 Message.  Ultraport defines if the data is allowed in a component based on the current HL7 Dictionary.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetUndefinedColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old undefined color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				UndefinedColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetUndefinedColor


		/// <summary>
		/// Sets the color used for all escape code characters in the highlight display mode.
		/// </summary>
		/// <param name="ColorName">.Net forground colors are: AliceBlue, AntiqueWhite, Aqua, Aquamarine, Azure, Beige, Bisque, Black, BlanchedAlmond, Blue, BlueViolet, Brown, BurlyWood, CadetBlue, Chartreuse, Chocolate, Coral, CornflowerBlue, Cornsilk, Crimson, Cyan, DarkBlue, DarkCyan, DarkGoldenrod, DarkGray, DarkGreen, DarkKhaki, DarkMagenta, DarkOliveGreen, DarkOrange, DarkOrchid, DarkRed, DarkSalmon, DarkSeaGreen, DarkSlateBlue, DarkSlateGray, DarkTurquoise, DarkViolet, DeepPink, DeepSkyBlue, DimGray, DodgerBlue, Firebrick, FloralWhite, ForestGreen, Fuchsia, Gainsboro, GhostWhite, Gold, Goldenrod, Gray, Green, GreenYellow, Honeydew, HotPink, IndianRed, Indigo, Ivory, Khaki, Lavender, LavenderBlush, LawnGreen, LemonChiffon, LightBlue, LightCoral, LightCyan, LightGoldenrodYellow, LightGreen, LightGray, LightPink, LightSalmon, LightSeaGreen, LightSkyBlue, LightSlateGray, LightSteelBlue, LightYellow, LimeGreen, Lime, Linen, Magenta, Maroon, MediumAquamarine, MediumBlue, MediumOrchid, MediumPurple, MediumSeaGreen, MediumSlateBlue, MediumSpringGreen, MediumTurquoise, MediumVioletRed, MidnightBlue, MintCream, MistyRose, Moccasin, NavajoWhite, Navy, OldLace, Olive, OliveDrab, Orange, OrangeRed, Orchid, PaleGoldenrod, PaleGreen, PaleTurquoise, PaleVioletRed, PapayaWhip, PeachPuff, Peru, Pink, Plum, PowderBlue, Purple, Red, RosyBrown, RoyalBlue, SaddleBrown, Salmon, SandyBrown, SeaGreen, SeaShell, Sienna, Silver, SkyBlue, SlateBlue, SlateGray, Snow, SpringGreen, SteelBlue, Tan, Teal, Thistle, Tomato, Turquoise, Violet, Wheat, White, WhiteSmoke, Yellow, YellowGreen</param>
		/// <returns></returns>
		public Boolean SetHighlightColor(string ColorName)
		{
			try
			{
				// An unknown name keeps the old highlight color and records code 300501.
				if (MyColors.IsColor(ColorName) == false)
				{
					LastException.SetException("Color [" + ColorName + "] not found.", @"SetColor()", 300501);
					return false;
				}
				HighlightColor = MyColors.GetColor(ColorName);
				ClearErrors();
				return true;
			}
			catch (System.Exception ex)
			{
				LastException.SetException(ex.Message, "SetColor()", 34400);
				return false;
			}
		} // SetHighlightColor

		#endregion Public Methods

	}  // BaseHL7SyntaxColors

}
