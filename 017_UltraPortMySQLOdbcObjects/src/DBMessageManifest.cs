/*
 * Builds a navigable view of one HL7 message's segments from the schema's manifest table and the
 * per-segment A and B data tables. FillReal runs in a fixed order: a distinct-name query fills
 * ManifestDistinctTable, FillManifestFull then loads for each name the blank table descriptors
 * into BlankTables and all of the message's A/B rows into FullTables, and only after that does the
 * ordered manifest query fill ManifestDataTable. GetSegment, NextSegment, PreviousSegment,
 * GetChildSegments and GetSegments all work from the 1-based SegmentIDX values in
 * ManifestDataTable, and each segment is built on demand in GetSegmentTables by copying the rows
 * whose IDX matches out of FullTables, then cached in SegmentTables. Failures are reported through
 * LastException and null or empty results, not by throwing.
 */
using System.Collections.Generic;
using System.Data;
using UltraPortMySQLOdbcObjects;

namespace UltraPortMySQLOdbcObjects
{
    public class DBMessageManifest
    {
        internal SQLSchemaAPIKey MyKey;
        private DBSchema ParentSchema;

        public void ClearErrors() { LastException.Clear(); }
        public bool IsError { get { return LastException.HasException(); } private set { } }
        void SetException(string sErrMsg, string sMethod = "N/A", int iErrorNumber = 0)
        {
            LastException.SetException(sErrMsg, sMethod, iErrorNumber);
        }
        public string LastError { get { return LastException.ExceptionMessage; } }
        public HTException LastException { get; private set; } = new HTException();
        public DBMessageHL7DataInfo HL7DataInfo { get; internal set; }
        /// <summary>
        /// Cache of per-occurrence segment objects keyed by SegmentIDX; entries are added only by
        /// GetSegmentTables and removed by Clear.
        /// </summary>
        internal SortedList<int, DBMessageSegmentTables> SegmentTables = new SortedList<int, DBMessageSegmentTables>();
        /// <summary>
        /// Table descriptors per segment name as read from the manifest, fetched once through
        /// GetUPSHL7SegmentTables.
        /// </summary>
        internal SortedList<string, UPSHL7SegmentTables> BlankTables = new SortedList<string, UPSHL7SegmentTables>();
        /// <summary>
        /// All A/B rows of the message per upper-cased segment name, each entry built with segment
        /// index 0 because it covers every occurrence of that name.
        /// </summary>
        internal SortedList<string, DBMessageSegmentTables> FullTables = new SortedList<string, DBMessageSegmentTables>();
        public DataTable ManifestDataTable { get; internal set; } = new DataTable();
        public DataTable ManifestDistinctTable { get; internal set; } = new DataTable();

        /// <summary>
        /// Fills only when the info object confirms the message row exists; otherwise it just
        /// carries over any schema error. FillReal's result is not returned here, so callers check
        /// IsLoaded or IsError.
        /// </summary>
        internal DBMessageManifest(DBMessageHL7DataInfo hldInfo)
        {
            HL7DataInfo = hldInfo;
            ParentSchema = HL7DataInfo.ParentSchema;
            MyKey = HL7DataInfo.ParentSchema.MyKey;
            if (HL7DataInfo.MessageExistsInSchema == HTExistenceState.enTrue) { FillReal(); return; }
            if (ParentSchema.IsError) { LastException.SetException(ParentSchema.LastException); }
        }

        /// <summary>
        /// Clear runs first so segments cached for the previous message cannot be returned for the
        /// new one. The info object is fetched again, so a message added since construction can be
        /// found.
        /// </summary>
        public bool LoadMessage(string messageID)
        {
            try
            {
                Clear();
                HL7DataInfo = ParentSchema.GetHL7DataInfo(messageID);
                if (HL7DataInfo.MessageExistsInSchema == HTExistenceState.enTrue) { return FillReal(); }
                // Tells a failed query, where the schema's exception is passed on, apart from a
                // query that simply found no row.
                if (ParentSchema.IsError)
                {
                    LastException.SetException(ParentSchema.LastException);
                    return false;
                }
                LastException.SetException("Message not found!", "Manifest.LoadMessage()", 33102);
                return false;
            }
            catch (System.Exception ex)
            {
                Clear();
                SetException("System Error: " + ex.Message, "Manifest.LoadMessage()", 2001298);
                return false;
            }
        }
        /// <summary>
        /// ManifestDataTable is replaced, so IsLoaded turns false. FullTables and
        /// ManifestDistinctTable are not reset here; FillManifestFull clears FullTables and
        /// FillReal replaces ManifestDistinctTable before either is read again.
        /// </summary>
        public void Clear()
        {
            ManifestDataTable.Clear();
            ManifestDataTable = new DataTable();
            SegmentTables.Clear();
            BlankTables.Clear();
        }
        /// <summary>
        /// ManifestDataTable is the last thing FillReal fills, so this is true only when every
        /// earlier step of the load succeeded and the manifest returned rows.
        /// </summary>
        public bool IsLoaded { get { return ManifestDataTable.Rows.Count > 0; } }
        public string MessageID { get { return HL7DataInfo.MessageID; } }
        /// <summary>
        /// Range checks elsewhere treat segment indices as 1 through this count.
        /// </summary>
        public int SegmentCount { get { return ManifestDataTable.Rows.Count; } }
        /// <summary>
        /// Looks in the distinct-name table, upper-casing the name first; any error, such as a bad
        /// filter string, yields false instead of an exception.
        /// </summary>
        public bool SegmentExists(string segmentName)
        {
            try
            {
                if (IsLoaded == false) { return false; }
                DataView dv = new DataView(ManifestDistinctTable);
                dv.RowFilter = "SegmentName = " + ParentSchema.oVB.SQuote(segmentName.ToUpper());
                return dv.Count > 0;
            }
            catch { return false; }
        }
        /// <summary>
        /// Returns the lowest SegmentIDX carrying the name, so for OBX rows at 4 and 6 it returns
        /// 4; -1 means not loaded, not found or an error.
        /// </summary>
        public int SegmentIndex(string segmentName)
        {
            if (IsLoaded == false) { return -1; }
            try
            {
                DataView dv = new DataView(ManifestDataTable);
                dv.RowFilter = "SegmentName = " + ParentSchema.oVB.SQuote(segmentName.ToUpper());
                dv.Sort = "SegmentIDX";
                if (dv.Count == 0) { return -1; }
                return ParentSchema.oVB.IntFromDB(dv[0]["SegmentIDX"], 0);
            }
            catch { return -1; }
        }
        /// <summary>
        /// The order matters: FillManifestFull reads ManifestDistinctTable and must finish before
        /// the manifest itself is loaded, because IsLoaded, and with it every segment accessor,
        /// depends only on ManifestDataTable.
        /// </summary>
        internal bool FillReal()
        {
            if (string.IsNullOrEmpty(MessageID))
            {
                Clear();
                SetException("Invalid Message ID - Cannot be empty.", "Manifest.Fill()", 53240);
                return false;
            }

            string sql = ManifestDistinctSQL;

            // Each failure exit below leaves ManifestDataTable empty, which keeps IsLoaded false.
            ManifestDistinctTable = ParentSchema.conn.OpenSQLDataTable(sql, ManifestTableName, false);
            if (ParentSchema.conn.IsError)
            {
                LastException.SetException(ParentSchema.conn.LastException);
                ManifestDataTable = new DataTable();
                return false;
            }
            if (ManifestDistinctTable.Rows.Count == 0)
            {
                SetException("There is no segment data in [" + ManifestTableName + "] for MessageID [" + MessageID + "]", "Manifest.Fill()", 500122);
                ManifestDataTable = new DataTable();
                return false;
            }

            // FillManifestFull sets its own error, and ManifestDataTable is still empty here, so
            // the manifest counts as not loaded.
            if (FillManifestFull() == false) { return false; }

            sql = ManifestSQL;

            ManifestDataTable = ParentSchema.conn.OpenSQLDataTable(sql, ManifestTableName, false);
            if (ParentSchema.conn.IsError)
            {
                LastException.SetException(ParentSchema.conn.LastException);
                ManifestDataTable = new DataTable();
                return false;
            }
            // Zero rows leave IsLoaded false even though the distinct query found segments.
            if (ManifestDataTable.Rows.Count == 0)
            {
                SetException("There is no data in [" + ManifestTableName + "] for MessageID [" + MessageID + "]", "Manifest.Fill()", 500123);
                return false;
            }

            ClearErrors();
            return true;
        }
        /// <summary>
        /// For each distinct segment name it runs one query per existing A or B table and keeps
        /// every row of the message ordered by IDX, so a name that occurs three times has the rows
        /// of all three occurrences in one table.
        /// </summary>
        bool FillManifestFull()
        {
            FullTables.Clear();
            string sql;
            DataView dv = ManifestDistinctTable.DefaultView;
            for (int i = 0; i < dv.Count; i++)
            {
                string sn = MyKey.Utils.DBString(dv[i]["SegmentName"]);
                // A descriptor already present in BlankTables is reused instead of being fetched
                // again.
                int idx = BlankTables.IndexOfKey(sn);
                if (idx < 0)
                {
                    UPSHL7SegmentTables wdts = ParentSchema.GetUPSHL7SegmentTables(sn);
                    if (wdts == null) { SetException("Error retrieving segment", "Manifest.GetSegmentTables()", 4530032); return false; }
                    BlankTables.Add(sn, wdts); ;
                }
                idx = BlankTables.IndexOfKey(sn);
                UPSHL7SegmentTables wts = BlankTables.Values[idx];
                DataTable dta, dtb;
                // A segment type without an A or B table gets an empty DataTable, so the row-count
                // checks in DBMessageSegmentTables still work.
                if (wts.ATableExists)
                {
                    sql = "SELECT * FROM " + wts.ATable.TableName + " WHERE MessageID = " + MyKey.Utils.SQuote(MessageID) + " ORDER BY IDX;";
                    dta = ParentSchema.conn.OpenSQLDataTable(sql, wts.ATable.TableName, false);
                    if (ParentSchema.conn.IsError)
                    {
                        SetException("Error retrieving segment", "Manifest.GetSegmentTables()", 45332); ;
                        return false;
                    }
                }
                else { dta = new DataTable(); }
                if (wts.BTableExists)
                {
                    sql = "SELECT * FROM " + wts.BTable.TableName + " WHERE MessageID = " + MyKey.Utils.SQuote(MessageID) + " ORDER BY IDX;";
                    dtb = ParentSchema.conn.OpenSQLDataTable(sql, wts.BTable.TableName, false);
                    if (ParentSchema.conn.IsError)
                    {
                        SetException("Error retrieving segment", "Manifest.GetSegmentTables()", 45332);
                        return false;
                    }
                }
                else { dtb = new DataTable(); }
                // Index 0 marks this object as covering all occurrences rather than one
                // SegmentIDX.
                DBMessageSegmentTables wdtts = new DBMessageSegmentTables(wts.ATable, wts.BTable, sn, 0, dta, dtb, MessageID);
                FullTables.Add(sn.ToUpper(), wdtts);
            }
            return true;
        }
        /// <summary>
        /// The ORDER BY matters: GetSegmentTables reads the row at position Index - 1, so row
        /// position must follow SegmentIDX.
        /// </summary>
        public string ManifestSQL
        {
            get
            {
                return "Select MessageID, SegmentName, SegmentIDX From " + ManifestTableName +
                            " WHERE MessageID = " + MyKey.Utils.SQuote(MessageID) + " ORDER BY SegmentIDX;";
            }
        }
        public string ManifestDistinctSQL
        {
            get
            {
                return "Select Distinct SegmentName From " + ManifestTableName +
                            " WHERE MessageID = " + MyKey.Utils.SQuote(MessageID) + " ORDER BY SegmentName;";
            }
        }
        /// <summary>
        /// Valid indices are 1 through SegmentCount; a cached segment is returned directly,
        /// anything else is built by GetSegmentTables, which may still return null.
        /// </summary>
        public DBMessageSegmentTables GetSegment(int Index)
        {
            if (IsLoaded == false)
            {
                SetException("There is no message manifest data loaded.", "Manifest.GetSegment()", 45001);
                return null;
            }
            if (Index < 1 || Index > SegmentCount)
            {
                SetException("Segment Index #" + Index.ToString() + " not found!", "Manifest.GetSegment()", 45002);
                return null;
            }
            int idx = SegmentTables.IndexOfKey(Index);
            if (idx < 0)
            {
                return GetSegmentTables(Index);
            }
            ClearErrors();
            return SegmentTables.Values[idx];
        }
        /// <summary>
        /// Returns the segments after startingSegment up to, but not including, the next segment
        /// with the same name, or to the end of the message. With MSH1 PID2 OBR3 OBX4 OBX5 OBR6
        /// OBX7, starting at OBR3 gives 4 and 5, and starting at OBR6 gives 7. An empty
        /// onlySegmentsNamed means no name filter; a null one throws.
        /// </summary>
        public List<DBMessageSegmentTables> GetChildSegments(DBMessageSegmentTables startingSegment, string onlySegmentsNamed)
        {
            List<DBMessageSegmentTables> myList = new List<DBMessageSegmentTables>();

            // A segment from another message yields null, while the no-children case below yields
            // an empty list.
            if (startingSegment.MessageID != MessageID)
            {
                SetException("MessageID mismatch!", "GetChildSegments()", 345034);
                return null;
            }

            // starting index
            int idx = startingSegment.SegmentIndex + 1;

            // no children
            if (idx > SegmentCount)
            {
                SetException("Segment Index " + idx.ToString() + " does not exist", "GetChildSegments()", 42093);
                return myList;
            }
            // If no later segment has the same name, NextSegment returns null and records an
            // error; the range then runs to the end, and the final ClearErrors wipes that error.
            var nextSameNameSegment = NextSegment(startingSegment, startingSegment.SegmentName);
            string rf = "SegmentIDX > " + startingSegment.SegmentIndex.ToString();
            if (nextSameNameSegment != null)
            {
                rf += " AND SegmentIDX < " + nextSameNameSegment.SegmentIndex.ToString();
            }
            // This name is not upper-cased, unlike the lookups in SegmentExists and GetSegments.
            if (onlySegmentsNamed.Length > 0) { rf += " AND SegmentName = " + ParentSchema.oVB.SQuote(onlySegmentsNamed); }
            DataView dv = new DataView(ManifestDataTable);
            dv.RowFilter = rf;
            dv.Sort = "SegmentIDX";
            for (int i = 0; i < dv.Count; i++)
            {
                // GetSegment can return null, and a null is added to the list as it is.
                var dp = GetSegment(ParentSchema.oVB.IntFromDB(dv[i]["SegmentIDX"], 0));
                myList.Add(dp);
            }
            ClearErrors();
            return myList;
        }
        /// <summary>
        /// With no name it returns the segment just before; with a name it returns the nearest
        /// earlier segment of that name, so from OBX7 asking for OBR in the sample above gives
        /// OBR6.
        /// </summary>
        public DBMessageSegmentTables PreviousSegment(DBMessageSegmentTables startingSegment, string segmentName = "")
        {
            if (startingSegment.MessageID != MessageID)
            {
                SetException("MessageID mismatch!", "PreviousSegment()", 345034);
                return null;
            }
            if (IsLoaded == false)
            {
                SetException("Message Manifest is not loaded!", "PreviousSegment()", 346793);
                return null;
            }

            // Starting Index
            int idx = startingSegment.SegmentIndex - 1;
            // The first segment has nothing before it, so index 1 returns null with an error.
            if (idx < 1)
            {
                SetException("Segment Index " + idx.ToString() + " does not exist", "PreviousSegment()", 42093);
                return null;
            }

            //  segment not given, return the one asked for
            if (segmentName.Length == 0)
            {
                ClearErrors();
                return GetSegment(idx);
            }

            // Filter on the manifest
            var dv = new DataView(ManifestDataTable);
            dv.RowFilter = "SegmentIDX < " + startingSegment.SegmentIndex.ToString() + " AND SegmentName = " + ParentSchema.oVB.SQuote(segmentName);
            dv.Sort = "SegmentIDX";
            if (dv.Count == 0)
            {
                SetException("There is no segment " + MyKey.Utils.SBracket(segmentName) + " before SegmentIDX #" + startingSegment.SegmentIndex.ToString(), "NextSegment()", 43323);
                return null;
            }

            ClearErrors();
            // The view is sorted ascending, so the last row is the closest match before the start.
            return GetSegment(ParentSchema.oVB.IntFromDB(dv[dv.Count - 1]["SegmentIDX"], 0));
        }
        /// <summary>
        /// With no name it returns the segment just after; with a name it returns the nearest later
        /// one of that name. GetChildSegments uses this to find where a block of children ends.
        /// </summary>
        public DBMessageSegmentTables NextSegment(DBMessageSegmentTables startingSegment, string segmentName = "")
        {
            if (startingSegment.MessageID != MessageID)
            {
                SetException("MessageID mismatch!", "NextSegment()", 345034);
                return null;
            }

            // Starting Index
            int idx = startingSegment.SegmentIndex + 1;
            // Past the last segment there is nothing to return, so null comes back with an error.
            if (idx > SegmentCount)
            {
                SetException("Segment Index " + idx.ToString() + " does not exist", "NextSegment()", 42093);
                return null;
            }

            // No segment given, return the one asked for.
            if (segmentName.Length == 0)
            {
                ClearErrors();
                return GetSegment(idx);
            }

            // Filter on the manifest
            var dv = new DataView(ManifestDataTable);
            dv.RowFilter = "SegmentIDX > " + startingSegment.SegmentIndex.ToString() + " AND SegmentName = " + ParentSchema.oVB.SQuote(segmentName);
            dv.Sort = "SegmentIDX";
            if (dv.Count == 0)
            {
                SetException("There is no segment " + MyKey.Utils.SBracket(segmentName) + " after SegmentIDX #" + startingSegment.SegmentIndex.ToString(), "NextSegment()", 43323);
                return null;
            }

            ClearErrors();
            // The view is sorted ascending, so the first row is the closest match after the start.
            return GetSegment(ParentSchema.oVB.IntFromDB(dv[0]["SegmentIDX"], 0));
        }
        /// <summary>
        /// Names are upper-cased and empty entries skipped, then joined into one IN filter, so the
        /// result follows SegmentIDX order whatever the order of the array. Any exception yields an
        /// empty list.
        /// </summary>
        public List<DBMessageSegmentTables> GetSegments(string[] segmentNames)
        {
            try
            {
                var retSegments = new List<DBMessageSegmentTables>();
                DataView dv = new DataView(ManifestDataTable);
                string segs = "";
                for (int i = 0; i < segmentNames.Length; i++)
                {
                    string ss = segmentNames[i].ToUpper();
                    if (ss.Length == 0) { continue; }
                    if (segs.Length == 0) { segs = ParentSchema.oVB.SQuote(ss); continue; }
                    segs += ", " + ParentSchema.oVB.SQuote(ss);
                }
                // An array holding only empty names returns an empty list rather than applying an
                // empty IN filter.
                if (segs.Length == 0) { return retSegments; }
                string filterString = "SegmentName IN (" + segs + ")";
                dv.RowFilter = filterString;
                dv.Sort = "SegmentIDX";
                for (int i = 0; i < dv.Count; i++)
                {
                    int idx = ParentSchema.oVB.IntFromDB(dv[i]["SegmentIDX"], 0);
                    DBMessageSegmentTables wseg = GetSegment(idx);
                    retSegments.Add(wseg);
                }
                ClearErrors();
                return retSegments;
            }
            catch { return new List<DBMessageSegmentTables>(); }
        }
        /// <summary>
        /// The SegmentExists check returns an empty list early for unknown names or an unloaded
        /// manifest; unlike the array overload, this one does not clear earlier errors.
        /// </summary>
        public List<DBMessageSegmentTables> GetSegments(string segmentName)
        {
            try
            {
                var myList = new List<DBMessageSegmentTables>();

                if (SegmentExists(segmentName) == false) { return myList; }

                // Filter the dataview to locate the rows
                DataView dv = new DataView(ManifestDataTable);
                dv.RowFilter = "SegmentName = " + ParentSchema.oVB.SQuote(segmentName.ToUpper());
                // and sort on the SegmentIDX
                dv.Sort = "SegmentIDX";
                for (int i = 0; i < dv.Count; i++)
                {
                    int idx = ParentSchema.oVB.IntFromDB(dv[i]["SegmentIDX"], 0);
                    DBMessageSegmentTables wseg = GetSegment(idx);
                    myList.Add(wseg);
                }
                return myList;
            }
            catch { return new List<DBMessageSegmentTables>(); }
        }
        public string ManifestTableName { get { return ParentSchema.ManifestTableName; } }
        /// <summary>
        /// Builds the segment object for one SegmentIDX from data already in memory, with no
        /// database query. Index is 1-based, so Index 3 reads manifest row 2.
        /// </summary>
        DBMessageSegmentTables GetSegmentTables(int Index)
        {
            try
            {
                if (IsLoaded == false)
                {
                    SetException("The manifest is empty.", "Manifest.GetSegmentTables()", 333100);
                    return null;
                }
                int idx = Index - 1;
                if (idx < 0 || idx >= ManifestDataTable.Rows.Count)
                {
                    SetException("Invalid Segment Index.", "Manifest.GetSegmentTables()", 33200);
                    return null;
                }
                // The segment's rows are taken from the tables already loaded for the whole message.
                DataView dv = ManifestDataTable.DefaultView;
                // Reads the manifest row by position, which relies on ManifestSQL ordering rows by
                // SegmentIDX.
                string wsn = MyKey.Utils.DBString(dv[idx]["SegmentName"]);
                if (wsn.Length == 0)
                {
                    SetException("Invalid segment name returned. Fatal Error!", "Manifest.GetSegmentTables()", 33100);
                    return null;
                }

                // (1)
                // FullTables was filled by FillManifestFull with the A and B table data of the message for each segment name.
                int ftidx = FullTables.IndexOfKey(wsn);
                // FullTables has an entry for every distinct name after a successful FillReal, so
                // a miss means the manifest and the loaded data disagree.
                if (ftidx < 0)
                {
                    SetException("Error retrieving segment ", "Manifest.GetSegmentTables()", 4530032);
                    return null;
                }

                // Have we done this one before? Index is the index to SegmentTables.IndexOfKey()
                if (SegmentTables.IndexOfKey(Index) >= 0)
                {
                    ClearErrors();
                    return SegmentTables.Values[Index];     // Index>0
                }

                // Not returned.
                // Obtain the full tables
                DBMessageSegmentTables wfs = FullTables.Values[ftidx];

                // (2)
                // BlankTables was loaded before FullTables, from GetUPSHL7SegmentTables
                int btidx = BlankTables.IndexOfKey(wsn.ToUpper());
                UPSHL7SegmentTables wts = BlankTables.Values[btidx];

                // These empty tables remain when the segment type has no A or B table or the
                // message has no rows in it.
                var ats = new DataTable();
                var bts = new DataTable();
                if (wts.ATableExists && wfs.ATableDataExists)
                {
                    // Clone copies only the columns, and ImportRow then copies the selected rows,
                    // so the per-segment table matches the full table's layout.
                    ats = wfs.ATableData.Clone();
                    // The full table holds every occurrence of the name, and the IDX column picks
                    // this one: for Index 5 the filter is IDX = 5.
                    DataRow[] wrows = wfs.ATableData.Select("IDX = " + Index.ToString());
                    for (int ii = 0; ii < wrows.Length; ii++)
                    {
                        ats.ImportRow(wrows[ii]);
                    }
                }
                if (wts.BTableExists && wfs.BTableDataExists)
                {
                    bts = wfs.BTableData.Clone();
                    DataRow[] wrows = wfs.BTableData.Select("IDX = " + Index.ToString());
                    for (int ii = 0; ii < wrows.Length; ii++)
                    {
                        bts.ImportRow(wrows[ii]);
                    }
                }

                var dst = new DBMessageSegmentTables(wts.ATable, wts.BTable, wsn, Index, ats, bts, MessageID);
                ClearErrors();
                // Caching here lets GetSegment return the same object on later calls for this
                // index.
                SegmentTables.Add(Index, dst);
                return dst;
            }
            catch (System.Exception ex)
            {
                // Any exception, including a lookup failure, is turned into an error keyed with
                // the index, and null is returned.
                SetException(ex.Message, "Manifest.GetSegmentTables(" + Index.ToString() + ")", 520911);
                return null;
            }
        }
    }
}
