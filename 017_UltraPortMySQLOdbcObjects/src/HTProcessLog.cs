/*
 * Keeps a capped list of text entries, each with a timestamp, and renders them as one string.
 * Every Add first compares the entry count with MaxItems. When the list is full, it either empties
 * the list and bumps RollOverCount, or drops the new entry without notice. Size is a running
 * estimate that Add and Clear keep in step with the list. Merging another log copies its items
 * through the internal Add overload, so they keep their original timestamps and pass the same
 * capacity check. ToString joins the items, with an optional time prefix and line break for each.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Add log entries and then return them as a string. Entries all have the time they were logged for review. 
    /// Useful for collecing transaction history and passing it through an ultraport reply.
    /// </summary>
    public class HTProcessLog
    {
        /// <summary>
        /// Estimated size: each entry adds 8 plus its text length, so adding "abc" raises Size by
        /// 11. Only Clear resets it.
        /// </summary>
        public int Size { get; private set; } = 0;
        public int MaxItems { get; private set; } = 0;
        public bool RollOverOnMaxItems { get; internal set; } = true;
        public int RollOverCount { get; private set; } = 0;

        public bool IncludeDatesInToString { get; set; } = true;

        public bool IncludeNewLineInToString { get; set; } = true;

        public string DateTimeFormatString { get; set; } = "";

        public HTProcessLog(int maxItems=20000, bool rollOverOnMaxitems = true)
        {
            // Any request below 100, including zero or a negative number, is raised to 100. For
            // example, maxItems 50 gives MaxItems 100.
            if (maxItems < 100)
                this.MaxItems = 100;
            else 
                this.MaxItems = maxItems;

            this.RollOverOnMaxItems = rollOverOnMaxitems;
        }

        public List<HTProcessLogItem> LogItems { get; internal set; } = new List<HTProcessLogItem>();

        public void Clear(bool resetRollOverCount=true)
        {
            this.Size = 0;
            this.LogItems.Clear();
            if (resetRollOverCount)
            {
                this.RollOverCount = 0;
            }
        }
        public void Add(string value)
        {
            // A full log with rollover on discards every entry, not just the oldest one. With
            // MaxItems 100, the 101st Add leaves a list of one item and RollOverCount at 1.
            if (Count() >= MaxItems)
            {
                if (RollOverOnMaxItems)
                {
                    this.RollOverCount = this.RollOverCount + 1;
                    // Passing false keeps the tally, so RollOverCount records how many times the
                    // log has wrapped since the last full Clear.
                    Clear(false);
                }
                else
                {
                    return;
                }
            }
            HTProcessLogItem oNewItem = new HTProcessLogItem(value);
            this.LogItems.Add(oNewItem);
            this.Size = this.Size + 8 + value.Length;

        }

        internal void Add(HTProcessLogItem value)
        {
            if (Count() >= MaxItems)
            {
                if (RollOverOnMaxItems)
                {
                    this.RollOverCount = this.RollOverCount + 1;
                    Clear(false);
                }
                else
                {
                    return;
                }
            }
            // A new item is built from the source item's value and its original LoggedAt, so
            // merged entries show when they were first logged, not when they were merged.
            HTProcessLogItem oNewItem = new HTProcessLogItem(value.Value, value.LoggedAt);
            this.LogItems.Add(oNewItem);
            this.Size = this.Size + 8 + oNewItem.Value.Length;
        }

        public void Add(HTProcessLog processLog)
        {
            // An exception during the merge stops it without notice; items already copied stay.
            // Items arriving from the source can trigger rollover in this log.
            try
            {
                int max = processLog.Count();
                for (int i = 0; i < max; i++)
                {
                    HTProcessLogItem oItem = processLog.LogItems[i];
                    this.Add(oItem);
                }

            }
            catch { }
        }

        public override string ToString()
        {
            try
            {

                StringBuilder sBuilder = new StringBuilder("");

                string nl;
                if (IncludeNewLineInToString)
                {
                    nl = Environment.NewLine;
                }
                else {
                    nl = "";
                }
                
                for (int i = 0; i < LogItems.Count; i++)
                {
                    HTProcessLogItem oItem = LogItems[i];
                    if (IncludeDatesInToString)
                    {
                        // An empty DateTimeFormatString uses 12-hour time with milliseconds and
                        // the AM/PM designator. A format that makes ToString throw falls back to
                        // the same pattern in the catch below.
                        string oFormat = DateTimeFormatString;
                        string s = "";
                        if (oFormat.Length == 0)
                        {
                            oFormat = "hh:mm:ss.fff tt";
                        }
                        try
                        {
                            s = oItem.LoggedAt.ToString(oFormat);
                        }
                        catch
                        {
                            oFormat = "hh:mm:ss.fff tt";
                            s = oItem.LoggedAt.ToString(oFormat);
                        }
                        // Each line carries two renderings of the time, the formatted stamp and
                        // then the culture's long time string, followed by " - " and the entry
                        // text.
                        sBuilder.Append(s + " " + oItem.LoggedAt.ToLongTimeString() + " - " + oItem.Value + nl);
                    }
                    else
                    {
                        sBuilder.Append(oItem.Value + nl);
                    }
                }

                return sBuilder.ToString();
            }
            catch 
            { 
                // Any failure while building the text yields an empty string instead of a partial
                // log.
                return "";
            }
        }

        public int Count()
        {
            return this.LogItems.Count;
        }
    }

    /// <summary>
    /// The public constructor stamps the item with local DateTime.Now. The internal constructor and
    /// Copy keep a timestamp given to them, which lets merged logs preserve the original times.
    /// </summary>
    public class HTProcessLogItem
    {
        public string Value { get; set; } = "";
        public DateTime LoggedAt { get; set; }

        public HTProcessLogItem(string value)
        {
            this.Value = value;
            this.LoggedAt = DateTime.Now;
        }

        internal HTProcessLogItem(string value, DateTime loggedAt)
        {
            this.Value = value;
            this.LoggedAt = loggedAt;
        }

        public HTProcessLogItem Copy()
        {
            return new HTProcessLogItem(this.Value,this.LoggedAt);
        }
    }
}
