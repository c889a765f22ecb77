using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Telmevio.Common;
using DW = DocuWare.Platform.ServerClient;

namespace Telmevio.Docuware.PlatformServices
{
    /// <summary>The archive through the DocuWare Platform client.</summary>
    public class PlatformServicesProxy : DocuwareProxyBase
    {
        private static readonly string[] TiffExtensions = { "tif", "tiff", "dwtiff" };
        /// <summary>
        /// Set by Login and cleared by Logout; whether it is set is all that IsConnected reports.
        /// </summary>
        private DW.ServiceConnection _connection;
        /// <summary>
        /// The organization chosen at login; Org throws while this is null, so server calls made
        /// before Login or after Logout fail there.
        /// </summary>
        private DW.Organization _organization;

        public override bool IsConnected => _connection != null;

        public override void Login(string organization)
        {
            // An existing connection is kept as it is, even when a different organization is asked
            // for; Logout must come first to switch.
            if (IsConnected)
                return;
            // An empty argument falls back to the configured Organization property.
            if (string.IsNullOrEmpty(organization))
                organization = Organization;
            // GetPlatformUrl returns the address without a trailing slash, so one is added back
            // for the service address.
            var uri = new Uri(GetPlatformUrl() + "/");
            // With no user name configured, the process's Windows credentials are used; otherwise
            // user name, password and organization go to the server.
            _connection = string.IsNullOrEmpty(UserName)
                ? DW.ServiceConnection.CreateWithWindowsAuthentication(uri, CredentialCache.DefaultCredentials)
                : DW.ServiceConnection.Create(uri, UserName, Password, organization);
            // The organization is matched by name, ignoring case; with no match, the first one the
            // connection lists is used.
            _organization = _connection.Organizations.FirstOrDefault(o => string.Equals(o.Name, organization, StringComparison.OrdinalIgnoreCase)) ?? _connection.Organizations[0];
        }

        public override void Logout()
        {
            // Also works when no connection was made, since the null-conditional call skips
            // Disconnect; resetting both fields makes IsConnected false and Org throw again.
            _connection?.Disconnect();
            _connection = null;
            _organization = null;
        }

        /// <summary>The platform address without a trailing slash; the server may be a host (with port) or a URL.</summary>
        public string GetPlatformUrl()
        {
            Uri parsed;
            if (!Uri.TryCreate(DocuwareServer, UriKind.Absolute, out parsed) || (parsed.Scheme != Uri.UriSchemeHttp && parsed.Scheme != Uri.UriSchemeHttps))
                parsed = new Uri("http://" + DocuwareServer);
            // Only scheme, host and port are kept, and any path in the server value is replaced by
            // /DocuWare/Platform. A positive DocuwareServerPort overrides the parsed port:
            // "host:8080" with the setting 0 keeps 8080, and with the setting 9000 the port
            // becomes 9000.
            var builder = new UriBuilder(parsed.Scheme, parsed.Host, DocuwareServerPort > 0 ? DocuwareServerPort : parsed.Port, "/DocuWare/Platform");
            // Ensures that no slash ends the result, so callers such as Login append their own.
            return builder.Uri.ToString().TrimEnd('/');
        }

        /// <summary>A login token for the web client; multiUse lets it serve several requests.</summary>
        public string GetLoginToken(bool multiUse)
        {
            // The token is asked for with a lifetime of one hour; Org throws when not logged in.
            return Org.PostToLoginTokenRelationForString(new DW.TokenDescription { Usage = multiUse ? DW.TokenUsage.Multi : DW.TokenUsage.Single, Lifetime = TimeSpan.FromHours(1) });
        }

        public DocuwareSessionInfo GetSessionInfo()
        {
            // The user behind the current connection; GetRights compares its logon name with a
            // document's lock holder.
            var user = Org.GetUserInfoFromUserInfoRelation().User;
            return new DocuwareSessionInfo { UserDisplayName = user.DisplayName, UserLogonName = user.Name };
        }

        public IEnumerable<DocuwareWebBasket> GetWebBaskets(bool refresh)
        {
            // Baskets and file cabinets come from the same server list, split by IsBasket; each id
            // is parsed into a Guid, which throws for an id that is not a GUID.
            return AllCabinets().Where(c => c.IsBasket).Select(c => new DocuwareWebBasket { Guid = new Guid(c.Id), Name = c.Name }).ToList();
        }

        public override List<DocuwareFileCabinet> GetFileCabinets(bool refresh)
        {
            // The counterpart of GetWebBaskets over the same list.
            return AllCabinets().Where(c => !c.IsBasket).Select(c => new DocuwareFileCabinet { Guid = new Guid(c.Id), Name = c.Name }).ToList();
        }

        public override List<Rights> GetRights(Guid fileCabinetGuid, int docId)
        {
            var cabinet = Cabinet(fileCabinetGuid);
            var rights = new List<Rights>();
            // Only these four platform rights have a counterpart, so any other right the cabinet
            // grants is left out.
            var map = new Dictionary<DW.Right, Rights>
            {
                { DW.Right.Edit, Rights.DWRIGHT_WRITEINDEXDATA }, { DW.Right.Delete, Rights.DWRIGHT_DELETEDOCUMENT },
                { DW.Right.Store, Rights.DWRIGHT_STOREDOCUMENT }, { DW.Right.Update, Rights.DWRIGHT_UPDATEDOCUMENT },
            };
            // A document locked by another user can only be read.
            string lockedBy = docId == 0 ? null : cabinet.GetDocument(docId).LockedBy;
            // A lock counts as foreign when it names a logon other than the current user, ignoring
            // case. docId 0 skips the document request, so no lock is ever foreign then.
            bool lockedByOther = !string.IsNullOrEmpty(lockedBy) && !string.Equals(lockedBy, GetSessionInfo().UserLogonName, StringComparison.OrdinalIgnoreCase);
            // Rights come from the cabinet, not the document. While another user holds the lock,
            // only Store is kept: a cabinet granting Edit, Delete and Store yields only
            // DWRIGHT_STOREDOCUMENT for such a document.
            foreach (var right in cabinet.Rights.Where(map.ContainsKey))
                if (!lockedByOther || right == DW.Right.Store)
                    rights.Add(map[right]);
            return rights;
        }

        public override bool IsVersioningActivated(Guid fileCabinetGuid)
        {
            // Any setting other than Disable counts as versioning being on.
            return Cabinet(fileCabinetGuid).VersionManagement != DW.VersionManagement.Disable;
        }

        public override bool IsDocumentCheckedOut(Guid fileCabinetGuid, int docId)
        {
            return Cabinet(fileCabinetGuid).GetDocument(docId).Flags.IsCheckedOut;
        }

        public override void CheckoutDocument(Guid fileCabinetGuid, int docId)
        {
            Cabinet(fileCabinetGuid).GetDocument(docId).PostToCheckoutDocumentRelation();
        }

        public override void CheckinDocument(Guid fileCabinetGuid, int docId)
        {
            // Checks in with default check-in parameters and no file.
            Cabinet(fileCabinetGuid).GetDocument(docId).PostToCheckInFromFileSystemRelationForDocument(new DW.CheckInActionParameters());
        }

        public override void LockDocument(Guid fileCabinetGuid, int docId)
        {
            // Asks for a lock with interval 60 under the operation name ArchiveXplorer;
            // UnlockDocument removes it through the lock relation.
            Cabinet(fileCabinetGuid).GetDocument(docId).PostToLockRelationForString(new DW.LockInfo { Operation = "ArchiveXplorer", Interval = 60 });
        }

        public override void UnlockDocument(Guid fileCabinetGuid, int docId)
        {
            Cabinet(fileCabinetGuid).GetDocument(docId).DeleteLockRelation();
        }

        public override List<TelmevioFile> ExportDocument(Guid fileCabinetGuid, int docId, string targetDirectory)
        {
            // A null target gets a new directory from FileSystem; an empty string is not treated
            // as missing.
            string folder = targetDirectory ?? FileSystem.GetUniqueTemporaryDirectory(true);
            Directory.CreateDirectory(folder);
            var files = new List<TelmevioFile>();
            foreach (var section in Cabinet(fileCabinetGuid).GetDocument(docId).Sections)
            {
                // Each section is saved under its original file name, with characters invalid in a
                // path removed.
                string path = Path.Combine(folder, FileSystem.RemoveInvalidCharsFromPath(section.OriginalFileName));
                // Sections with the same name are told apart by their position.
                if (files.Any(f => string.Equals(f.Path, path, StringComparison.OrdinalIgnoreCase)))
                    path = Path.Combine(folder, Path.GetFileNameWithoutExtension(path) + "_" + (files.Count + 1) + Path.GetExtension(path));
                // The suffix is the number of files saved so far plus one, so a second "scan.tif"
                // becomes "scan_2.tif"; the renamed path is not checked again.
                using (var stream = section.GetStreamFromFileDownloadRelation())
                    FileSystem.SaveStreamToFile(stream, path);
                // Paths are returned in section order, each with its final, possibly suffixed
                // name.
                files.Add(new TelmevioFile { Path = path });
            }
            return files;
        }

        public override List<DocuwareField> GetFields(Guid fileCabinetGuid)
        {
            // Fields of any scope other than Index are left out; labels are the cabinet's display
            // names.
            return Cabinet(fileCabinetGuid).Fields.Where(f => f.Scope == DW.FileCabinetFieldScope.Index)
                .Select(f => ToField(f.DBFieldName, f.DisplayName, f.DWFieldType, f.Length)).ToList();
        }

        public override List<DocuwareField> GetDialogFields(Guid fileCabinetGuid, Guid dialogGuid)
        {
            // Forwards as strings so lookups share the id matching of DialogInfo, including the
            // "i_" forms.
            return GetDialogFields(fileCabinetGuid.ToString(), dialogGuid.ToString());
        }

        public override List<DocuwareField> GetDialogFields(string fileCabinetId, string dialogId)
        {
            // Uses the dialog's own labels and adds the dialog's read-only flag and default value
            // to each field.
            return DialogInfo(Cabinet(new Guid(fileCabinetId)), dialogId).GetDialogFromSelfRelation().Fields.Select(f =>
            {
                var field = ToField(f.DBFieldName, f.DlgLabel, f.DWFieldType, f.Length);
                field.IsReadOnly = f.ReadOnly;
                field.PredefinedValue = f.DefaultValue;
                return field;
            }).ToList();
        }

        public override List<string> GetSelectList(Guid fileCabinetGuid, Guid dialogGuid, string fieldName, MetadataCollection precondition, bool selective)
        {
            // Forwards as strings to the overload that does the work.
            return GetSelectList(fileCabinetGuid.ToString(), dialogGuid.ToString(), fieldName, precondition, selective);
        }

        public override List<string> GetSelectList(string fileCabinetId, string dialogId, string fieldName, MetadataCollection precondition, bool selective)
        {
            var dialog = DialogInfo(Cabinet(new Guid(fileCabinetId)), dialogId);
            // A non-selective list ignores the precondition entirely; a selective one is filtered
            // by every precondition field that has a value.
            var conditions = selective ? Conditions(precondition) : new List<DW.DialogExpressionCondition>();
            return dialog.PostToSelectListRelationForSelectListResult(new DW.SelectListExpression { FieldName = fieldName, Condition = conditions }).Value;
        }

        public override List<Document> SearchFileCabinetFast(Guid fileCabinetGuid, MetadataCollection criteria, SearchMode mode, string extensionField, bool showCheckedOut, int maxCount, bool withFulltext)
        {
            // Passes Guid.Empty as the dialog, so the other overload falls back to the default
            // search dialog unless some dialog has that id.
            return SearchFileCabinetFast(fileCabinetGuid, Guid.Empty, criteria, mode, extensionField, showCheckedOut, maxCount, withFulltext);
        }

        /// <summary>
        /// Searches through the dialog (the default search dialog for an unknown one). A quoted value
        /// is taken as it is; EMPTY() and "*" keep their meaning. Checked-out documents are left out
        /// unless showCheckedOut. maxCount 0 means all.
        /// </summary>
        public override List<Document> SearchFileCabinetFast(Guid fileCabinetGuid, Guid searchDialogGuid, MetadataCollection criteria, SearchMode mode, string extensionField, bool showCheckedOut, int maxCount, bool withFulltext)
        {
            var cabinet = Cabinet(fileCabinetGuid);
            var searches = cabinet.GetDialogInfosFromSearchesRelation().Dialog;
            // Tries the given id, then the dialog flagged as default, then the first search
            // dialog; First throws when the cabinet has no search dialogs.
            var dialog = searches.FirstOrDefault(d => SameId(d.Id, searchDialogGuid.ToString())) ?? searches.FirstOrDefault(d => d.IsDefault) ?? searches.First();
            // All conditions are joined with And, maxCount goes to the server as Count, and an
            // empty sort list is sent.
            var expression = new DW.DialogExpression { Operation = DW.DialogExpressionOperation.And, Condition = Conditions(criteria), Count = maxCount, SortOrder = new List<DW.SortedField>() };
            // Checked-out documents are removed after the server has applied Count, so a result
            // can hold fewer than maxCount documents even when more matches exist.
            return dialog.GetDialogFromSelfRelation().Query.PostToDialogExpressionRelationForDocumentsQueryResult(expression).Items
                .Where(d => showCheckedOut || !d.Flags.IsCheckedOut)
                .Select(d => ToDocument(cabinet, d, extensionField)).ToList();
        }

        public override Document GetDocumentFromFileCabinet(Guid fileCabinetGuid, int docId)
        {
            var cabinet = Cabinet(fileCabinetGuid);
            // With no extension field, the extension comes from the file names.
            return ToDocument(cabinet, cabinet.GetDocument(docId), null);
        }

        public override List<Document> GetDocumentVersionHistory(Guid fileCabinetGuid, int docId)
        {
            var cabinet = Cabinet(fileCabinetGuid);
            // Each entry in the version history is converted the same way as a search hit.
            return cabinet.GetDocument(docId).GetDocumentsQueryResultFromVersionHistoryRelation().Items.Select(d => ToDocument(cabinet, d, null)).ToList();
        }

        public override DocumentVersion GetCurrentDocumentVersion(Guid fileCabinetGuid, int docId)
        {
            var document = Cabinet(fileCabinetGuid).GetDocument(docId);
            return ToVersion(document.Version, document.VersionComment);
        }

        public override int StoreDocumentVersion(Guid fileCabinetGuid, Document document, DocumentVersion version)
        {
            var current = Cabinet(fileCabinetGuid).GetDocument(document.DocumentId);
            // A document that is already checked out is not checked out again.
            if (!current.Flags.IsCheckedOut)
                current.PostToCheckoutDocumentRelation();
            // The version text comes from DocumentVersion.ToString and the comment from the
            // version.
            var parameters = new DW.CheckInActionParameters { DocumentVersion = version.ToString(), Comments = version.Comment };
            // Only the first file of the document is checked in, and the id of the returned
            // document is the result.
            return current.PostToCheckInFromFileSystemRelationForDocument(parameters, document.Files[0]).Id;
        }

        public override int UpdateDocument(Guid fileCabinetGuid, Document document, UpdateMode mode)
        {
            var current = Cabinet(fileCabinetGuid).GetDocument(document.DocumentId);
            // All current sections are deleted before any file is added, so the document ends up
            // with exactly the given files; if adding fails partway, only the files added so far
            // remain.
            foreach (var section in current.Sections)
                section.DeleteSelfRelation();
            foreach (var file in document.Files)
                current.PostToSectionsRelationForSection(file);
            return current.Id;
        }

        public override void AttachDocument(Guid fileCabinetGuid, Document document)
        {
            var current = Cabinet(fileCabinetGuid).GetDocument(document.DocumentId);
            // Files beyond the current section count are taken as new: with 2 sections and 5
            // files, the last 3 are added. All index values are written afterwards.
            foreach (var file in document.Files.Skip(current.Sections.Count))
                current.PostToSectionsRelationForSection(file);
            ModifyDocumentMetadata(fileCabinetGuid, document);
        }

        public override int StoreDocument(Guid fileCabinetGuid, Document document)
        {
            // Index values and files go up in one upload, and the id of the new document is
            // returned.
            return Cabinet(fileCabinetGuid).UploadDocument(IndexFields(document.MetadataList), document.Files.ToArray()).Id;
        }

        /// <summary>Stores the files into the basket with those index values the basket has.</summary>
        public override int WebBasketStoreDocument(Guid basketGuid, Document document)
        {
            var basket = Cabinet(basketGuid);
            var fields = IndexFields(document.MetadataList);
            // Values for fields the basket lacks are dropped; names are compared by exact case.
            fields.Field.RemoveAll(f => !basket.Fields.Any(b => b.DBFieldName == f.FieldName));
            return basket.UploadDocument(fields, document.Files.ToArray()).Id;
        }

        public override void StoreDbRecord(Guid fileCabinetGuid, MetadataCollection fields)
        {
            // Without files the upload creates a record that holds only index values.
            Cabinet(fileCabinetGuid).UploadDocument(IndexFields(fields));
        }

        public override void ModifyDocumentMetadata(Guid fileCabinetGuid, int docId, MetadataCollection fields, string dialogId)
        {
            var write = IndexFields(fields);
            // With a dialog id, only fields shown in that dialog are written, matched ignoring
            // case. Without one, every value in the collection is written, empty ones included.
            if (!string.IsNullOrEmpty(dialogId))
            {
                var dialogFields = GetDialogFields(fileCabinetGuid.ToString(), dialogId).Select(f => f.DatabaseName).ToList();
                write.Field.RemoveAll(f => !dialogFields.Contains(f.FieldName, StringComparer.OrdinalIgnoreCase));
            }
            Cabinet(fileCabinetGuid).GetDocument(docId).PutToFieldsRelationForDocumentIndexFields(write);
        }

        public override void ModifyDocumentMetadata(Guid fileCabinetGuid, Document document)
        {
            // No dialog filter, so every value of the document's list is written.
            ModifyDocumentMetadata(fileCabinetGuid, document.DocumentId, document.MetadataList, null);
        }

        public override void DeleteDocument(Guid fileCabinetGuid, int docId)
        {
            Cabinet(fileCabinetGuid).GetDocument(docId).DeleteSelfRelation();
        }

        public override string GetDocumentFulltext(Guid fileCabinetGuid, int docId)
        {
            // One text per section, joined with line breaks, leaving out those that compare equal
            // to an empty string.
            return string.Join(Environment.NewLine, Cabinet(fileCabinetGuid).GetDocument(docId).Sections.Select(s => s.GetDocumentContentFromTextshotRelation()).Where(t => t != ""));
        }

        public override MetadataCollection NewMetadataList(Guid fileCabinetGuid)
        {
            var list = new MetadataCollection();
            // Every index field of the cabinet starts with an empty value, so SetValue can later
            // fill any of them without adding.
            foreach (var field in GetFields(fileCabinetGuid))
                list.SetValue(field.DatabaseName, string.Empty, true);
            return list;
        }

        /// <summary>
        /// Every server call goes through this, so each one fails with the same message when not
        /// logged in.
        /// </summary>
        private DW.Organization Org => _organization ?? throw new InvalidOperationException("Not connected to the DocuWare server.");

        private List<DW.FileCabinet> AllCabinets()
        {
            // The list is fetched from the server on each call.
            return Org.GetFileCabinetsFromFilecabinetsRelation().FileCabinet;
        }

        private DW.FileCabinet Cabinet(Guid fileCabinetGuid)
        {
            // Reading Org first throws when not logged in; the cabinet is then fetched by its id
            // through the connection.
            return Org == null ? null : DW.ServiceConnectionExtensions.GetFileCabinet(_connection, fileCabinetGuid.ToString());
        }

        /// <summary>The dialog by its id; result-list ids are stored with or without their "i_" prefix.</summary>
        private static DW.DialogInfo DialogInfo(DW.FileCabinet cabinet, string dialogId)
        {
            // Ids are compared as given and with "i_" added on either side, ignoring case: "i_abc"
            // finds a dialog stored as "abc", and "abc" finds one stored as "i_abc".
            var dialog = cabinet.GetDialogInfosFromDialogsRelation().Dialog.FirstOrDefault(d => SameId(d.Id, dialogId) || SameId(d.Id, "i_" + dialogId) || SameId("i_" + d.Id, dialogId));
            if (dialog == null)
                throw new ArgumentException($"The dialog {dialogId} does not exist in the file cabinet {cabinet.Name}.");
            return dialog;
        }

        private static bool SameId(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>One condition per field with a value; quotes around a value are dropped.</summary>
        private static List<DW.DialogExpressionCondition> Conditions(MetadataCollection criteria)
        {
            // Empty values are skipped, so a null or blank collection gives no conditions;
            // whitespace-only values are kept.
            return (criteria ?? new MetadataCollection()).Where(m => !string.IsNullOrEmpty(m.FieldValue))
                .Select(m => DW.DialogExpressionCondition.Create(m.FieldName, m.FieldValue.TrimMatchingQuotes('"'))).ToList();
        }

        private static DW.DocumentIndexFields IndexFields(MetadataCollection fields)
        {
            // A null value goes to the server as an empty string; field names are sent as they
            // stand.
            return new DW.DocumentIndexFields { Field = fields.Select(m => DW.DocumentIndexField.Create(m.FieldName, m.FieldValue ?? string.Empty)).ToList() };
        }

        private static DocuwareField ToField(string name, string displayName, DW.DWFieldType type, int length)
        {
            // Date and DateTime map to DateTime, Int to int, Decimal and Double to decimal, and
            // every other type to string. Only DateTime sets HasTime, and only the database name
            // DWFULLTEXT sets IsFulltext.
            return new DocuwareField
            {
                DatabaseName = name,
                DisplayName = displayName,
                FieldLength = length,
                FieldType = type == DW.DWFieldType.Date || type == DW.DWFieldType.DateTime ? typeof(DateTime)
                    : type == DW.DWFieldType.Int ? typeof(int)
                    : type == DW.DWFieldType.Decimal || type == DW.DWFieldType.Double ? typeof(decimal) : typeof(string),
                HasTime = type == DW.DWFieldType.DateTime,
                IsKeyword = type == DW.DWFieldType.Keywords,
                IsFulltext = name == "DWFULLTEXT",
            };
        }

        private static DocumentVersion ToVersion(string text, string comment)
        {
            // Reads "major.minor": "3.2" gives 3 and 2, and "4" gives 4 and 0. Null text or any
            // part that is not an integer gives 0 and 0, and parts after the second are ignored.
            var parts = (text ?? string.Empty).Split('.');
            int major, minor = 0;
            if (!int.TryParse(parts[0], out major) || (parts.Length > 1 && !int.TryParse(parts[1], out minor)))
                major = minor = 0;
            return new DocumentVersion(major, minor, comment);
        }

        /// <summary>
        /// The document with its index values; the extension comes from the extension field when it
        /// holds one, else from the files. TIF-only documents may be shown as PDF.
        /// </summary>
        private static Document ToDocument(DW.FileCabinet cabinet, DW.Document source, string extensionField)
        {
            // Files holds only the sections' original names, and Version stays null when the
            // source has none.
            var document = new Document
            {
                DocumentId = source.Id,
                FileCabinetGuid = new Guid(cabinet.Id),
                Files = source.Sections.Select(s => s.OriginalFileName).ToList(),
                ModificationDate = source.LastModified,
                ModificationUser = source.LastModifiedBy,
                StoreDate = source.CreatedAt,
                StoreUser = source.CreatedBy,
                PageCount = source.TotalPages,
                FileSize = source.FileSize,
                IsCheckedOut = source.Flags.IsCheckedOut,
                NoDocument = source.Flags.IsDBRecord,
                Version = source.Version == null ? null : ToVersion(source.Version, source.VersionComment),
            };
            // Only values of index fields are copied, matched by exact database name, each stored
            // as the field's ToString text.
            var indexFields = cabinet.Fields.Where(f => f.Scope == DW.FileCabinetFieldScope.Index).Select(f => f.DBFieldName).ToList();
            foreach (var field in source.Fields.Where(f => indexFields.Contains(f.FieldName)))
                document.MetadataList.SetValue(field.FieldName, field.ToString(), true);
            string extension = string.IsNullOrEmpty(extensionField) ? null : document.MetadataList[extensionField]?.FieldValue;
            // A non-empty value in the extension field wins; otherwise GetVirtualExtension derives
            // one from the file names.
            document.VirtualExtension = string.IsNullOrEmpty(extension) ? GetVirtualExtension(document.Files) : extension;
            // Set only when every file ends in tif, tiff or dwtiff, in any case; a document
            // without files never gets it.
            if (document.Files.Count > 0 && document.Files.All(f => TiffExtensions.Contains(Path.GetExtension(f).TrimStart('.').ToLowerInvariant())))
                document.VirtualExtensionPdf = "pdf";
            return document;
        }
    }
}
