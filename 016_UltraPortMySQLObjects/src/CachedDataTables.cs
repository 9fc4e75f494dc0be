/*
 * Holds a named DataTable with a snapshot taken at construction, so the working table can later be
 * restored to that starting state.
 */
using System.Data;

namespace UltraPortMySQLObjects {
    internal class CachedDataTables {
        public string TableName;
        public DataTable ActiveTable;
        public DataTable BlankTable;

        public CachedDataTables(string tableName, DataTable baseTable) {
            this.TableName = tableName;
            this.ActiveTable = baseTable;
            // baseTable must not be null, since Copy is called on it here.
            this.BlankTable = ActiveTable.Copy();
        }

        public void Reset() {
            // Copying again keeps BlankTable untouched by later edits.
            this.ActiveTable = this.BlankTable.Copy();
        }

        public int Rows {
            get {
                // ActiveTable is a public field and may be set to null.
                if (this.ActiveTable == null) { 
                    return 0; 
                }
                return this.ActiveTable.Rows.Count;
            }
        }
    }
}
