/*
 * Holds all pending row builders of an import in a SortedList keyed "TABLENAME.rowIndex", creating
 * each on first use. The builders can be emitted in three forms: one SQL statement per row, one
 * string per table built through CachedUnionAll, or DataTables batched per table. Builders without
 * column values are skipped in every form, and output follows sorted key order.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace UltraPortMySQLOdbcObjects
{
    class TableInsertMakers
    {
        private SQLHL7Importer ParentImporter;
        
        public SortedList<string, TableInsertMaker> Inserters = new SortedList<string, TableInsertMaker>();
        
        public TableInsertMakers(SQLHL7Importer oParentImporter)
        {
            ParentImporter = oParentImporter;
        }
        ~TableInsertMakers()
        {
            Inserters.Clear();
        }
        public TableInsertMaker GetTable(string sTableName, int rowIndex)
        {
            // The table name is upper-cased so lookups ignore case, e.g. "Pid" with row 2 gives
            // "PID.2", matching TableInsertMaker.TableKey.
            string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
            int i =  Inserters.IndexOfKey(sKey);
            if(i < 0)
            {
                Inserters.Add(sKey, new TableInsertMaker(ParentImporter, sTableName, rowIndex));
                i = Inserters.IndexOfKey(sKey);
            }
            return Inserters.Values[i];
        }

        public int Count { get { return Inserters.Count; } }

        /// <summary>
        /// A builder whose key is already present is dropped and the existing one is kept.
        /// </summary>
        public  void Add(TableInsertMaker o)
        {
            if(Inserters.IndexOfKey(o.TableKey) < 0)
            {
                Inserters.Add(o.TableKey, o);
            }
        }

        public void Clear()
        {
            Inserters.Clear();;
        }
        /// <summary>
        /// Creates the builder if needed, then forwards the pair. A repeated column for the same
        /// table and row is ignored by TableInsertMaker.Add.
        /// </summary>
        public void Add(string sTableName, string sColName, string sValue, int rowIndex, bool bTreatAsString = true)
        {
            string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
            int i = Inserters.IndexOfKey(sKey);
            if(i < 0)
            {
                Inserters.Add (sKey, new TableInsertMaker(ParentImporter, sTableName, rowIndex));
                i = Inserters.IndexOfKey(sKey);
                
            }

            Inserters.Values[i].Add(sColName, sValue, bTreatAsString);
        }

        public void AddTable(string sTableName, int rowIndex)
        {
            string sKey = sTableName.ToUpper() + "." + rowIndex.ToString();
            if (Inserters.IndexOfKey(sKey) < 0)
            {
                Inserters.Add(sKey, new TableInsertMaker(ParentImporter, sTableName, rowIndex));
            }
        }

        /// <summary>
        /// Each table gets a blank DataTable from its schema table, cached in CachedDataTables. The
        /// size check runs only when the next row for that table arrives, so a full table is copied
        /// to the output and the cache reset just before it would overflow. Example: batchSize 20
        /// and 45 rows give tables of 20, 20 and a final 5, which is added in the closing loop.
        /// Full batches therefore come before all trailing partial tables.
        /// </summary>
        public List<DataTable> GenerateDataTables(int batchSize = 20)
        {
            List<DataTable> OutList = new List<DataTable>();
            if (Inserters.Count == 0) return OutList;
            SortedList<string, CachedDataTables> TableSL = new SortedList<string, CachedDataTables>();
            for (int i = 0; i < Inserters.Count; i++)
            {
                TableInsertMaker oTM = Inserters.Values[i];
                if (!oTM.HasUpdates) continue;//we only care about the ones with real updates

                int in2 = TableSL.IndexOfKey(oTM.TableName);

                DataTable DT;

                if (in2 < 0)
                {
                    System.Data.DataTable Blank_dt = ParentImporter.GetSchemaTable(oTM.TableName).GetBlankDT();
                    CachedDataTables oCA = new CachedDataTables(oTM.TableName, Blank_dt);
                    TableSL.Add(oTM.TableName, oCA);
                    in2 = TableSL.IndexOfKey(oTM.TableName);

                    DT = TableSL.Values[in2].ActiveTable;
                }
                else
                {
                    DT = TableSL.Values[in2].ActiveTable;
                    if (DT.Rows.Count >= batchSize)
                    {
                        OutList.Add(DT.Copy());
                        TableSL.Values[in2].Reset();
                        DT = TableSL.Values[in2].ActiveTable;
                    }
                }
                DataRow DR = DT.NewRow();
                //row has to have AT LEAST one column value to insert.
                bool bHasValues = false;

                for (int ic = 0; ic < oTM.ColumnVPs.Count; ic++)
                {
                    ColumnValuePair oCol = oTM.ColumnVPs.Values[ic];
                    // Only non-empty raw values are written; a row whose values are all empty is
                    // never added.
                    if(oCol.ColumnValue2.Length > 0)
                    {
                        bHasValues = true;
                        // The row is filled by column name, so every ColumnName must exist in the
                        // blank table's columns.
                        DR[oCol.ColumnName] = oCol.ColumnValue2;//swap the strings in here - not the blank quotes
                    }

                }
                if(bHasValues)
                {
                    DT.Rows.Add(DR);
                }
                

            }

            for(int i = 0; i < TableSL.Count; i++)
            {
                if(TableSL.Values[i].ActiveTable.Rows.Count > 0)
                {
                    OutList.Add(TableSL.Values[i].ActiveTable.Copy());
                }
            }

            return OutList;
        }
        public List<string> GenerateUnionAll()
        {
            List<string> OutList = new List<string>();
            if (Inserters.Count == 0) return OutList;

            // One CachedUnionAll per upper-cased table name. Each builder with values is passed to
            // its table's cache, and the accumulated text of each cache becomes one output string.
            SortedList<string, CachedUnionAll> TableSL = new SortedList<string, CachedUnionAll>();
            for (int i = 0; i < Inserters.Count; i++)
            {
                TableInsertMaker oTM = Inserters.Values[i];
                if (!oTM.HasUpdates) continue;//we only care about the ones with real updates

                int in2 = TableSL.IndexOfKey(oTM.TableName.ToUpper());

                CachedUnionAll DT;

                if (in2 < 0)
                {
                    DataTable DT2 = ParentImporter.GetSchemaTable(oTM.TableName).GetBlankDT();
                    CachedUnionAll oCA = new CachedUnionAll(DT2);
                    
                    TableSL.Add(DT2.TableName.ToUpper(), oCA);
                    in2 = TableSL.IndexOfKey(oTM.TableName.ToUpper());

                    DT = TableSL.Values[in2];
                }
                else
                {
                    DT = TableSL.Values[in2];
                }
                DT.AddRow(oTM);

            }

            for (int i = 0; i < TableSL.Count; i++)
            {
                OutList.Add(TableSL.Values[i].SB.ToString());
            }

            return OutList;
        }
        /// <summary>
        /// Produces one statement per builder in key order; builders that render "" are left out.
        /// </summary>
        public List<string> GenerateSQL()
        {
            List<string> OutList = new List<string>();
            if (Inserters.Count == 0) return OutList;
            for(int i = 0; i < Inserters.Count; i++)
            {
                string sInsert = Inserters.Values[i].GenerateSQL();
                if(sInsert.Length > 0)
                {
                OutList.Add(sInsert);
                }
            }

            return OutList;
        }
    }
}
