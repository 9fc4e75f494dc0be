/*
 * Extends the exception event argument with a batch position, a batch count, a pass number and
 * free text. The internal constructor sets all four; the public constructor leaves the numbers at
 * zero and the text empty.
 */
namespace UltraPortMySQLOdbcObjects
{
    public class HTTrainingEventArg : HTExceptionEventArg
    {
        public string AdditionalInfo { get; internal set; } = "";

        public HTTrainingEventArg() : base()
        {
        }

        internal HTTrainingEventArg(int mNumber, int mCount, int pNumber, string addl) : base()
        {
            this.BatchIndex = mNumber;
            this.BatchCount = mCount;
            this.PassNumber = pNumber;
            this.AdditionalInfo = addl;
        }

        public int BatchIndex { get; internal set; }
        public int BatchCount { get; internal set; }
        public int PassNumber { get; internal set; }
    }
}
