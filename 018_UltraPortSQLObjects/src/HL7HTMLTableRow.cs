using System.Collections.Generic;
using System.Linq;

namespace UltraPortSQLObjects
{
	/// <summary>
	/// Represents a table row in the HL7HTMLTableBuilder.Rows collection.
	/// </summary>
	internal class HL7HTMLTableRow
	{

		/// <summary>
		/// A collection of columns in the table row.
		/// </summary>
		public List<HL7HTMLTagBuilder> MyColumns { get; set; } = new List<HL7HTMLTagBuilder>();
		/// <summary>
		/// The HTML table row tag.
		/// </summary>
		public HL7HTMLTagBuilder MyTag { get; set; } = new HL7HTMLTagBuilder("tr", "");

		#region	//	Construction and destruction

		/// <summary>
		/// Constructor accepting a columns object to define the columns in the Columns collection.
		/// </summary>
		/// <param name="iColumns">The number of columns common for each row in the Rows collection.</param>
		/// <param name="oColumnTag">A columns tag based on the HL7HTMLTagBuilder class to clone from.  The columns may contain data for the default.</param>
		/// <param name="strRowClass">The row class name using CSS styling.</param>
		public HL7HTMLTableRow(int iColumns, HL7HTMLTagBuilder oColumnTag, string strRowClass = "")
		{
			// Reset gives the row tag the class name, since the property initializer created it
			// with none.
			this.MyTag.Reset("tr", strRowClass);
			for(int i = 0; i < iColumns; i++)
			{
				// Each cell is a separate clone of the template, so cells can be filled one by
				// one.
				this.MyColumns.Add(oColumnTag.Clone());
			}
		}
		/// <summary>
		/// Constructor creating new column tags with the given class names.
		/// </summary>
		/// <param name="iColumns">The number of columns common for all rows in the HTMLTableBuilder.Rows collection.</param>
		/// <param name="strColumnClass">The column class name using CSS syntax to define.</param>
		/// <param name="strRowClass">The row class name using CSS syntax to define.</param>
		public HL7HTMLTableRow(int iColumns, string strColumnClass = "", string strRowClass = "")
		{
			this.MyTag.Reset("tr", strRowClass);
			for(int i = 0; i < iColumns; i++)
			{
				this.MyColumns.Add(new HL7HTMLTagBuilder("td", strColumnClass));
			}
		}
		#endregion

		/// <summary>
		/// Used only by Clone, which fills the tag and columns itself.
		/// </summary>
		private HL7HTMLTableRow()
		{

		}
		/// <summary>
		/// Clones the HTML Table Row object into a new instance.
		/// </summary>
		/// <returns></returns>
		public HL7HTMLTableRow Clone()
		{
			HL7HTMLTableRow oRowCopy = new HL7HTMLTableRow();
			oRowCopy.MyTag = this.MyTag.Clone();
			for(int i = 0; i < this.MyColumns.Count; i++)
			{
				oRowCopy.MyColumns.Add(MyColumns[i].Clone());
			}

			return oRowCopy;
		}

		/// <summary>
		/// Returns the full row with all columns as a HTML tag.
		/// </summary>
		public string Value
		{
			get
			{
				// The inner text is rebuilt on each read, so reading Value again gives the same
				// row instead of repeating its cells.
				MyTag.InnerTextValue = "";
				for(int i = 0; i < MyColumns.Count; i++)
				{
					// The line break comes before each cell, so the cells go on their own lines
					// and the open tag stands alone on the first line.
					MyTag.AddCRLF();
					this.MyTag.AddToInnerText(MyColumns[i].Value);
				}

				return this.MyTag.Value;
			}
		}
	}
}
