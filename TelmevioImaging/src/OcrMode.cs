namespace Telmevio.Imaging
{
	/// <summary>
	/// Indicates the ocr engine to use.
	/// </summary>
	public enum OcrMode
	{
		/// <summary>
		/// TextExtractionFactory maps each member to an engine; a new member needs a case there or
		/// creation throws.
		/// </summary>
		VintasoftOcr,
		PdfTextExtraction
	}
}
