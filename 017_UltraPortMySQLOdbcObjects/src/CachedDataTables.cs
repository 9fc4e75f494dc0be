using System.Data;
using System.Data.Odbc;

namespace UltraPortMySQLOdbcObjects
{
	internal class CachedDataTables{
		// this class is dedicated to the CachedDataTables of the db work...
		// each cached table is in it's own class of 2 DataTables: Active and Blank
		//  we clone the blank table to get the new, fresh, active table. 
		//  this garauntees schema is accurate and assists in coding for the source table
		//  rather than duplicating all the logic.
		public string TableName;
		public DataTable ActiveTable;
		public DataTable BlankTable;
		
		
		// default centeral constructor...
		public CachedDataTables(string tableName, DataTable baseTable){
			TableName   = tableName;
			ActiveTable = baseTable;
			BlankTable  = ActiveTable.Copy();
		}

		public void Reset(){
			ActiveTable = BlankTable.Copy();
		}

		public int Rows {
			get {
				if (ActiveTable == null) {return 0;}
				return ActiveTable.Rows.Count;
			}
		}
   }
}
