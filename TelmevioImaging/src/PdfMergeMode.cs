namespace Telmevio.Imaging
{
	/// <summary>
	/// Indicator how to merge PDF documents
	/// </summary>
	public enum PdfMergeMode
	{
		/// <summary>
		/// No merge mode => Default = MergedFirstPageOnly
		/// </summary>
		None,

		/// <summary>
		/// Merges only the first page (page index 0); The first PDF document is the main document
		/// </summary>
		FirstPageOnly,

		/// <summary>
		/// Merges all pages except the first one; The first PDF document is the main document
		/// </summary>
		FollowingPagesOnly,
		/// <summary>
		/// Sits between existing members, so every member after it takes its numeric value from
		/// this position; inserting or removing here shifts AllPages.
		/// </summary>
		FollowingPagesDifferent,
		/// <summary>
		/// Merges all pages; The first PDF document is the main document
		/// </summary>
		AllPages,
	}
}
