// Stand-in for the Vintasoft imaging SDK: the members the Telmevio imaging and dialog code calls.
// Licence registration has nothing to register here and does nothing.
using System.Drawing;
using System.Windows.Forms;

namespace Vintasoft.Imaging
{
    public static class ImagingGlobalSettings
    {
        public static string ServerName => System.Environment.MachineName;

        public static void RegisterImaging(string user, string email, string key) { }
        public static void RegisterPdfReader(string key) { }
        public static void RegisterPdfWriter(string key) { }
        public static void RegisterOcr(string key) { }
        public static void RegisterDocCleanup(string key) { }
    }
}

namespace Vintasoft.Imaging.UI
{
    /// <summary>How a thumbnail is drawn in one of its states.</summary>
    public class ThumbnailAppearance
    {
        public Color BackColor { get; set; }
        public Color BorderColor { get; set; }
        public ButtonBorderStyle BorderStyle { get; set; }
        public int BorderWidth { get; set; }
    }

    public enum ThumbnailFlowStyle { WrappedRows, SingleHorizontalRow, SingleVerticalColumn }
}
