namespace Telmevio.Imaging
{
	/// <summary>
	/// Barcode recognition modes.
	/// </summary>
	public enum BarcodeRecognitionMode
	{
		/// <summary>
		/// Declaration order fixes the numeric values, so reordering changes stored or compared
		/// values.
		/// </summary>
		Automatic,
		ThresholdAutomatic,
		ThresholdIterations,
		ThresholdManual
	}
}
