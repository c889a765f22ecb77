namespace Telmevio.Imaging
{
	/// <summary>
	/// Creates new ITextExtraction objects depending on the type
	/// </summary>
	public class TextExtractionFactory
	{
		/// <summary>
		/// Creates new.
		/// </summary>
		/// <param name="ocrMode">The ocr mode.</param>
		/// <returns></returns>
		/// <exception cref="System.ArgumentOutOfRangeException">
		/// ocrMode - null
		/// </exception>
		public static ITextExtraction CreateNew(OcrMode ocrMode)
		{
			// Only the two engines listed here are known; any other value throws.
			switch (ocrMode)
			{
				case OcrMode.VintasoftOcr:
					return new VintasoftOcr();
				case OcrMode.PdfTextExtraction:
					return new PdfTextExtraction();
				default:
					throw new System.ArgumentOutOfRangeException(nameof(ocrMode), ocrMode, null);
			}
		}
	}
}
