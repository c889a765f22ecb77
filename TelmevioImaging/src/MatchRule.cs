using System;

namespace Telmevio.Imaging
{
	/// <summary>
	/// Flags to determine wheather a given
	/// OCR value is matching a specific rule
	/// </summary>
	[Flags]
	public enum MatchRule
	{
		/// <summary>
		/// No rule =&gt; defaults to <code>NotEmpty</code>
		/// </summary>
		None = 0,

		/// <summary>
		/// Indicates wheather the OCR value should
		/// not be an empty string
		/// </summary>
		NotEmpty = 1,

		/// <summary>
		/// Indicates wheather the OCR value
		/// should be an empty string
		/// </summary>
		Empty = 2,

		/// <summary>
		/// Indicates wheather the OCR value
		/// has to match the given matchvalue 
		/// </summary>
		Exact = 4,

		/// <summary>
		/// Indicates wheather the OCR value contains
		/// the matchvalue (e.g., OcrValue = Date123); MatchValue = "Date");
		/// </summary>
		Contains = 8,

		/// <summary>
		/// Indicates wheather the OCR value has to
		/// ignore whitespaces
		/// </summary>
		IgnoreWhitespaces = 16,

		/// <summary>
		/// Indicates wheather the OCR value has to
		/// ignore lower/upper case characters
		/// </summary>
		IgnoreCase = 32,

		/// <summary>
		/// Indicates wheather to apply the Regex filter to
		/// the OCR value
		/// </summary>
		ApplyFilter = 64,

		/// <summary>
		/// Only rerturn the results if the ocr value is changed
		/// (Normally at the beginning)
		/// </summary>
		ValueChanged = 128,
	}
}
