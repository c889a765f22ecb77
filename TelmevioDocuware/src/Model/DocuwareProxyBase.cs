using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Telmevio.Common;

namespace Telmevio.Docuware
{
    /// <summary>The archive as the Explorer extension, the WatchDog and the dialogs use it.</summary>
    public abstract class DocuwareProxyBase
    {
        private static readonly string[] ImageExtensions = { "tif", "tiff", "dwtiff", "jpg", "jpeg", "bmp", "gif", "png" };

        public string DocuwareServer { get; set; }
        public int DocuwareServerPort { get; set; }
        /// <summary>Empty for Windows authentication.</summary>
        public string UserName { get; set; }
        public string Password { protected get; set; }
        public string Organization { get; set; }
        public abstract bool IsConnected { get; }

        /// <summary>Connects; an empty organisation takes the Organization property. A live connection is kept.</summary>
        public abstract void Login(string organization);
        public abstract void Logout();

        public abstract List<DocuwareFileCabinet> GetFileCabinets(bool refresh);
        /// <summary>The user's rights in the cabinet (docId 0) or on the document.</summary>
        public abstract List<Rights> GetRights(Guid fileCabinetGuid, int docId);
        public bool HasRight(Rights right, Guid fileCabinetGuid, int docId)
        {
            return GetRights(fileCabinetGuid, docId).Contains(right);
        }
        public abstract bool IsVersioningActivated(Guid fileCabinetGuid);
        public abstract bool IsDocumentCheckedOut(Guid fileCabinetGuid, int docId);
        public abstract void CheckoutDocument(Guid fileCabinetGuid, int docId);
        public abstract void CheckinDocument(Guid fileCabinetGuid, int docId);
        public abstract void LockDocument(Guid fileCabinetGuid, int docId);
        public abstract void UnlockDocument(Guid fileCabinetGuid, int docId);
        /// <summary>Downloads every file of the document into targetDirectory (a new temporary folder when null).</summary>
        public abstract List<TelmevioFile> ExportDocument(Guid fileCabinetGuid, int docId, string targetDirectory);

        public abstract List<DocuwareField> GetFields(Guid fileCabinetGuid);
        public abstract List<DocuwareField> GetDialogFields(Guid fileCabinetGuid, Guid dialogGuid);
        /// <summary>The fields of a dialog; a result-list id may carry its "i_" prefix.</summary>
        public abstract List<DocuwareField> GetDialogFields(string fileCabinetId, string dialogId);
        /// <summary>The values of the field among the documents meeting the precondition (only when selective).</summary>
        public abstract List<string> GetSelectList(Guid fileCabinetGuid, Guid dialogGuid, string fieldName, MetadataCollection precondition, bool selective);
        public abstract List<string> GetSelectList(string fileCabinetId, string dialogId, string fieldName, MetadataCollection precondition, bool selective);

        public abstract List<Document> SearchFileCabinetFast(Guid fileCabinetGuid, MetadataCollection criteria, SearchMode mode, string extensionField, bool showCheckedOut, int maxCount, bool withFulltext);
        public abstract List<Document> SearchFileCabinetFast(Guid fileCabinetGuid, Guid searchDialogGuid, MetadataCollection criteria, SearchMode mode, string extensionField, bool showCheckedOut, int maxCount, bool withFulltext);
        public abstract Document GetDocumentFromFileCabinet(Guid fileCabinetGuid, int docId);
        public abstract List<Document> GetDocumentVersionHistory(Guid fileCabinetGuid, int docId);
        public abstract DocumentVersion GetCurrentDocumentVersion(Guid fileCabinetGuid, int docId);

        /// <summary>Checks the document's first file in as the given version; returns the new document id.</summary>
        public abstract int StoreDocumentVersion(Guid fileCabinetGuid, Document document, DocumentVersion version);
        /// <summary>Replaces the document's files with document.Files; returns the document id.</summary>
        public abstract int UpdateDocument(Guid fileCabinetGuid, Document document, UpdateMode mode);
        /// <summary>Appends the entries of document.Files beyond the document's present files.</summary>
        public abstract void AttachDocument(Guid fileCabinetGuid, Document document);
        /// <summary>Stores document.Files with document.MetadataList; returns the new document id.</summary>
        public abstract int StoreDocument(Guid fileCabinetGuid, Document document);
        public abstract int WebBasketStoreDocument(Guid basketGuid, Document document);
        /// <summary>Stores an index entry without a file.</summary>
        public abstract void StoreDbRecord(Guid fileCabinetGuid, MetadataCollection fields);
        /// <summary>Writes the fields (only those of the dialog when one is given); an empty value clears a field.</summary>
        public abstract void ModifyDocumentMetadata(Guid fileCabinetGuid, int docId, MetadataCollection fields, string dialogId);
        public abstract void ModifyDocumentMetadata(Guid fileCabinetGuid, Document document);
        public abstract void DeleteDocument(Guid fileCabinetGuid, int docId);
        public abstract string GetDocumentFulltext(Guid fileCabinetGuid, int docId);
        public string GetDocumentFulltext(Guid fileCabinetGuid, Document document)
        {
            return GetDocumentFulltext(fileCabinetGuid, document.DocumentId);
        }
        /// <summary>Every index field of the cabinet with an empty value.</summary>
        public abstract MetadataCollection NewMetadataList(Guid fileCabinetGuid);

        /// <summary>
        /// The extension shown for a document with these files, without the dot: one file keeps its
        /// own (DWTIFF as tif); several images give tif, anything else zip.
        /// </summary>
        public static string GetVirtualExtension(List<string> files)
        {
            if (files == null || files.Count == 0)
                return string.Empty;
            var extensions = files.Select(f => Path.GetExtension(f).TrimStart('.').ToLowerInvariant()).ToList();
            if (extensions.Count == 1)
                return extensions[0] == "dwtiff" ? "tif" : extensions[0];
            return extensions.All(e => ImageExtensions.Contains(e)) ? "tif" : "zip";
        }
    }
}
