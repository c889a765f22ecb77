using System.Drawing;

namespace Telmevio.Common
{
    /// <summary>A text read from a region of a page.</summary>
    public class TelmevioOcr
    {
        public string Language { get; set; }
        public OcrRegion Region { get; set; }
        public string Value { get; set; }
    }

    /// <summary>A rectangle of a page in 300-dpi pixels, origin top left.</summary>
    public class OcrRegion
    {
        private readonly Rectangle _bounds;

        public OcrRegion(Rectangle bounds)
        {
            _bounds = bounds;
        }

        public Rectangle GetBoundingBox()
        {
            return _bounds;
        }
    }
}
