/*
 * Collects find-and-replace pairs in insertion order; VBFunctions.Replace walks Items in that
 * order, each replacement running on the result of the one before, so a later pair can match text
 * an earlier pair inserted.
 */
using System.Collections.Generic;

namespace UltraPortSQLObjects
{
    internal class VBReplaceItems
    {
        public List<VBReplaceItem> Items { get; set; } = new List<VBReplaceItem>();
        public void Add(VBReplaceItem item)
        {
            Items.Add(item);
        }
        public void Add(string findStr, string replaceStr)
        {
            VBReplaceItem item = new VBReplaceItem(findStr, replaceStr);
            Items.Add(item);
        }

        public VBReplaceItems()
        {

        }
        public VBReplaceItems(VBReplaceItem item)
        {
            Add(item);
        }
        public VBReplaceItems(string findStr, string replaceStr)
        {
            Add(findStr, replaceStr);
        }

    }
}
