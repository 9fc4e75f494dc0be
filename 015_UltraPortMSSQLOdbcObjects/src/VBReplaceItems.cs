/*
 * Collects find-and-replace pairs in an ordered list, taking either ready VBReplaceItem objects or
 * two strings wrapped into one, and the non-empty constructors seed the list with a single entry.
 */
using System.Collections.Generic;

namespace UltraPortMSSQLOdbcObjects
{
    class VBReplaceItems
    {
        /// <summary>
        /// Entries keep insertion order, and duplicates are stored as given.
        /// </summary>
        public List<VBReplaceItem> Items { get; set; } = new List<VBReplaceItem>();
        public void Add( VBReplaceItem item)
        {
            Items.Add(item);
        }
        public void Add(string findStr, string replaceStr )
        {
            var item = new VBReplaceItem( findStr, replaceStr );
            Items.Add(item );
        }
        public VBReplaceItems()
        {

        }
        public VBReplaceItems(VBReplaceItem item)
        {
            Add(item);
        }
        public VBReplaceItems(string findStr, string replaceStr )
        {
            Add(findStr, replaceStr);
        }
    }
}
