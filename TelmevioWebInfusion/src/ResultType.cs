/*
 * Dialog outcomes; helper process exit codes are cast directly to these values.
 */
namespace Telmevio.WebInfusion
{
    public enum ResultType
    {
        Completed = 0,
        Error = 1,
        Canceled = 2, 
        Unknown
    }
}
