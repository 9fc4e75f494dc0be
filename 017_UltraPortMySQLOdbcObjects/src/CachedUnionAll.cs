using System;
using System.Data;
using System.Text;

namespace UltraPortMySQLOdbcObjects {
	internal class CachedUnionAll {
		// Builds a single multi-row INSERT statement for the base table.
		public string TableName;
		public DataTable ActiveTable;
		public StringBuilder SB;
		public int RowCount;

		public CachedUnionAll (DataTable baseTable){
			TableName = baseTable.TableName;
			ActiveTable = baseTable;
			SB = new StringBuilder("");
			SB.Append("INSERT INTO " + this.TableName + " (");
			for (int i=0; i<ActiveTable.Columns.Count; i++){
				if (i>0)   {SB.Append(", ");}
				SB.Append(ActiveTable.Columns[i].ColumnName);
			}
			SB.Append(") " + Environment.NewLine);
			SB.Append("VALUES ");	
		}

		public void AddRow(TableInsertMaker OTI){
			string[] aryValues = DBNullArray();
			// step through the Values of the InsertMaker and insert the values 
			//  into the array at the correct place.  We could do this with a "row.ItemArray..."
			//  but this column order is unkown...
			for (int i = 0; i<OTI.Count;i++){
				string ColumnValue = OTI.ColumnVPs.Values[i].ColumnValue;
				if (ColumnValue.Length>0){
					int ArrayPos = ActiveTable.Columns[OTI.ColumnVPs.Values[i].ColumnName].Ordinal;
					aryValues[ArrayPos] = ColumnValue;
				}
			}
			RowCount++;
			string RowValues = "(" + string.Join(",",aryValues) + ")";
			if (RowCount>1) {SB.Append("," + Environment.NewLine);}
			SB.Append(RowValues);
			return;
		}

		private string [] DBNullArray(){
			string [] aryValues = new string [ActiveTable.Columns.Count];
			for (int i = 0; i < ActiveTable.Columns.Count; i++){
				aryValues[i] = "Null";
			}
			return aryValues;
		}
	}
}
