using Telmevio.Common;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Vintasoft.Imaging.Pdf;
using Vintasoft.Imaging.Pdf.Content.TextExtraction;
using Vintasoft.Imaging.Pdf.Tree;
using Vintasoft.Imaging.Utils;

namespace Telmevio.Imaging
{
	/// <summary>
	/// Extracts text from PDF documents. Only usefull for PDF, if
	/// embedded text exists.
	/// </summary>
	public class PdfTextExtraction : TextExtraction, ITextExtraction
	{
		#region Fields

		/// <summary>
		/// Set only through Settings; never assigned when Settings has not been set, so the getter
		/// then returns null.
		/// </summary>
		private PdfTextExtractionSettings _settings;

		#endregion Fields

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="PdfTextExtraction"/> class.
		/// </summary>
		public PdfTextExtraction()
		{
		}
		#endregion Constructor

		#region Methods

		/// <summary>
		/// Gets the text offset by the specified rectangle.
		/// </summary>
		/// <param name="file">The file.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		public string GetTextFromRegion(TelmevioFile file, Rectangle rect)
		{
			// A missing file or null file yields an empty string rather than an exception.
			if (file == null || !File.Exists(file.Path))
				return String.Empty;

			try
			{
				// Opened read-only, so the source file on disk is never modified.
				using (var doc = new PdfDocument(file.Path, FileMode.Open, FileAccess.Read, PdfFormat.Pdf_16))
				{
					// Thrown here so the catch below logs it; only the first page is read by this
					// overload.
					if (doc.Pages.Count == 0) throw new Exception("Document does not contain pages.");
					return GetTextFromRegion(doc.Pages[0], rect);
				}
			}
			catch (Exception ex)
			{
				// Every failure while opening or reading is logged and turned into an empty
				// result.
				Log.Error("Cannot extract textual information from file. Reason: " + ex.Message, ex);
			}

			return String.Empty;
		}

		/// <summary>
		/// Gets the text from region.
		/// </summary>
		/// <param name="page">The page.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		private string GetTextFromRegion(PdfPage page, Rectangle rect)
		{
			try
			{
				// The page's default resolution is used to map page space into image space.
				var resH = page.DefaultResolution.Horizontal;
				var resV = page.DefaultResolution.Vertical;

				// A resolution below 1 would collapse the rectangle to nothing, so 96 DPI is used
				// instead.
				if (resH < 1) resH = 96.0;
				if (resV < 1) resV = 96.0;

				// The incoming rectangle is in 300 DPI pixels. At 72 DPI a rect at X=300 becomes
				// X=72. The cast truncates a fractional resolution.
				var rSource = ResizeRect(new RectangleF(rect.Location, rect.Size), 300, (int)resH);
				var tm = page.GetTrasformFromPageSpaceToImageSpace(new Vintasoft.Imaging.Resolution(resH, resV));
				// Inverting page-to-image gives image-to-page, so the rect ends up in PDF page
				// coordinates.
				tm.Invert();

				var rTarget = GraphicsUtils.TransformRect(rSource, Vintasoft.Imaging.PointFAffineTransform.FromMatrix(tm));
				// Flow mode follows reading order; a page without a text layer yields an empty
				// string.
				return page.TextRegion?.GetSubregion(rTarget, PdfTextSelectionMode.Flow)?.TextContent ?? string.Empty;
			}
			catch (Exception ex)
			{
				Log.Error("Cannot extract textual information from file. Reason: " + ex.Message, ex);
			}

			return string.Empty;
		}

		public string GetTextFromRegion(Stream dataStream, Rectangle rect)
		{
			// The stream is read as a PDF file, as the file overload reads one.
			string file = Path.GetTempFileName();
			try
			{
				using (var target = File.Create(file))
					dataStream.CopyTo(target);
				return GetTextFromRegion(new TelmevioFile { Path = file }, rect);
			}
			finally
			{
				File.Delete(file);
			}
		}

		/// <summary>
		/// Unlike the file overload, a missing file or PDF open failure propagates to the caller.
		/// </summary>
		public List<int> GetPagesMatchingText(TelmevioFile file, TelmevioOcr ocrSettings, string matchValue, MatchRule rule, string regex, out List<TelmevioOcr> matchingOcrs)
		{
			matchingOcrs = new List<TelmevioOcr>();
			var pages = new List<int>();

			using (var doc = new PdfDocument(file.Path, FileMode.Open, FileAccess.Read, PdfFormat.Pdf_16))
			{
				Log.DebugFormat("OCR -> Pages: {0} Rule: {1}", doc.Pages.Count, rule);

				// Holds the value of the last page that was added, not the value of the previous
				// page.
				string lastMatchingValue = null;
				for (int i = 0; i < doc.Pages.Count; i++)
				{
					// The same region's bounding box is applied to every page.
					var value = GetTextFromRegion(doc.Pages[i], ocrSettings.Region.GetBoundingBox());

					//Only apply Regex filter to value
					if (rule.HasFlag(MatchRule.ApplyFilter))
					{
						// The filter runs here and again inside ValidateRule when ApplyFilter is
						// set, so the regex is applied twice on the non-ValueChanged path.
						value = value.FilterByRegex(regex);
						Log.DebugFormat("OCR -> Value after Regex: {0}", value);
					}
					//Only take index 0..index n where the found ocr is different to ocr of index (n-1)
					if (rule.HasFlag(MatchRule.ValueChanged))
					{
						// ValueChanged bypasses ValidateRule and matchValue. A page counts when
						// its non-blank value differs from the last added one. For values A,A,B,A
						// the pages 0, 2 and 3 are added.
						if (!string.IsNullOrWhiteSpace(value) && value != lastMatchingValue)
						{
							lastMatchingValue = value;
							pages.Add(i);
							matchingOcrs.Add(new TelmevioOcr { Language = ocrSettings.Language, Region = ocrSettings.Region, Value = value });
						}
					}
					else if (ValidateRule(value, matchValue, rule, regex))
					{
						pages.Add(i);
						matchingOcrs.Add(new TelmevioOcr { Language = ocrSettings.Language, Region = ocrSettings.Region, Value = value });
					}
				}
			}

			return pages;
		}

		public ITextExtractionSettings Settings
		{
			get
			{
				return this._settings;
			}
			set
			{
				// Only this engine's settings type is accepted; anything else, including null,
				// throws.
				var settings = value as PdfTextExtractionSettings;
				if (settings == null)
					throw new ArgumentException("Settings must be of type PdfTextExtractionSettings.");
				this._settings = settings;
			}
		}

		#endregion Methods

		/// <summary>
		/// Settings for the pdf text extraction
		/// </summary>
		public class PdfTextExtractionSettings : ITextExtractionSettings
		{
			/// <summary>
			/// Gets or sets the instance key.
			/// </summary>
			public string InstanceKey { get; set; }

			/// <summary>
			/// Gets the type of the ocr engine.
			/// </summary>
			public OcrMode OcrMode { get { return OcrMode.PdfTextExtraction; } }
		}
	}
}
