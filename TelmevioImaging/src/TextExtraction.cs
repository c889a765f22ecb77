using System;
using System.Drawing;
using Vintasoft.Imaging;
using Vintasoft.Imaging.Codecs.Decoders;
using Vintasoft.Imaging.Ocr;
using log4net;
using System.Reflection;
using Telmevio.Common;
using Vintasoft.Imaging.Utils;
using Vintasoft.Barcode;
using System.Linq;

namespace Telmevio.Imaging
{
	/// <summary>
	/// Base class for the text extraction
	/// </summary>
	public abstract class TextExtraction
	{
		#region Fields

		/// <summary>
		/// Log4net instance
		/// </summary>
		protected static readonly ILog Log;

		/// <summary>
		/// Runs once per process before any extraction type is first used, so licensing happens
		/// before any SDK call.
		/// </summary>
		static TextExtraction()
		{
			Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

			// An empty ServerName selects the first registration set, otherwise the second one.
			if (string.IsNullOrWhiteSpace(ImagingGlobalSettings.ServerName))
			{
				// https://www.vintasoft.com/register-my-trial.htm
				ImagingGlobalSettings.RegisterImaging("Jane Doe", "jane.doe@company.example", "<TRIAL_IMAGING_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterPdfReader("<TRIAL_PDF_READER_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterPdfWriter("<TRIAL_PDF_WRITER_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterOcr("<TRIAL_OCR_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterDocCleanup("<TRIAL_DOC_CLEANUP_LICENSE_KEY>");
			}
			else
			{
				ImagingGlobalSettings.RegisterImaging("Example Company", "company.example", "<SERVER_IMAGING_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterPdfReader("<SERVER_PDF_READER_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterPdfWriter("<SERVER_PDF_WRITER_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterOcr("<SERVER_OCR_LICENSE_KEY>");
				ImagingGlobalSettings.RegisterDocCleanup("<SERVER_DOC_CLEANUP_LICENSE_KEY>");
			}
		}
		#endregion Fields

		#region Method

		/// <summary>
		/// Indicates wheather the specifed value
		/// is matching the matchvalue using the given matchrule.
		/// </summary>
		/// <param name="value">The OCR value.</param>
		/// <param name="matchValue">The match value.</param>
		/// <param name="rule">Indicator how to proof if value is matching matchvalue.</param>
		/// <param name="regex">The Regex to filter the OCR value.</param>
		/// <returns></returns>
		protected bool ValidateRule(string value, string matchValue, MatchRule rule, string regex)
		{
			// None is treated as NotEmpty, matching the MatchRule documentation.
			if (rule == MatchRule.None)
				rule = MatchRule.NotEmpty;

			if (rule.HasFlag(MatchRule.ApplyFilter))
			{
				value = value.FilterByRegex(regex);
				Log.DebugFormat("OCR -> Value after Regex: {0}", value);
			}
			Log.DebugFormat("OCR -> MatchRule.Empty: {0}", string.IsNullOrWhiteSpace(value));
			// Empty and NotEmpty short-circuit before any comparison with matchValue.
			if (rule.HasFlag(MatchRule.Empty) && string.IsNullOrWhiteSpace(value))
			{
				return true;
			}
			Log.DebugFormat("OCR -> MatchRule.NotEmpty: {0}", !string.IsNullOrWhiteSpace(value));
			if (rule.HasFlag(MatchRule.NotEmpty) && !string.IsNullOrWhiteSpace(value))
			{
				return true;
			}
			Log.DebugFormat("OCR -> MatchRule.IgnoreWhitespaces");
			// Normalisation is applied to both sides so the comparisons below stay symmetric.
			if (rule.HasFlag(MatchRule.IgnoreWhitespaces))
			{
				value = value.TrimInline();
				matchValue = matchValue.TrimInline();
				Log.DebugFormat("OCR -> Value: #{0}# MatchValue: #{1}#", value, matchValue);
			}
			Log.DebugFormat("OCR -> MatchRule.IgnoreCase");
			if (rule.HasFlag(MatchRule.IgnoreCase))
			{
				value = value.ToLowerInvariant();
				matchValue = matchValue.ToLowerInvariant();
				Log.DebugFormat("OCR -> Value: #{0}# MatchValue: #{1}#", value, matchValue);
			}
			// Only value is trimmed, so surrounding spaces in matchValue can still make Exact
			// fail.
			value = value.Trim();
			Log.DebugFormat("OCR -> MatchRule.Exact: {0}", value.Equals(matchValue));
			// Several flags may be combined; any one that matches returns true.
			if (rule.HasFlag(MatchRule.Exact) && value.Equals(matchValue))
			{
				return true;
			}
			Log.DebugFormat("OCR -> MatchRule.Contains: {0}", value.Contains(matchValue));
			if (rule.HasFlag(MatchRule.Contains) && value.Contains(matchValue))
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Takes into consideration the resolution of the source file changes which is usually
		/// calculated by source document size / 300.
		/// </summary>
		/// <param name="region">The source region.</param>
		/// <param name="image">The image.</param>
		/// <returns></returns>
		protected RecognitionRegion RecalcRegion(RecognitionRegion region, VintasoftImage image)
		{
			double resHorizontal = image.Resolution.Horizontal;
			double resVertical = image.Resolution.Vertical;

			var newX = Convert.ToInt32(region.Region.X / 300.0 * resHorizontal);
			var newY = Convert.ToInt32(region.Region.Y / 300.0 * resVertical);
			var newWidth = Convert.ToInt32(region.Region.Width / 300.0 * resHorizontal);
			var newHeight = Convert.ToInt32(region.Region.Height / 300.0 * resVertical);

			var roi = new RegionOfInterest(newX, newY, newWidth, newHeight);
			return new RecognitionRegion(roi, region.Language);
		}

		/// <summary>
		/// Resizes the given rect to the targetDPI
		/// </summary>
		/// <param name="rect">The rect.</param>
		/// <param name="sourceDpi">The source dpi.</param>
		/// <param name="targetDpi">The target dpi.</param>
		/// <returns></returns>
		protected RectangleF ResizeRect(RectangleF rect, int sourceDpi, int targetDpi)
		{
			return new RectangleF(rect.X / sourceDpi * targetDpi,
				rect.Y / sourceDpi * targetDpi,
				rect.Width / sourceDpi * targetDpi,
				rect.Height / sourceDpi * targetDpi);
		}

		#endregion Method
	}
}
