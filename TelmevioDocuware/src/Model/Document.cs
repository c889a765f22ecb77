using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Telmevio.Docuware
{
    /// <summary>A document (or an index-only data record) of a file cabinet.</summary>
    public class Document
    {
        public int DocumentId { get; set; }
        public Guid FileCabinetGuid { get; set; }
        /// <summary>The file names of a fetched document, or the local paths of files to store.</summary>
        public List<string> Files { get; set; } = new List<string>();
        public MetadataCollection MetadataList { get; set; } = new MetadataCollection();
        public DateTime ModificationDate { get; set; }
        public DateTime StoreDate { get; set; }
        public string ModificationUser { get; set; }
        public string StoreUser { get; set; }
        public int PageCount { get; set; }
        public long FileSize { get; set; }
        public bool IsCheckedOut { get; set; }
        public DocumentVersion Version { get; set; }
        /// <summary>A data record without a file.</summary>
        public bool NoDocument { get; set; }
        /// <summary>The extension shown for the document, without the dot.</summary>
        public string VirtualExtension { get; set; } = string.Empty;
        /// <summary>The extension when TIF documents are shown as PDF, without the dot.</summary>
        public string VirtualExtensionPdf { get; set; } = string.Empty;

        /// <summary>
        /// The document's data as "KEY|value|" pairs: check-out state, size, dates (UTC), users,
        /// version, then every index value. "|" inside a value is dropped.
        /// </summary>
        public string GetDataString()
        {
            var data = new StringBuilder();
            Action<string, string> add = (key, value) => data.Append(key).Append('|').Append((value ?? string.Empty).Replace("|", string.Empty)).Append('|');
            add("DW_CO", IsCheckedOut.ToString());
            add("DW_SZ", FileSize.ToString(CultureInfo.InvariantCulture));
            add("DW_MD", ModificationDate.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture));
            add("DW_SD", StoreDate.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture));
            add("DW_MU", ModificationUser);
            add("DW_SU", StoreUser);
            add("DW_VN", Version?.ToString());
            add("DW_VC", Version?.Comment);
            foreach (var metadata in MetadataList)
                add(metadata.FieldName, metadata.FieldValue);
            return data.ToString();
        }
    }
}
