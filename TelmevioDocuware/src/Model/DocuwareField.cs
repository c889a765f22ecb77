using System;

namespace Telmevio.Docuware
{
    /// <summary>An index field of a file cabinet or dialog.</summary>
    public class DocuwareField
    {
        public string DatabaseName { get; set; }
        public string DisplayName { get; set; }
        public Type FieldType { get; set; } = typeof(string);
        public bool IsFulltext { get; set; }
        public bool IsReadOnly { get; set; }
        public string PredefinedValue { get; set; }
        public bool HasTime { get; set; }
        public bool IsKeyword { get; set; }
        /// <summary>0 means unlimited.</summary>
        public int FieldLength { get; set; }
    }
}
