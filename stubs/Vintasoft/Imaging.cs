// Stand-in for the Vintasoft imaging SDK: the members the Telmevio imaging and dialog code calls.
// Images are System.Drawing bitmaps; PDF pages are rendered by Debian's ghostscript. Licence
// registration has nothing to register here and does nothing.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Vintasoft.Imaging.Codecs.Decoders;

namespace Vintasoft.Imaging
{
    public static class ImagingGlobalSettings
    {
        public static string ServerName => Environment.MachineName;

        public static void RegisterImaging(string user, string email, string key) { }
        public static void RegisterPdfReader(string key) { }
        public static void RegisterPdfWriter(string key) { }
        public static void RegisterOcr(string key) { }
        public static void RegisterDocCleanup(string key) { }
    }

    public class Resolution
    {
        public Resolution(double horizontal, double vertical)
        {
            Horizontal = horizontal;
            Vertical = vertical;
        }

        public double Horizontal { get; }
        public double Vertical { get; }
    }

    public class RegionOfInterest
    {
        public RegionOfInterest(Rectangle rectangle) : this(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height)
        {
        }

        public RegionOfInterest(int x, int y, int width, int height)
        {
            X = x;
            Y = y;
            Width = width;
            Height = height;
        }

        public int X { get; }
        public int Y { get; }
        public int Width { get; }
        public int Height { get; }

        internal Rectangle ToRectangle() => new Rectangle(X, Y, Width, Height);
    }

    /// <summary>One page as a bitmap with its resolution.</summary>
    public class VintasoftImage : IDisposable
    {
        internal VintasoftImage(Bitmap bitmap)
        {
            Bitmap = bitmap;
        }

        public VintasoftImage(Stream stream) : this(new Bitmap(stream))
        {
        }

        internal Bitmap Bitmap { get; private set; }
        public Resolution Resolution => new Resolution(Bitmap.HorizontalResolution, Bitmap.VerticalResolution);
        /// <summary>
        /// Nothing in this stub reads this setting, so the resolution and smoothing it carries
        /// change no output; the Vintasoft SDK uses rendering settings when it renders vector pages
        /// such as PDF.
        /// </summary>
        public RenderingSettings RenderingSettings { get; set; }
        public int Width => Bitmap?.Width ?? 0;
        public int Height => Bitmap?.Height ?? 0;

        /// <summary>The page as a PNG that keeps its resolution (a pHYs chunk, which System.Drawing leaves out here).</summary>
        public Stream GetAsStream()
        {
            var png = new MemoryStream();
            Bitmap.Save(png, ImageFormat.Png);
            var bytes = png.ToArray();
            var phys = new MemoryStream();
            var writer = new BinaryWriter(phys);
            Action<uint> bigEndian = value => writer.Write(new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value });
            var data = new List<byte>(System.Text.Encoding.ASCII.GetBytes("pHYs"));
            foreach (var dpi in new[] { Bitmap.HorizontalResolution, Bitmap.VerticalResolution })
            {
                uint perMeter = (uint)Math.Round(dpi / 0.0254);
                data.AddRange(new[] { (byte)(perMeter >> 24), (byte)(perMeter >> 16), (byte)(perMeter >> 8), (byte)perMeter });
            }
            data.Add(1);
            bigEndian(9);
            writer.Write(data.ToArray());
            bigEndian(Crc32(data));
            // The chunk goes right after the 8-byte signature and the 25-byte IHDR chunk.
            var stream = new MemoryStream();
            stream.Write(bytes, 0, 33);
            phys.WriteTo(stream);
            stream.Write(bytes, 33, bytes.Length - 33);
            stream.Position = 0;
            return stream;
        }

        private static uint Crc32(IEnumerable<byte> data)
        {
            uint crc = 0xFFFFFFFF;
            foreach (byte b in data)
            {
                crc ^= b;
                for (int k = 0; k < 8; k++)
                    crc = (crc & 1) != 0 ? 0xEDB88320 ^ (crc >> 1) : crc >> 1;
            }
            return ~crc;
        }

        public void Dispose()
        {
            Bitmap?.Dispose();
            Bitmap = null;
        }
    }

    /// <summary>The pages of image and PDF files: every frame of a TIFF, every page of a PDF.</summary>
    public class ImageCollection : List<VintasoftImage>, IDisposable
    {
        /// <summary>
        /// PDF pages are always rendered at this fixed resolution, whatever rendering settings were
        /// set on the collection or its images.
        /// </summary>
        private const int PdfRenderingResolution = 300;

        public void Add(string fileName)
        {
            if (Path.GetExtension(fileName).Equals(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                AddPdf(fileName);
                return;
            }
            using (var image = Image.FromFile(fileName))
            {
                int frames = image.GetFrameCount(FrameDimension.Page);
                for (int i = 0; i < frames; i++)
                {
                    image.SelectActiveFrame(FrameDimension.Page, i);
                    var page = new Bitmap(image);
                    // A file without a resolution is taken as 96 dpi, the screen's.
                    page.SetResolution(image.HorizontalResolution > 0 ? image.HorizontalResolution : 96, image.VerticalResolution > 0 ? image.VerticalResolution : 96);
                    Add(new VintasoftImage(page));
                }
            }
        }

        private void AddPdf(string fileName)
        {
            string folder = Path.Combine(Path.GetTempPath(), "vintasoft-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                var gs = Process.Start(new ProcessStartInfo("gs", $"-q -dNOPAUSE -dBATCH -dSAFER -sDEVICE=png16m -r{PdfRenderingResolution} -sOutputFile=\"{Path.Combine(folder, "page%04d.png")}\" \"{fileName}\"")
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                });
                gs.StandardOutput.ReadToEnd();
                string errors = gs.StandardError.ReadToEnd();
                gs.WaitForExit();
                var pages = Directory.GetFiles(folder, "page*.png").OrderBy(f => f).ToList();
                if (gs.ExitCode != 0 || pages.Count == 0)
                    throw new InvalidDataException("The PDF cannot be rendered: " + errors);
                foreach (var page in pages)
                    using (var stream = new MemoryStream(File.ReadAllBytes(page)))
                        Add(new VintasoftImage(new Bitmap(stream)));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        public void SetRenderingSettings(RenderingSettings settings)
        {
            foreach (var image in this)
                image.RenderingSettings = settings;
        }

        public void ClearAndDisposeItems()
        {
            foreach (var image in this)
                image.Dispose();
            Clear();
        }

        public void Dispose()
        {
            ClearAndDisposeItems();
        }
    }

    public class PointFAffineTransform
    {
        internal Matrix Matrix { get; private set; }

        public static PointFAffineTransform FromMatrix(Matrix matrix)
        {
            return new PointFAffineTransform { Matrix = matrix.Clone() };
        }
    }
}

namespace Vintasoft.Imaging.Utils
{
    public static class GraphicsUtils
    {
        /// <summary>The bounds of the rectangle's corners after the transform.</summary>
        public static RectangleF TransformRect(RectangleF rect, PointFAffineTransform transform)
        {
            var corners = new[] { new PointF(rect.Left, rect.Top), new PointF(rect.Right, rect.Top), new PointF(rect.Left, rect.Bottom), new PointF(rect.Right, rect.Bottom) };
            transform.Matrix.TransformPoints(corners);
            float left = corners.Min(p => p.X), top = corners.Min(p => p.Y);
            return new RectangleF(left, top, corners.Max(p => p.X) - left, corners.Max(p => p.Y) - top);
        }
    }
}

namespace Vintasoft.Imaging.Codecs.Decoders
{
    public class RenderingSettings
    {
        public RenderingSettings(float horizontalResolution, float verticalResolution, InterpolationMode interpolationMode, SmoothingMode smoothingMode)
        {
            Resolution = new Resolution(horizontalResolution, verticalResolution);
            InterpolationMode = interpolationMode;
            SmoothingMode = smoothingMode;
        }

        public Resolution Resolution { get; }
        public InterpolationMode InterpolationMode { get; }
        public SmoothingMode SmoothingMode { get; }
    }
}

namespace Vintasoft.Barcode
{
    /// <summary>The barcode namespace the text extraction imports; nothing of it is used.</summary>
    internal static class BarcodeNamespace
    {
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
