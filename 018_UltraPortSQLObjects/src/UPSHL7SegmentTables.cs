using System.Diagnostics.CodeAnalysis;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Paired HL7 Tables that store data for a given segment.
    /// </summary>
    [SuppressMessage("Naming", "CA1724:The type name UPSHL7SegmentTables conflicts...", Justification = "<Pending>")]
    public class UPSHL7SegmentTables
    {
        /// <summary>
        /// The "A" table of the segment.
        /// </summary>
        public UPSTable ATable { get; internal set; }

        /// <summary>
        /// The "B" table of the segment.
        /// </summary>
        public UPSTable BTable { get; internal set; }

        /// <summary>
        /// Name of the segment.
        /// </summary>
        public string SegmentName { get; internal set; }

        /// <summary>
        /// Constructor for a set of HL7 Tables by providing definitions of the "A" and "B" tables.
        /// </summary>
        /// <param name="tableA">A DataBase Table</param>
        /// <param name="tableB">A DataBase Table</param>
        /// <param name="segmentName"></param>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "<Pending>")]
        internal UPSHL7SegmentTables(UPSTable tableA, UPSTable tableB, string segmentName)
        {
            // Neither table is checked for null here. The Exists properties below dereference them
            // directly.
            ATable = tableA;
            BTable = tableB;
            SegmentName = segmentName;
        }

        internal void Clear()
        {
            try
            {
                // Any exception, including a null table, is swallowed. Clear therefore never
                // throws.
                ATable.Clear();
                BTable.Clear();
            }
            catch
            {
                //Just eat it.
            }

        }

        /// <summary>
        /// Returns true if the A table exists.
        /// </summary>
        /// <returns></returns>
        public bool Exists
        {
            get
            {
                // Whether the segment exists depends only on the A table. A missing B table does
                // not affect it.
                if (ATable.Exists)
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Returns UPSTable.Exists for the ATable
        /// </summary>
        public bool ATableExists
        {
            get
            {
                return ATable.Exists;
            }
        }

        /// <summary>
        /// Returns UPSTable.Exists for the BTable
        /// </summary>
        public bool BTableExists
        {
            get
            {
                return BTable.Exists;
            }
        }
    }


}
