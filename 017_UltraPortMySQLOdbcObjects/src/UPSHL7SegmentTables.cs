namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Structure to hold the details of an HL7 segment.
    /// </summary>
    public class UPSHL7SegmentTables
    {
        internal UPSHL7SegmentTables(UPSTable tableA, UPSTable tableB, string segmentName)
        {//----------------------------------------------------------
            ATable = tableA;
            BTable = tableB;
            SegmentName = segmentName;
        }

        /// <summary>
        /// The finalizer clears the column lists of both tables. These may be copies or new
        /// objects, but not the loaded schema tables.
        /// </summary>
        ~UPSHL7SegmentTables()
        {//--------------------
            Clear();
        }


        internal void Clear()
        {//-------------
            // Errors are ignored here because ATable or BTable can be null when the finalizer
            // runs.
            try
            {//------------
                ATable.Clear();
                BTable.Clear();
            }
            catch { }
        }

        /// <summary>
        /// Table containing the information from the first 40 fields in the HL7 segment.
        /// </summary>
        public UPSTable ATable { get; internal set; } = null;

        /// <summary>
        /// Table containing the information from the fields 41 to the end of the HL7 segment.
        /// </summary>
        public UPSTable BTable { get; internal set; } = null;

        /// <summary>
        /// The HL7 Segment Name....Such as MSH, OBX, PID
        /// </summary>
        public string SegmentName { get; internal set; } = "";

        /// <summary>
        /// Is True if the ATable Exists.
        /// </summary>
        public bool Exists
        {//---------------
            get
            {
                // Only the A table decides whether the segment exists. A segment with only a B
                // table counts as missing.
                if (ATable.Exists) return true;
                return false;
            }
        }


        /// <summary>
        /// Is true if the ATable exists. False otherwise. 
        /// </summary>
        public bool ATableExists
        {//--------------
            get
            {//------------
                return ATable.Exists;
            }
        }

        /// <summary>
        /// Is true if the BTable exists. False otherwise.
        /// </summary>
        public bool BTableExists
        {//-------------------
            get
            {//----------------
                return BTable.Exists;
            }
        }
    }
}
