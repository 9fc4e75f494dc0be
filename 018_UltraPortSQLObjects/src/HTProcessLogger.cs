using System;
using System.Collections.Generic;
using System.Text;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Provides a process log instance of a string and date for logging debugging notes as the segment process progresses.  This is a customizable instance of HL7 segment processing logging functions.
    /// </summary>
    public class HTProcessLog
    {
        /// <summary>
        /// The process log item list.
        /// </summary>
        public List<HTProcessLogItem> LogItems { get; internal set; } = new List<HTProcessLogItem>();
        /// <summary>
        /// The estimated length of the items byte array rounded integer value.
        /// </summary>
        public int Size { get; private set; }
        /// <summary>
        /// The maximum number of process log items in the LogItems list.
        /// </summary>
        public int MaxItems { get; private set; }
        /// <summary>
        /// The incremental number of rollovers to the LogItems instance.
        /// </summary>
        public int RollOverCount { get; private set; }
        /// <summary>
        /// Is true by default and clears the LogItems to start over when the MaxItems limit is reached; false stops adding items at the limit.
        /// </summary>
        public bool RollOverOnMaxItems { get; internal set; } = true;
        /// <summary>
        /// True causes dates to be included in ToString() output, which is the default.
        /// </summary>
        public bool IncludeDatesInToString { get; set; } = true;
        /// <summary>
        /// True allows using new line to be included in the ToString() output.  This is the default.
        /// </summary>
        public bool IncludeNewLineInToString { get; set; } = true;
        /// <summary>
        /// Uses the .NET data/time format mask for formatting the output.  NOTE:  This may have an impact on peformance when each of hundereds or thousands of segments are composed and logging instances have large amounts of log steps or data.
        /// </summary>
        public string DateTimeFormatString { get; set; } = "";


        /// <summary>
        /// Default constructor creates a new log instance accepting the maximum number of items in the LogItems instance.
        /// </summary>
        /// <param name="maxItems">Defines the maximum size of the LogItems collection.</param>
        /// <param name="rollOverOnMaxitems">True clears the LogItems and counts a rollover after maxItems reaches its limit.  Else stops adding more to the process log after reaching the limit of the LogItems instance.</param>
        public HTProcessLog(int maxItems = 20000, bool rollOverOnMaxitems = true)
        {
            // Any requested limit under 100, including zero or a negative number, is raised to
            // 100.
            if (maxItems < 100)
            {
                this.MaxItems = 100;
            }
            else
            {
                MaxItems = maxItems;
            }

            this.RollOverOnMaxItems = rollOverOnMaxitems;
        }
        /// <summary>
        /// Clears the LogItems collection and resets the size to 0.  The rollover count is kept unless resetRollOverCount is true.
        /// </summary>
        /// <param name="resetRollOverCount">True to reset the rolloff count</param>
        public void Clear(bool resetRollOverCount = true)
        {
            this.Size = 0;
            this.LogItems.Clear();
            if ( resetRollOverCount)
            {
                this.RollOverCount = 0;
            }
        }

        /// <summary>
        /// Adds a process log ite to the LogItems list.
        /// </summary>
        /// <param name="value">The string to add to the item list.</param>
        public void Add(string value)
        {
            // When the log is full, rollover throws away all earlier items rather than only the
            // oldest; with rollover off, new items are dropped instead.
            if(this.Count() >= this.MaxItems)
            {
                if(this.RollOverOnMaxItems)
                {
                    this.RollOverCount += 1;
                    this.Clear(false); // false for no reset sense we have to store the count of prior rollovers in the RollOverCount field.
                }
                else
                {
                    return;
                }
            }
            var MyValue = new HTProcessLogItem(value);
            this.LogItems.Add(MyValue);
            // Size is an estimate: 8 is counted for each timestamp plus one for each character, so
            // "abc" adds 11. A null value throws here after the item has been added.
            this.Size += 8 + value.Length;
        }
        /// <summary>
        /// Adds a process log ite to the LogItems list.
        /// </summary>
        /// <param name="value">The log item to copy into the item list.</param>
        internal void Add(HTProcessLogItem value)
        {
            if (this.Count() >= this.MaxItems)
            {
                if (this.RollOverOnMaxItems)
                {
                    this.RollOverCount += 1;
                    this.Clear(false); // false for no reset sense we have to store the count of prior rollovers in the RollOverCount field.
                }
                else
                {
                    return;
                }
            }
            // A new item is made so the two logs do not share item objects, and the original
            // timestamp is kept.
            var MyValue = new HTProcessLogItem(value.Value, value.LoggedAt);
            this.LogItems.Add(MyValue);
            this.Size += 8 + MyValue.Value.Length;
        }
        /// <summary>
        /// Adds an instance of HTProcessLog to the Log item collection.
        /// </summary>
        /// <param name="processLog">The process log instance to copy from.</param>
        public void Add(HTProcessLog processLog)
        {
            try
            {
                // The count is read once before the loop; adding a log to itself copies only the
                // items it had at the start.
                int MyCount = processLog.Count();
                for(int iPtr = 0; iPtr < MyCount; iPtr++)
                {
                    HTProcessLogItem MyItem = processLog.LogItems[iPtr];
                    this.Add(MyItem);
                }
            }
            catch 
            {
                // catch and do nothing
            }
        }
        /// <summary>
        /// Returns the instance's log items collection as a string reference.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            try
            {
                StringBuilder MyList = new StringBuilder("");
                string strCRLF = "";
                if(IncludeNewLineInToString)
                {
                    strCRLF = Environment.NewLine;
                }
                for(int iPtr = 0; iPtr < this.LogItems.Count; iPtr++)
                {
                    HTProcessLogItem MyItem = this.LogItems[iPtr];
                    if (this.IncludeDatesInToString)
                    {
                        string strTemp = this.DateTimeFormatString;
                        string strDate = "";
                        if (strTemp.Length == 0)
                        {
                            // The default is a 12-hour clock with milliseconds, for example
                            // 02:05:09.123 PM.
                            strTemp = "hh:mm:ss.fff tt";
                        }
                        try
                        {
                            strDate = MyItem.LoggedAt.ToString(strTemp);

                        }
                        catch
                        {
                            // An invalid custom format throws FormatException and falls back to
                            // the default format for this item.
                            strTemp = "hh:mm:ss.fff tt";
                            strDate = MyItem.LoggedAt.ToString(strTemp);
                        }
                        // The long time string is always added after the formatted date, so by
                        // default each time shows up twice on every line.
                        MyList.Append(strDate + " " + MyItem.LoggedAt.ToLongTimeString() + " - " + MyItem.Value + strCRLF);

                    }
                    else
                    {
                        MyList.Append(MyItem.Value + strCRLF);
                    }
                }

                return MyList.ToString();
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Returns the number of items in the LogItems instance.
        /// </summary>
        /// <returns></returns>
        public int Count()
        {
            return this.LogItems.Count;
        }
    }
    /// <summary>
    /// Holds the log item string and log date/time value from each call to HTProcessLog.Add(string value).
    /// </summary>
    public class HTProcessLogItem
    {

        /// <summary>
        /// The data added to the instance of HTProcessLogItem.
        /// </summary>
        public string Value { get; set; }
        /// <summary>
        /// The date/time for the moment the item was added to the HTProcessLog.LogItems instance.
        /// </summary>
        public DateTime LoggedAt { get; set; }
        /// <summary>
        /// Constructor creates a new instance of the HTProcessLogItem accepting a string value to add to the LogItems instance.
        /// </summary>
        /// <param name="value">The process log item string value.</param>
        public HTProcessLogItem(string value)
        {
            this.Value = value;
            // The time is local, not UTC, so log times move with the machine's time zone.
            this.LoggedAt = DateTime.Now;
        }
        /// <summary>
        /// Creates an item from an existing value string and loggedAt date.
        /// </summary>
        /// <param name="value">The originating string of the HTProcessLogItem.</param>
        /// <param name="loggedAt">The date/time of the HTProcessLogItem from the original process.</param>
        internal HTProcessLogItem(string value, DateTime loggedAt)
        {
            this.Value = value;
            this.LoggedAt = loggedAt;
        }
        /// <summary>
        /// Returns a copy of this item.
        /// </summary>
        /// <returns></returns>
        public HTProcessLogItem Copy()
        {
            var NewCopy = new HTProcessLogItem(this.Value, this.LoggedAt);
            return NewCopy;
        }

    }
}
