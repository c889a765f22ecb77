// Stand-in for the Vintasoft PDF reader: documents, pages and their text layer, read by PdfPig.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using Vintasoft.Imaging.Pdf.Content.TextExtraction;
using Vintasoft.Imaging.Pdf.Tree;
using Pig = UglyToad.PdfPig;

namespace Vintasoft.Imaging.Pdf
{
    public enum PdfFormat { Pdf_16 }

    public class PdfDocument : IDisposable
    {
        private readonly Pig.PdfDocument _document;

        public PdfDocument(string fileName, FileMode mode, FileAccess access, PdfFormat format)
        {
            _document = Pig.PdfDocument.Open(fileName);
            Pages = Enumerable.Range(1, _document.NumberOfPages).Select(n => new PdfPage(_document.GetPage(n))).ToList();
        }

        public IList<PdfPage> Pages { get; }

        public void Dispose()
        {
            _document.Dispose();
        }
    }
}

namespace Vintasoft.Imaging.Pdf.Tree
{
    public class PdfPage
    {
        private readonly Pig.Content.Page _page;

        internal PdfPage(Pig.Content.Page page)
        {
            _page = page;
        }

        /// <summary>The page units: 72 per inch.</summary>
        public Resolution DefaultResolution => new Resolution(72, 72);

        /// <summary>From page space (points, origin bottom left) to image space (pixels, origin top left).</summary>
        public Matrix GetTrasformFromPageSpaceToImageSpace(Resolution resolution)
        {
            float sx = (float)(resolution.Horizontal / 72), sy = (float)(resolution.Vertical / 72);
            return new Matrix(sx, 0, 0, -sy, 0, (float)_page.Height * sy);
        }

        public TextRegion TextRegion
        {
            get
            {
                var words = _page.GetWords().ToList();
                return words.Count == 0 ? null : new TextRegion(words);
            }
        }
    }
}

namespace Vintasoft.Imaging.Pdf.Content.TextExtraction
{
    public enum PdfTextSelectionMode { Flow, Rectangle }

    /// <summary>Words of a page's text layer.</summary>
    public class TextRegion
    {
        private readonly List<Pig.Content.Word> _words;

        internal TextRegion(List<Pig.Content.Word> words)
        {
            _words = words;
        }

        /// <summary>The words whose middle lies in the rectangle (page space); null when there are none.</summary>
        public TextRegion GetSubregion(RectangleF rect, PdfTextSelectionMode mode)
        {
            var inside = _words.Where(w => rect.Contains((float)w.BoundingBox.Centroid.X, (float)w.BoundingBox.Centroid.Y)).ToList();
            return inside.Count == 0 ? null : new TextRegion(inside);
        }

        /// <summary>The words in reading order: lines from the top, words from the left.</summary>
        public string TextContent => string.Join(Environment.NewLine, _words
            .GroupBy(w => Math.Round(w.BoundingBox.Bottom / 2))
            .OrderByDescending(line => line.Key)
            .Select(line => string.Join(" ", line.OrderBy(w => w.BoundingBox.Left).Select(w => w.Text))));
    }
}
