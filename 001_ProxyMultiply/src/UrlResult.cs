namespace Proxy_Multiply
{
    public class UrlResult
    {
        public uint Good;
        public uint Bad;

        public UrlResult(uint good, uint bad)
        {
            Good = good;
            Bad = bad;
        }

        public ushort GetGoodPercentage()
        {
            var total = Good + Bad;

            // Nothing counted yet reports zero rather than dividing by zero.
            if (total == 0) return 0;

            // Good becomes a double before dividing, so 1 good and 2 bad gives 33.33, rounded to
            // 33.
            return (ushort) System.Math.Round((double) Good/total*100);
        }
    }
}
