namespace Telmevio.WebInfusion
{
    public enum ResultType
    {
        Completed = 0,
        Error = 1,
        Canceled = 2, 
        /// <summary>
        /// Has no explicit value, so it is 3.
        /// </summary>
        Unknown,

        // The names WebInfusion.exe (StoreViewDialog) returns, with the meaning its caller reads.
        Complete = Completed,
        Cancelled = Canceled,
        Aborted = Error
    }
}
