using Telmevio.Common;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace Telmevio.Imaging
{
	/// <summary>
	/// Interface for OCR algorithms
	/// </summary>
	public interface ITextExtraction
	{
		/// <summary>
		/// Gets the text offset by the specified rectangle.
		/// </summary>
		/// <param name="file">The file.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		string GetTextFromRegion(TelmevioFile file, Rectangle rect);

		/// <summary>
		/// Gets the text from region.
		/// </summary>
		/// <param name="dataStream">The data stream.</param>
		/// <param name="rect">The rect.</param>
		/// <returns></returns>
		string GetTextFromRegion(Stream dataStream, Rectangle rect);

		/// <summary>
		/// Gets the pages where the ocr match will be.
		/// </summary>
		/// <param name="file">The file.</param>
		/// <param name="ocrSettings">The ocr settings.</param>
		/// <param name="matchValue">The match value of the ocr result.</param>
		/// <param name="rule">Use to determine if the ocr result is matching the matchvalue.</param>
		/// <param name="regex">Filter for the ocr value.</param>
		/// <param name="matchingOcrs">The matching ocrs.</param>
		/// <returns></returns>
		List<int> GetPagesMatchingText(TelmevioFile file, TelmevioOcr ocrSettings, string matchValue, MatchRule rule, string regex, out List<TelmevioOcr> matchingOcrs);

		/// <summary>
		/// Settings
		/// </summary>
		ITextExtractionSettings Settings { get; set; }
	}

	/// <summary>
	/// Interface for the settings of the different ocr engines.
	/// </summary>
	public interface ITextExtractionSettings
	{
		/// <summary>
		/// Gets the type of the ocr engine.
		/// </summary>
		OcrMode OcrMode { get; }
	}
}
