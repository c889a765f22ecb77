// Stand-in for the Vintasoft OCR engine: recognition hands on to Debian's tesseract.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace Vintasoft.Imaging.Ocr
{
    public enum OcrLanguage { English, German }

    public enum OcrObjectType { Page, Paragraph, TextLine, Word, Symbol }

    public class RecognitionRegion
    {
        public RecognitionRegion(RegionOfInterest region, OcrLanguage language)
        {
            Region = region;
            Language = language;
        }

        public RegionOfInterest Region { get; }
        public OcrLanguage Language { get; }
    }

    public class OcrEngineSettings
    {
        public OcrEngineSettings(OcrLanguage language)
        {
            Language = language;
        }

        public OcrLanguage Language { get; }
    }

    public class OcrObject
    {
        public string Text { get; internal set; }
    }

    public class OcrPage
    {
        private readonly List<OcrObject> _words;

        internal OcrPage(List<OcrObject> words)
        {
            _words = words;
        }

        /// <summary>The recognised words; other object types are not told apart here.</summary>
        public OcrObject[] GetObjects(OcrObjectType type)
        {
            return _words.ToArray();
        }
    }
}

namespace Vintasoft.Imaging.Ocr.Tesseract
{
    public class TesseractOcr : IDisposable
    {
        private readonly Dictionary<string, string> _variables = new Dictionary<string, string>();
        private OcrEngineSettings _settings;

        /// <summary>
        /// The directory argument is ignored: this stub runs the tesseract program found on the
        /// path, while the Vintasoft engine loads the Tesseract libraries from the given directory.
        /// </summary>
        public TesseractOcr(string dllDirectory)
        {
        }

        public RegionOfInterest RecognitionRegion { get; set; }

        public void Init(OcrEngineSettings settings)
        {
            _settings = settings;
        }

        public bool SetVariable(string name, string value)
        {
            _variables[name] = value;
            return true;
        }

        /// <summary>Runs tesseract on the recognition region of the image and returns its words.</summary>
        public OcrPage Recognize(VintasoftImage image)
        {
            if (_settings == null)
                throw new InvalidOperationException("The OCR engine is not initialised.");
            string input = Path.Combine(Path.GetTempPath(), "ocr-" + Guid.NewGuid().ToString("N") + ".png");
            try
            {
                var area = RecognitionRegion == null ? new Rectangle(0, 0, image.Width, image.Height)
                    : Rectangle.Intersect(RecognitionRegion.ToRectangle(), new Rectangle(0, 0, image.Width, image.Height));
                using (var crop = image.Bitmap.Clone(area, PixelFormat.Format24bppRgb))
                {
                    crop.SetResolution(image.Bitmap.HorizontalResolution, image.Bitmap.VerticalResolution);
                    crop.Save(input, ImageFormat.Png);
                }
                string language = _settings.Language == OcrLanguage.German ? "deu" : "eng";
                string variables = string.Concat(_variables.Select(v => $" -c {v.Key}={v.Value}"));
                var tesseract = Process.Start(new ProcessStartInfo("tesseract", $"\"{input}\" stdout -l {language} --psm 6{variables} tsv")
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                });
                string tsv = tesseract.StandardOutput.ReadToEnd();
                string errors = tesseract.StandardError.ReadToEnd();
                tesseract.WaitForExit();
                if (tesseract.ExitCode != 0)
                    throw new InvalidOperationException("tesseract failed: " + errors);
                // Word rows are level 5; their text is the last column.
                var words = tsv.Split('\n').Skip(1).Select(l => l.TrimEnd('\r').Split('\t'))
                    .Where(c => c.Length >= 12 && c[0] == "5" && c[11].Trim() != "")
                    .Select(c => new OcrObject { Text = c[11].Trim() }).ToList();
                return new OcrPage(words);
            }
            finally
            {
                File.Delete(input);
            }
        }

        public void Shutdown()
        {
            _settings = null;
        }

        public void Dispose()
        {
            Shutdown();
        }
    }
}
