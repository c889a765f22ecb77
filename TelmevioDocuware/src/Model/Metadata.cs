/*
 * Pairs one index field name with its value.
 */
namespace Telmevio.Docuware
{
    /// <summary>One index value.</summary>
    public class Metadata
    {
        public string FieldName { get; set; }
        public string FieldValue { get; set; }
    }
}
