namespace Telmevio.Common
{
    /// <summary>One file on disk, as exported from or handed to the archive.</summary>
    public class TelmevioFile
    {
        public string Path { get; set; }
    }
}
