using System;
using System.Collections.Generic;
using System.Drawing;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Provides colors in the format of Red, Blue, and Green (including Alpha for transparency).
    /// </summary>
    internal class HTMLColorsClass
    {
        /// <summary>
        /// The colors names from .NET, including system colors.
        /// </summary>
        public SortedList<string, string> ColorNames { get; set; } = new SortedList<string, string>();
        /// <summary>
        /// A Sorted list with all colors supported in GDI+ by Microsoft.
        /// </summary>
        public SortedList<string, Color> AllColors { get; set; } = new SortedList<string, Color>();


        /// <summary>
        /// System colors are skipped, so only the fixed named colors can be looked up, keyed in
        /// upper case for a case-insensitive match.
        /// </summary>
        internal HTMLColorsClass()
        {
            try
            {
                Array myArr = Enum.GetValues(typeof(KnownColor));
                KnownColor[] MyCol = new KnownColor[myArr.Length];
                Array.Copy(myArr, MyCol, myArr.Length);
                for (int i = 0; i < MyCol.Length; i++)
                {
                    Color oColor = Color.FromKnownColor(MyCol[i]);
                    // Some system colors have the same value as named colors; leaving them out
                    // keeps those entries from crowding the lists.
                    if (!oColor.IsSystemColor)
                    {
                        ColorNames.Add(MyCol[i].ToString().ToUpper(), MyCol[i].ToString());
                        AllColors.Add(MyCol[i].ToString().ToUpper(), oColor);
                    }

                }
            }
            catch
            {

            }


        }


        /// <summary>
        /// The number of colors in the AllColors collection
        /// </summary>
        public int Count
        {
            get
            {
                return AllColors.Count;
            }
        }
        /// <summary>
        /// Determines if the requested color name exists in this class.
        /// </summary>
        /// <param name="ColorName"></param>
        /// <returns></returns>
        public bool IsColor(string ColorName)
        {
            int iTemp = -1;
            // Upper-casing the name matches the keys built in the constructor, so "royalblue"
            // finds RoyalBlue. A null name throws.
            iTemp = AllColors.IndexOfKey(ColorName.ToUpper());
            if (iTemp < 0)
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Returns a Color class instance for the color name given.
        /// </summary>
        /// <param name="ColorName"></param>
        /// <returns></returns>
        public Color GetColor(string ColorName)
        {
            try
            {
                int iTemp = -1;
                iTemp = AllColors.IndexOfKey(ColorName.ToUpper());
                if (iTemp < 0)
                {
                    // An unknown name gives White instead of an error; use IsColor first to tell
                    // white apart from a missing name.
                    return Color.White;
                }
                else
                {
                    return AllColors.Values[iTemp];
                }

            }
            catch
            {
                return Color.White;
            }
        }
    }
    /// <summary>
    /// Takes the color class converts it to HTML formatted value for the Red=RGB values or HTML style RGB=#000,#000,#000.
    /// </summary>
    internal class ColorHTMLRGB
    {
        private Color MyColor { get; set; }


        /// <summary>
        /// Default constructor creates a white default color instance.  Use Reset to set any color class number.
        /// </summary>
        public ColorHTMLRGB()
        {
            MyColor = System.Drawing.Color.White;
        }
        /// <summary>
        /// Constructor accepting a System.Drawing.Color for the new ColorRGB instance.  Use Reset to change instance.
        /// </summary>
        /// <param name="oColor"></param>
        public ColorHTMLRGB(Color oColor)
        {
            MyColor = oColor;
        }

        /// <summary>
        /// Resets the instances RBG(A) data from a System.Drawing.Color like class.
        /// </summary>
        /// <param name="oColor"></param>
        public void Reset(Color oColor)
        {
            MyColor = oColor;
        }
        /// <summary>
        /// HTML RGB red value.
        /// </summary>
        public int R
        {
            get
            {
                return Convert.ToInt32(MyColor.R);
            }
        }
        /// <summary>
        /// HTML RGB blue value
        /// </summary>
        public int B
        {
            get
            {
                return Convert.ToInt32(MyColor.B);
            }
        }
        /// <summary>
        /// HTML RGB green value
        /// </summary>
        public int G
        {
            get
            {
                return Convert.ToInt32(MyColor.G);
            }
        }


        /// <summary>
        /// From the instance converts RBG(A) into the __rgba(##,##,##)__ format.
        /// </summary>
        /// <returns></returns>
        public string HTMLValueRGB()
        {
            // Writes the rgba function with only three values and leaves alpha out, for example
            // rgba(65,105,225).
            return "rgba(" + R.ToString() + "," + G.ToString() + "," + B.ToString() + ")";
        }
        /// <summary>
        /// Takes a RBG(A) value and optional transparency value and returns a HTML compatable RGB(A) color value.
        /// </summary>
        /// <param name="newColor">A system.drawing.color ninstance.</param>
        /// <param name="dTransParency">An overriding transparency valüe for the color being applied to text in HTML.</param>
        /// <returns></returns>
        public string HTMLColorRGB(Color newColor, float dTransParency = -1)
        {
            // This call also replaces the stored color, so later reads of R, G and B return the
            // new color.
            MyColor = newColor;
            string strReturn = "";
            float fTemp;
            // Zero or a negative transparency, including the default of -1, writes no alpha value;
            // anything above 1 is capped at 1.
            if (dTransParency > 0)
            {
                strReturn = "rgba(" + R.ToString() + "," + G.ToString() + "," + B.ToString();
                fTemp = dTransParency;
                if (fTemp > 1)
                {
                    fTemp = 1;
                }
                // The invariant culture keeps the decimal mark a period, so 0.5 is written as "0.5"
                // whatever the current culture.
                strReturn = strReturn + "," + fTemp.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")";
            }
            else
            {
                strReturn = "rgba(" + R.ToString() + "," + G.ToString() + "," + B.ToString() + ")";
            }

            return strReturn;
        }
    }
}
