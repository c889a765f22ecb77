namespace Telmevio.Imaging
{
	/// <summary>
	/// Pages an annotation applies to.
	/// </summary>
	public enum AnnotationPage
	{
		/// <summary>
		/// Declaration order fixes the numeric values; insert new members only at the end.
		/// </summary>
		AllPages,
		FirstPage,
		LastPage,
		EvenPages,
		UnevenPages,
		SpecificPages
	}
}
