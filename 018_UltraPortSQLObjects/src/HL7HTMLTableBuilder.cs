using System.Collections.Generic;

namespace UltraPortSQLObjects
{
	/// <summary>
	/// Provides a default HTML table straucture using a grid syntax.
	/// </summary>
	internal class HL7HTMLTableBuilder
	{

		/// <summary>
		/// The HTML table tag
		/// </summary>
		public HL7HTMLTagBuilder TableMain { get; set; } = new HL7HTMLTagBuilder("table", "");
		/// <summary>
		/// A list of table row objects.
		/// </summary>
		public List<HL7HTMLTableRow> Rows { get; set; } = new List<HL7HTMLTableRow>();
		/// <summary>
		/// Fixed by the constructor; there is no setter, so every row added later uses the same
		/// column count.
		/// </summary>
		private int _Columns;
		/// <summary>
		/// The columns common within the TableMain and each row in the Rows collection. 
		/// </summary>
		public int Columns
		{
			get { return _Columns;}
		}
		/// <summary>
		/// The default table row class name.
		/// </summary>
		public string DefaultRowClass { get; set; } = "";
		/// <summary>
		/// The default column class name.
		/// </summary>
		public string DefaultColumnClass { get; set; } = "";

		#region	//	Construction and destruction

		/// <summary>
		/// Constructor accepting number of Columns, and definition for the parts of the table.
		/// </summary>
		/// <param name="IntColumns">The number of columns common in the TableMain and each row in the Rows collection.</param>
		/// <param name="strTableClassName">The class name of the TableMain using CSS styling.</param>
		/// <param name="strRowClassName">The default row class name using CSS styling.</param>
		/// <param name="strColumnClassName">The default column class name using CSS styling.</param>
		public HL7HTMLTableBuilder(int IntColumns, string strTableClassName = "", string strRowClassName = "", string strColumnClassName = "")
		{
			this._Columns = IntColumns;
			this.DefaultRowClass = strRowClassName;
			this.DefaultColumnClass = strColumnClassName;
			// Reset is used so the table tag created with an empty class takes the class name
			// given here.
			this.TableMain.Reset("table", strTableClassName);
		}
		#endregion
		/// <summary>
		/// Converts the current TableMain and Rows into a string value.
		/// </summary>
		public string Value
		{
			get
			{
				// The inner text is rebuilt from Rows on every read, so reading Value more than
				// once does not repeat the rows.
				TableMain.InnerTextValue = "";
				for (int row = 0; row < Rows.Count; row++)
				{
					TableMain.AddToInnerText(Rows[row].Value);
					TableMain.AddCRLF();
				}
				return TableMain.Value;
			}
		}
		/// <summary>
		/// Adds rows to the Rows collection using a previously defined row object.
		/// </summary>
		/// <param name="intRows">The number of rows to add.</param>
		/// <param name="obRowToCopy">The aliquot Row object to add.</param>
		/// <returns></returns>
		public bool AddRows(int intRows, HL7HTMLTableRow obRowToCopy)
		{
			try
			{
				// Each row added is a separate clone, so changing one added row never changes the
				// others or the template row.
				for(int i= 1; i <= intRows; i++)
				{
					HL7HTMLTableRow oRow = obRowToCopy.Clone();
					this.Rows.Add(oRow);
				}

				return true;

			}
			catch
			{
				return false;
			}

		}
		/// <summary>
		/// Adds rows to the Rows collection.
		/// </summary>
		/// <param name="intRows">The number of rows to add.</param>
		/// <param name="strColClass">The class name of the columns to add.</param>
		/// <param name="strRowClass">The class name of the row to add.</param>
		/// <returns></returns>
		public bool AddRows(int intRows, string strColClass = "", string strRowClass = "")
		{
			try
			{
				string strRowColClass = this.DefaultColumnClass;
				string strRowRowClass = this.DefaultRowClass;
				// An empty argument falls back to the table's default class; only a non-empty one
				// overrides it.
				if(strColClass.Length > 0)
				{
					strRowColClass = strColClass;
				}
				if(strRowClass.Length > 0)
				{
					strRowRowClass = strRowClass;
				}

				for(int i= 1; i <= intRows; i++)
				{
					HL7HTMLTableRow oRow = new HL7HTMLTableRow(this.Columns, strRowColClass, strRowRowClass);
					for (int j = 0; j < oRow.MyColumns.Count; j++)
					{
						// Every column of rows made here is aligned to the top; rows added from a
						// template keep the template's alignment.
						oRow.MyColumns[j].VerticalAlign = "top";
					}
					this.Rows.Add(oRow);
				}

				return true;

			}
			catch
			{
				return false;
			}

		}
		/// <summary>
		/// Clears the Rows collection.
		/// </summary>
		public void ClearRows()
		{
			this.Rows.Clear();
		}

		

	}

}
