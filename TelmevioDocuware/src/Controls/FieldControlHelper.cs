using System;

namespace Telmevio.Docuware.Controls
{
    public static class FieldControlHelper
    {
        private const int Gap = 6;

        /// <summary>Splits a field's width into its label (when it has one, labelWidth wide) and its input.</summary>
        public static void GetControlAlignments(int width, bool withLabel, int labelWidth, out int resultLabelWidth, out int inputWidth)
        {
            resultLabelWidth = withLabel ? Math.Min(labelWidth, width / 2) : 0;
            inputWidth = Math.Max(0, width - resultLabelWidth - Gap);
        }
    }
}
