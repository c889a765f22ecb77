using Telmevio.Common;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using Vintasoft.Imaging;
using Vintasoft.Imaging.Ocr;
using Vintasoft.Imaging.Ocr.Tesseract;

namespace Telmevio.Imaging
{
	/// <summary>
	/// OCR with Vintasoft OCR (Tesseract)
	/// </summary>
	public class VintasoftOcr : TextExtraction, ITextExtraction
	{
		#region Fields

		/// <summary>
		/// Must be set through Settings before any GetTextFromRegion call, because it is
		/// dereferenced without a null check.
		/// </summary>
		private VintasoftOcrSettings _settings;
		#endregion Fields

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="VintasoftOcr"/> class.
		/// </summary>
		public VintasoftOcr()
		{
		}
		#endregion Constructor

		#region Methods

		/// <summary>
		/// Gets the text in the specified rect area of the document.
		/// </summary>
		/// <param name="file">The file.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		public string GetTextFromRegion(TelmevioFile file, Rectangle rect)
		{
			if (file == null || !File.Exists(file.Path))
				return string.Empty;

			using (var col = new ImageCollection())
			{
				try
				{
					// A file that cannot be loaded ends in an empty collection and an empty result
					// rather than an exception.
					col.Add(file.Path);
				}
				catch { }
				if (col.Count == 0)
					return string.Empty;
				//octet-stream is raw image data and need to assign the rendering settings
				if (_settings.ResizeRegion)
				{
					// Rendering goes up to at least 300 DPI and never below the image's own
					// resolution, to match the 300 DPI region coordinates.
					var resolution = 300f;
					if (col[0].Resolution.Horizontal > 300)
						resolution = (float)col[0].Resolution.Horizontal;
					col.SetRenderingSettings(new Vintasoft.Imaging.Codecs.Decoders.RenderingSettings(resolution, resolution,
						System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic,
						System.Drawing.Drawing2D.SmoothingMode.None));
				}
				// Only the first page is recognised by this overload.
				var value = GetTextFromRegion(col[0].GetAsStream(), rect);
				col.ClearAndDisposeItems();
				// Items are disposed before the text is returned; the using statement then
				// disposes the collection itself.
				return value.Trim();
			}
		}

		/// <summary>
		/// Gets the text in the specified rect area of the document.
		/// </summary>
		/// <param name="dataStream">The data stream.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		public string GetTextFromRegion(Stream dataStream, Rectangle rect)
		{
			using (VintasoftImage image = Telmevio.Common.Utils.GetFromStream<VintasoftImage>(dataStream))
			{
				//octet-stream is raw image data and need to assign the rendering settings
				if (_settings.ResizeRegion)
				{
					var resolution = 300f;
					if (image.Resolution.Horizontal > 300)
						resolution = (float)image.Resolution.Horizontal;
					image.RenderingSettings = new Vintasoft.Imaging.Codecs.Decoders.RenderingSettings(resolution, resolution,
						System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic,
						System.Drawing.Drawing2D.SmoothingMode.None);
				}
				string text = string.Empty;

				string target = _settings.InstanceKey;
				// Copying happens before the fallback below, so an empty InstanceKey skips copying
				// and Tesseract loads from the assembly directory.
				CopyTesseractFiles(target);

				if (string.IsNullOrWhiteSpace(target))
					target = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

				using (var ocr = new TesseractOcr(target))
				{
					RecognitionRegion region = new RecognitionRegion(new RegionOfInterest(rect), _settings.OcrLanguage);
					if (_settings.ResizeRegion)
						region = RecalcRegion(region, image);

					OcrEngineSettings engineSettings = new OcrEngineSettings(_settings.OcrLanguage);
					ocr.Init(engineSettings);
					ocr.RecognitionRegion = region.Region;

					// An empty whitelist leaves the Tesseract default in place.
					if (!string.IsNullOrEmpty(_settings.CharacterWhitelist))
						ocr.SetVariable("tessedit_char_whitelist", _settings.CharacterWhitelist);

					var page = ocr.Recognize(image);
					var objects = page.GetObjects(OcrObjectType.Word);
					if (objects.Length > 0)
					{
						// Words are concatenated without separators. For example, "Invoice" and
						// "42" become "Invoice42".
						text = objects.Aggregate(text, (current, pageObject) => current + pageObject.Text);
					}
					// Dispose the engine
					ocr.Shutdown();
				}

				return text;
			}
		}

		/// <summary>
		/// Determine the pages which are matching the given OCR.
		/// </summary>
		/// <param name="file"></param>
		/// <param name="ocrSettings"></param>
		/// <param name="matchValue">The match value of the ocr result.</param>
		/// <param name="rule">Use to determine if the ocr result is matching the matchvalue.</param>
		/// <param name="regex">Filter for the ocr value.</param>
		/// <param name="matchingOcrs">Indicates the indexes (0-based!!) matching the given match value.</param>
		/// <returns></returns>
		public List<int> GetPagesMatchingText(TelmevioFile file, TelmevioOcr ocrSettings, string matchValue, MatchRule rule, string regex, out List<TelmevioOcr> matchingOcrs)
		{
			matchingOcrs = new List<TelmevioOcr>();

			var pages = new List<int>();
			if (file == null || !File.Exists(file.Path))
				return pages;
			// Disposed in finally so that page images are released on every path, including the
			// early return.
			var col = new ImageCollection();
			try
			{
				try
				{
					col.Add(file.Path);
				}
				catch (Exception ex)
				{
					Log.ErrorFormat("Cannot convert file into ImageCollection. Message: {0}", ex.Message);
					//no file convertible to vintasoft image. this can ben happen..
					return pages;
				}
				// Rendering settings come from the shared Converter and are applied to the whole
				// collection before iterating.
				if (!Converter.DisableRendering)
					Converter.SetRenderingSettings(ref col);
				if (rule == MatchRule.None)
					rule = MatchRule.NotEmpty;

				Log.DebugFormat("OCR -> Pages: {0} Rule: {1}", col.Count, rule);


				string lastMatchingValue = null;
				//itterate over all pages
				for (int i = 0; i < col.Count; i++)
				{
					// Invalid pages are skipped but keep their index, so returned indexes still
					// refer to the original page numbers.
					if (!Converter.IsImageValid(col[i]))
						continue;
					// Each page is OCR'd through the stream overload, which creates and shuts down
					// a new engine per page.
					var value = GetTextFromRegion(col[i].GetAsStream(), ocrSettings.Region.GetBoundingBox());
					Log.DebugFormat("OCR -> Value: {0}", value);
					//Only apply Regex filter to value
					if (rule.HasFlag(MatchRule.ApplyFilter))
					{
						value = value.FilterByRegex(regex);
						Log.DebugFormat("OCR -> Value after Regex: {0}", value);
					}
					//Only take index 0..index n where the found ocr is different to ocr of index (n-1)
					if (rule.HasFlag(MatchRule.ValueChanged))
					{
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
			finally
			{
				if (col != null)
					col.ClearAndDisposeItems();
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
				var settings = value as VintasoftOcrSettings;
				if (settings == null)
					throw new ArgumentException("Settings must be of type VintasoftOcrSettings.");
				this._settings = settings;
			}
		}

		/// <summary>
		/// Stages the native Tesseract libraries and language data in the instance directory so the
		/// engine can load from there.
		/// </summary>
		private void CopyTesseractFiles(string target)
		{
			if (string.IsNullOrWhiteSpace(target))
				return;
			CopyTesseractDll(target, "Tesseract4.Vintasoft.x86.dll");
			CopyTesseractDll(target, "Tesseract4.Vintasoft.x64.dll");
			CopyTessdataFiles(target);
		}

		private void CopyTessdataFiles(string target)
		{
			target = Path.Combine(target, "tessdata");
			if (!Directory.Exists(target))
				Directory.CreateDirectory(target);

			string executingPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string sourcePath = Path.Combine(executingPath, "tessdata");
			if (!Directory.Exists(sourcePath))
				return;
			// Files already present are kept, so newer source files never overwrite an existing
			// copy.
			string[] files = Directory.GetFiles(sourcePath, "*.*");
			foreach (var file in files)
			{
				var filename = Path.GetFileName(file);
				var targetFilename = Path.Combine(target, filename);
				if (File.Exists(targetFilename))
					continue;
				File.Copy(file, targetFilename);
			}
		}
		/// <summary>
		/// Copy failures only go to debug output; a missing library then shows up as a failure when
		/// the engine loads.
		/// </summary>
		private void CopyTesseractDll(string target, string filename)
		{
			try
			{
				string targetFilename = Path.Combine(target, filename);
				if (!Directory.Exists(target))
					Directory.CreateDirectory(target);
				if (!File.Exists(targetFilename))
					File.Copy(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), filename), targetFilename);
			}
			catch (Exception ex)
			{
				Debug.WriteLine(ex.Message);
			}
		}
		#endregion Methods

		/// <summary>
		/// Settings for the vintasoft ocr
		/// </summary>
		public class VintasoftOcrSettings : ITextExtractionSettings
		{
			/// <summary>
			/// Gets or sets the instance key.
			/// </summary>
			public string InstanceKey { get; set; }

			/// <summary>
			/// Gets the type of the ocr engine.
			/// </summary>
			public OcrMode OcrMode { get { return OcrMode.VintasoftOcr; } }

			/// <summary>
			/// White list of characters to use.
			/// </summary>
			public string CharacterWhitelist { get; set; }

			/// <summary>
			/// The ocr language.
			/// </summary>
			public OcrLanguage OcrLanguage { get; set; }

			/// <summary>
			/// Indicates wheather the region should be recalculated to 300 DPI.
			/// </summary>
			public bool ResizeRegion { get; set; }
		}
	}
}
