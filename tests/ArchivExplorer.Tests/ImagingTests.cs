/*
 * Checks text extraction from a PDF's text layer and from scanned images by OCR, conversion of
 * mixed files into one PDF, the region editor tool, and the extraction base's rule and region
 * helpers. Each test gets its own temp folder. Pdf and Scan write their inputs there, with the
 * text placed inside Region300 at the page's resolution. Regions are given at 300 dpi and
 * recalculated to each image's resolution.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Telmevio.Common;
using Telmevio.Imaging;
using Telmevio.Imaging.Viewer_Visual_Tools;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;
using Vintasoft.Imaging;
using Vintasoft.Imaging.Ocr;
using Vintasoft.Imaging.UI.VisualTools;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>Text extraction, OCR, PDF conversion and the region editor, on files the tests make.</summary>
    public class ImagingTests : IDisposable
    {
        // The text stands 1 inch from the left and 2 inches from the top of the page.
        private static readonly Rectangle Region300 = new Rectangle(250, 500, 1500, 250);
        /// <summary>
        /// A fresh GUID-named folder per instance keeps the tests' files apart, and Dispose deletes
        /// it with everything in it.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "img-" + Guid.NewGuid().ToString("N"));

        public ImagingTests()
        {
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }

        /// <summary>A PDF with one text per page at the region.</summary>
        private string Pdf(params string[] texts)
        {
            var builder = new PdfDocumentBuilder();
            var font = builder.AddStandard14Font(Standard14Font.Helvetica);
            // Pages are Letter size, 612 by 792 points. The baseline is 792 - 144 - 24 = 624
            // points up from the bottom, so the 24-point text's top is 2 inches (144 points) below
            // the top edge and 72 points, one inch, from the left. At 300 dpi that is x 300 and y
            // 600, inside Region300.
            foreach (var text in texts)
                builder.AddPage(612, 792).AddText(text, 24, new PdfPoint(72, 792 - 144 - 24), font);
            string path = Path.Combine(_folder, Guid.NewGuid().ToString("N") + ".pdf");
            File.WriteAllBytes(path, builder.Build());
            return path;
        }

        /// <summary>A scan at the given resolution with the text at the region.</summary>
        private string Scan(string text, float dpi = 300)
        {
            string path = Path.Combine(_folder, Guid.NewGuid().ToString("N") + ".png");
            // The bitmap is 8.5 by 4 inches at the given dpi, which is 2550 by 1200 pixels at 300.
            // The 28-point font is 28 * dpi / 72 pixels, and the text is drawn 1 inch in and 2
            // inches down.
            using (var bitmap = new Bitmap((int)(8.5 * dpi), (int)(4 * dpi)))
            using (var g = Graphics.FromImage(bitmap))
            using (var font = new Font("DejaVu Sans", 28 * dpi / 72f, GraphicsUnit.Pixel))
            {
                bitmap.SetResolution(dpi, dpi);
                g.Clear(Color.White);
                g.DrawString(text, font, Brushes.Black, dpi, 2 * dpi);
                using (var image = new VintasoftImage(Png(bitmap)))
                using (var file = File.Create(path))
                    WithResolution(image, bitmap).GetAsStream().CopyTo(file);
            }
            return path;
        }

        private static MemoryStream Png(Bitmap bitmap)
        {
            var stream = new MemoryStream();
            bitmap.Save(stream, ImageFormat.Png);
            // The stream is rewound so the reader starts at the PNG header, not where Save
            // stopped.
            stream.Position = 0;
            return stream;
        }

        /// <summary>A scanner writes its resolution into the file; System.Drawing here does not, so the image gets it.</summary>
        private static VintasoftImage WithResolution(VintasoftImage image, Bitmap source)
        {
            // The image's non-public Bitmap property is fetched by reflection and given the
            // source's resolution. The same image is returned.
            var bitmap = (Bitmap)typeof(VintasoftImage).GetProperty("Bitmap", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(image);
            bitmap.SetResolution(source.HorizontalResolution, source.VerticalResolution);
            return image;
        }

        private static TelmevioOcr At(Rectangle region) => new TelmevioOcr { Region = new OcrRegion(region) };

        [Fact]
        public void PdfTextLayerIsReadInsideTheRegion()
        {
            var extraction = TextExtractionFactory.CreateNew(OcrMode.PdfTextExtraction);
            string pdf = Pdf("Invoice 4711", "Invoice 4712", "Delivery 9");
            // Only page 1 has text inside the region, so that page's text is returned.
            Assert.Equal("Invoice 4711", extraction.GetTextFromRegion(new TelmevioFile { Path = pdf }, Region300));
            using (var stream = File.OpenRead(pdf))
                Assert.Equal("Invoice 4711", extraction.GetTextFromRegion(stream, Region300));
            // This region starts at y 1500, which is 5 inches down at 300 dpi, where the pages
            // have no text, so it reads empty.
            Assert.Equal("", extraction.GetTextFromRegion(new TelmevioFile { Path = pdf }, new Rectangle(0, 1500, 500, 200)));
            var pages = extraction.GetPagesMatchingText(new TelmevioFile { Path = pdf }, At(Region300), "invoice", MatchRule.Contains | MatchRule.IgnoreCase, null, out var values);
            Assert.Equal(new[] { 0, 1 }, pages);
            Assert.Equal(new[] { "Invoice 4711", "Invoice 4712" }, values.Select(v => v.Value));
            pages = extraction.GetPagesMatchingText(new TelmevioFile { Path = pdf }, At(Region300), null, MatchRule.ApplyFilter | MatchRule.ValueChanged, "[A-Za-z]+", out values);
            // Traced: the filter reduces the three texts to Invoice, Invoice and Delivery.
            // ValueChanged keeps page 0, skips page 1 because its value repeats, and keeps page 2.
            Assert.Equal(new[] { 0, 2 }, pages);
        }

        [Fact]
        public void ScannedImagesAreReadByTesseract()
        {
            var ocr = TextExtractionFactory.CreateNew(OcrMode.VintasoftOcr);
            ocr.Settings = new VintasoftOcr.VintasoftOcrSettings { OcrLanguage = OcrLanguage.English, ResizeRegion = true, CharacterWhitelist = "Invoice0123456789" };
            // The whitelist has no space, so Invoice 4711 is read as Invoice4711.
            Assert.Equal("Invoice4711", ocr.GetTextFromRegion(new TelmevioFile { Path = Scan("Invoice 4711") }, Region300));
            // A 150-dpi scan: the 300-dpi region is recalculated to the image.
            var pages = ocr.GetPagesMatchingText(new TelmevioFile { Path = Scan("Invoice 4711", 150) }, At(Region300), "Invoice4711", MatchRule.Exact, null, out var values);
            Assert.Equal(new[] { 0 }, pages);
        }

        [Fact]
        public void ConvertToPdfKeepsEveryPageInOrder()
        {
            string target = Path.Combine(_folder, "all.pdf");
            Converter.ConvertToPdf(new List<TelmevioFile> { new TelmevioFile { Path = Scan("Scan", 100) }, new TelmevioFile { Path = Pdf("One", "Two") } }, target, false);
            using (var pdf = UglyToad.PdfPig.PdfDocument.Open(target))
            {
                // One page comes from the scan and two from the PDF, in the order the files are
                // given.
                Assert.Equal(3, pdf.NumberOfPages);
                // The scan is 850 pixels wide at 100 dpi, which is 8.5 inches, or 612 points at 72
                // points per inch.
                Assert.Equal(612, pdf.GetPage(1).Width, 0);
                Assert.Equal("Two", pdf.GetPage(3).Text);
            }
        }

        [Fact]
        public void RegionEditorRaisesItsEvents()
        {
            var tool = new RecognitionRegionEditorTool();
            var viewer = new ImageViewer { VisualTool = tool };
            int changed = 0, deleted = 0;
            tool.CurrentRegionChanged += (s, e) => changed++;
            tool.CurrentRegionDeleted += (s, e) => deleted++;
            // Calls Control's protected mouse and key handlers on the viewer by reflection, so the
            // tool gets input without a real user.
            Action<string, object> raise = (name, args) => typeof(Control).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(viewer, new[] { args });
            raise("OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0));
            raise("OnMouseMove", new MouseEventArgs(MouseButtons.Left, 0, 110, 60, 0));
            raise("OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 110, 60, 0));
            // Dragging from (10,10) to (110,60) draws a 100 by 50 region and raises one change.
            Assert.Equal((1, 100, 50), (changed, tool.CurrentRegion.Region.Width, tool.CurrentRegion.Region.Height));
            var kept = new RecognitionRegion(new RegionOfInterest(200, 200, 50, 50), OcrLanguage.English);
            tool.Regions = new[] { kept };
            raise("OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 210, 210, 0));
            raise("OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 210, 210, 0));
            // The click at (210,210) falls inside the kept region, which spans 200 to 250, so that
            // same object becomes the current region instead of a new one.
            Assert.Same(kept, tool.CurrentRegion);
            raise("OnKeyDown", new KeyEventArgs(Keys.Delete));
            Assert.Equal((2, 1), (changed, deleted));
        }

        /// <summary>The rule and region helpers of the extraction base.</summary>
        private class Rules : TextExtraction
        {
            /// <summary>
            /// Exposes the base class's protected ValidateRule and RecalcRegion to the tests.
            /// </summary>
            public bool Check(string value, string match, MatchRule rule, string regex = null) => ValidateRule(value, match, rule, regex);
            public Rectangle Recalc(Rectangle region, float dpi)
            {
                using (var bitmap = new Bitmap(10, 10))
                {
                    bitmap.SetResolution(dpi, dpi);
                    var image = WithResolution(new VintasoftImage(Png(bitmap)), bitmap);
                    var roi = RecalcRegion(new RecognitionRegion(new RegionOfInterest(region), OcrLanguage.English), image).Region;
                    return new Rectangle(roi.X, roi.Y, roi.Width, roi.Height);
                }
            }
        }

        /// <summary>
        /// Traced: None accepts any non-empty value, and a blank value counts as Empty. re42
        /// matches Re 42 only when whitespace is ignored as well as case. Contains finds 42 in
        /// Invoice 42, and the [0-9]+ filter cuts Invoice 42 down to 42 before the exact match.
        /// </summary>
        [Theory]
        [InlineData("", "x", MatchRule.None, false)]
        [InlineData("abc", "x", MatchRule.None, true)]
        [InlineData(" ", "x", MatchRule.Empty, true)]
        [InlineData("Re 42", "re42", MatchRule.Exact | MatchRule.IgnoreCase | MatchRule.IgnoreWhitespaces, true)]
        [InlineData("Re 42", "re42", MatchRule.Exact | MatchRule.IgnoreCase, false)]
        [InlineData("Invoice 42", "42", MatchRule.Contains, true)]
        [InlineData("Invoice 42", "42", MatchRule.Exact | MatchRule.ApplyFilter, true, "[0-9]+")]
        public void RuleCombinations(string value, string match, MatchRule rule, bool expected, string regex = null)
        {
            Assert.Equal(expected, new Rules().Check(value, match, rule, regex));
        }

        [Fact]
        public void RegionsAreRecalculatedFrom300Dpi()
        {
            // 150 dpi is half of 300, so each coordinate halves: (100, 200, 300, 50) becomes (50,
            // 100, 150, 25).
            Assert.Equal(new Rectangle(50, 100, 150, 25), new Rules().Recalc(new Rectangle(100, 200, 300, 50), 150));
        }
    }
}
