/*
 * Holds one find-and-replace pair that VBFunctions.Replace hands straight to string.Replace.
 */
namespace UltraPortSQLObjects
{
    internal class VBReplaceItem
    {
        public string FindStr { get; set; } = "";
        public string ReplaceStr { get; set; } = "";
        public VBReplaceItem(string findStr, string replaceStr)
        {
            FindStr = findStr;
            ReplaceStr = replaceStr;
        }
        /// <summary>
        /// Builds a new item with the same two strings, so later property sets on one item leave
        /// the other unchanged.
        /// </summary>
        public VBReplaceItem Copy()
        {
            VBReplaceItem copyOfMe = new VBReplaceItem(FindStr, ReplaceStr);
            return copyOfMe;
        }
    }
}
