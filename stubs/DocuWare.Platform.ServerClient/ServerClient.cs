// Stand-in for the DocuWare Platform .NET client (DocuWare.Platform.ServerClient): the members the
// project calls, each working on the file-backed server of ServerStore.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace DocuWare.Platform.ServerClient
{
    public class ServiceConnection
    {
        internal ServerStore Store;
        internal string UserName;
        internal string OrganizationName;

        public Uri ServiceUri { get; private set; }

        /// <summary>
        /// The logon goes to the local file store instead of a DocuWare server: no HTTP request is
        /// made, and the user, password and organization are checked against its user and
        /// organization elements.
        /// </summary>
        public static ServiceConnection Create(Uri serviceUri, string userName, string password, string organization = null)
        {
            var store = ServerStore.Open(serviceUri);
            var root = store.Read();
            var user = root.Elements("user").FirstOrDefault(u => string.Equals((string)u.Attribute("name"), userName, StringComparison.OrdinalIgnoreCase));
            if (user == null || (string)user.Attribute("password") != password)
                throw new WebException("Logon failed: the user name or the password is incorrect.", WebExceptionStatus.ProtocolError);
            var org = (string)root.Element("organization").Attribute("name");
            if (!string.IsNullOrEmpty(organization) && !string.Equals(organization, org, StringComparison.OrdinalIgnoreCase))
                throw new WebException($"Logon failed: the organization '{organization}' does not exist.", WebExceptionStatus.ProtocolError);
            return new ServiceConnection { Store = store, UserName = (string)user.Attribute("name"), OrganizationName = org, ServiceUri = serviceUri };
        }

        /// <summary>The server takes the Windows account when it allows Windows authentication.</summary>
        public static ServiceConnection CreateWithWindowsAuthentication(Uri serviceUri, ICredentials credentials)
        {
            var store = ServerStore.Open(serviceUri);
            var root = store.Read();
            if ((bool?)root.Attribute("windowsAuthentication") != true)
                throw new WebException("Logon failed: Windows authentication is not enabled on the server.", WebExceptionStatus.ProtocolError);
            return new ServiceConnection { Store = store, UserName = Environment.UserName, OrganizationName = (string)root.Element("organization").Attribute("name"), ServiceUri = serviceUri };
        }

        /// <summary>
        /// This only drops the store, and no logoff is sent; any later call on this connection, or
        /// on the objects made from it, fails with a NullReferenceException.
        /// </summary>
        public void Disconnect()
        {
            Store = null;
        }

        public List<Organization> Organizations
        {
            get
            {
                var org = Store.Read().Element("organization");
                // The stub always lists exactly one organization, taken from the store's
                // organization element.
                return new List<Organization> { new Organization { Connection = this, Name = (string)org.Attribute("name"), Id = (string)org.Attribute("id") } };
            }
        }
    }

    public class Organization
    {
        internal ServiceConnection Connection;
        public string Name { get; set; }
        public string Id { get; set; }

        public FileCabinets GetFileCabinetsFromFilecabinetsRelation()
        {
            return new FileCabinets { FileCabinet = Connection.Store.Read().Elements("cabinet").Select(c => new FileCabinet(Connection, c)).ToList() };
        }

        public UserInfo GetUserInfoFromUserInfoRelation()
        {
            var user = Connection.Store.Read().Elements("user").FirstOrDefault(u => string.Equals((string)u.Attribute("name"), Connection.UserName, StringComparison.OrdinalIgnoreCase));
            return new UserInfo { User = new User { Name = Connection.UserName, DisplayName = (string)user?.Attribute("displayName") ?? Connection.UserName } };
        }

        /// <summary>Issues a login token for the user, which the server keeps until it expires.</summary>
        public string PostToLoginTokenRelationForString(TokenDescription description)
        {
            // The token is a random GUID in Base64 rather than one issued by a DocuWare server; it
            // is only recorded in the store, and Create does not accept it in place of a password.
            string token = Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            Connection.Store.Write(root => root.Add(new XElement("token", new XAttribute("value", token), new XAttribute("user", Connection.UserName),
                new XAttribute("expires", DateTime.UtcNow.Add(description.Lifetime)), new XAttribute("multiUse", description.Usage == TokenUsage.Multi))));
            return token;
        }
    }

    public class UserInfo
    {
        public User User { get; set; }
    }

    public class User
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
    }

    public enum TokenUsage { Single, Multi }

    public class TokenDescription
    {
        public TokenUsage Usage { get; set; }
        public TimeSpan Lifetime { get; set; }
    }

    public class FileCabinets
    {
        public List<FileCabinet> FileCabinet { get; set; }
    }

    public static class ServiceConnectionExtensions
    {
        public static FileCabinet GetFileCabinet(this ServiceConnection connection, string fileCabinetId)
        {
            var root = connection.Store.Read();
            return new FileCabinet(connection, connection.Store.Cabinet(root, fileCabinetId));
        }
    }

    public class FileCabinet
    {
        internal ServiceConnection Connection;

        internal FileCabinet(ServiceConnection connection, XElement cabinet)
        {
            Connection = connection;
            Id = (string)cabinet.Attribute("id");
            Name = (string)cabinet.Attribute("name");
            IsBasket = (bool?)cabinet.Attribute("basket") ?? false;
            Fields = cabinet.Elements("field").Select(f => new FileCabinetField
            {
                DBFieldName = (string)f.Attribute("db"),
                DisplayName = (string)f.Attribute("name"),
                DWFieldType = (DWFieldType)Enum.Parse(typeof(DWFieldType), (string)f.Attribute("type")),
                Length = (int?)f.Attribute("length") ?? 0,
                Scope = (string)f.Attribute("scope") == "System" ? FileCabinetFieldScope.System : FileCabinetFieldScope.Index,
            }).ToList();
            VersionManagement = (bool?)cabinet.Attribute("versioning") == true ? VersionManagement.Enable : VersionManagement.Disable;
            // A user without a right element of his own holds every right.
            var rights = cabinet.Elements("right").FirstOrDefault(r => string.Equals((string)r.Attribute("user"), connection.UserName, StringComparison.OrdinalIgnoreCase));
            Rights = rights == null ? Enum.GetValues(typeof(Right)).Cast<Right>().ToList()
                : ((string)rights.Attribute("value")).Split(',').Where(r => r != "").Select(r => (Right)Enum.Parse(typeof(Right), r.Trim())).ToList();
        }

        public List<Right> Rights { get; set; }
        public VersionManagement VersionManagement { get; set; }

        public Document GetDocument(int id)
        {
            var store = Connection.Store;
            return new Document(this, store.Document(store.Read(), Id, id));
        }

        /// <summary>Stores a new document with the index values and the files; without files it is a data record.</summary>
        public Document UploadDocument(DocumentIndexFields fields, params string[] files)
        {
            if (!Rights.Contains(Right.Store))
                throw new WebException("Forbidden: no right to store documents.", WebExceptionStatus.ProtocolError);
            int id = 0;
            Connection.Store.Write(root =>
            {
                var cabinet = Connection.Store.Cabinet(root, Id);
                id = cabinet.Elements("document").Select(d => (int)d.Attribute("id")).DefaultIfEmpty(0).Max() + 1;
                var document = new XElement("document", new XAttribute("id", id), new XAttribute("stored", DateTime.UtcNow), new XAttribute("storedBy", Connection.UserName));
                if (files.Length == 0)
                    document.Add(new XAttribute("record", true));
                if (VersionManagement == VersionManagement.Enable)
                    document.Add(new XAttribute("version", "1.0"));
                cabinet.Add(document);
                Document.WriteFields(this, document, fields);
                foreach (var file in files)
                    Connection.Store.AddSection(document, file);
            });
            return GetDocument(id);
        }

        public string Id { get; set; }
        public string Name { get; set; }
        public bool IsBasket { get; set; }
        public List<FileCabinetField> Fields { get; set; }

        public DialogInfos GetDialogInfosFromSearchesRelation() => DialogsOf(t => t == DialogTypes.Search);
        public DialogInfos GetDialogInfosFromStoresRelation() => DialogsOf(t => t == DialogTypes.Store);
        public DialogInfos GetDialogInfosFromDialogsRelation() => DialogsOf(t => true);

        private DialogInfos DialogsOf(Func<DialogTypes, bool> type)
        {
            var cabinet = Connection.Store.Cabinet(Connection.Store.Read(), Id);
            return new DialogInfos
            {
                Dialog = cabinet.Elements("dialog")
                    .Select(d => new DialogInfo
                    {
                        Cabinet = this,
                        Id = (string)d.Attribute("id"),
                        DisplayName = (string)d.Attribute("name"),
                        IsDefault = (bool?)d.Attribute("default") ?? false,
                        Type = (DialogTypes)Enum.Parse(typeof(DialogTypes), (string)d.Attribute("type")),
                    })
                    .Where(d => type(d.Type)).ToList()
            };
        }
    }

    public class FileCabinetField
    {
        public string DBFieldName { get; set; }
        public string DisplayName { get; set; }
        public DWFieldType DWFieldType { get; set; }
        public int Length { get; set; }
        public FileCabinetFieldScope Scope { get; set; }
    }

    public enum DWFieldType { String, Int, Double, Decimal, Date, DateTime, Memo, Keywords }

    public enum FileCabinetFieldScope { Index, System }

    public enum Right { Search, Store, Edit, Delete, Update }

    public enum VersionManagement { Disable, Enable }

    public enum DialogTypes { Search, Store, ResultList, InfoDialog, TreeView, TaskList }

    public class DialogInfos
    {
        public List<DialogInfo> Dialog { get; set; }
    }

    public class DialogInfo
    {
        internal FileCabinet Cabinet;
        public string Id { get; set; }
        public string DisplayName { get; set; }
        public bool IsDefault { get; set; }
        public DialogTypes Type { get; set; }

        public Dialog GetDialogFromSelfRelation()
        {
            var store = Cabinet.Connection.Store;
            var dialog = store.Cabinet(store.Read(), Cabinet.Id).Elements("dialog").First(d => (string)d.Attribute("id") == Id);
            // A dialog without field elements shows every index field of the cabinet.
            var fields = dialog.Elements("field").Any()
                ? dialog.Elements("field").Select(f => new DialogField
                {
                    DBFieldName = (string)f.Attribute("db"),
                    DlgLabel = (string)f.Attribute("label") ?? Cabinet.Fields.First(c => c.DBFieldName == (string)f.Attribute("db")).DisplayName,
                    ReadOnly = (bool?)f.Attribute("readonly") ?? false,
                    DefaultValue = (string)f.Attribute("value"),
                }).ToList()
                : Cabinet.Fields.Where(f => f.Scope == FileCabinetFieldScope.Index).Select(f => new DialogField { DBFieldName = f.DBFieldName, DlgLabel = f.DisplayName }).ToList();
            foreach (var field in fields)
            {
                var cabinetField = Cabinet.Fields.First(c => c.DBFieldName == field.DBFieldName);
                field.DWFieldType = cabinetField.DWFieldType;
                field.Length = cabinetField.Length;
            }
            return new Dialog { Id = Id, DisplayName = DisplayName, Type = Type, Fields = fields, Query = new DialogQuery { Cabinet = Cabinet } };
        }

        /// <summary>The distinct values of a field among the documents that meet the conditions.</summary>
        public SelectListResult PostToSelectListRelationForSelectListResult(SelectListExpression expression)
        {
            var query = new DialogExpression { Operation = DialogExpressionOperation.And, Condition = expression.Condition };
            var values = new DialogQuery { Cabinet = Cabinet }.Find(query)
                .Select(d => (string)d.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == expression.FieldName) ?? "")
                .Distinct().OrderBy(v => v, StringComparer.CurrentCultureIgnoreCase).ToList();
            return new SelectListResult { Value = values };
        }
    }

    public class SelectListExpression
    {
        public string FieldName { get; set; }
        public List<DialogExpressionCondition> Condition { get; set; }
    }

    public class SelectListResult
    {
        public List<string> Value { get; set; }
    }

    public class Dialog
    {
        public string Id { get; set; }
        public string DisplayName { get; set; }
        public DialogTypes Type { get; set; }
        public List<DialogField> Fields { get; set; }
        public DialogQuery Query { get; set; }
    }

    public class DialogField
    {
        public string DBFieldName { get; set; }
        public string DlgLabel { get; set; }
        public bool ReadOnly { get; set; }
        public string DefaultValue { get; set; }
        public DWFieldType DWFieldType { get; set; }
        public int Length { get; set; }
    }

    public class DialogQuery
    {
        internal FileCabinet Cabinet;

        /// <summary>
        /// Runs the search on the server: the conditions are joined by the expression's operation,
        /// the values of one condition by "or". EMPTY() and NOT EMPTY() test for a value, "*" and "?"
        /// are wildcards and "\" takes the next character as it is; values compare without regard to
        /// case. Older versions are not found. Count limits the items (0: all); the result's Count is
        /// the number of all hits.
        /// </summary>
        public DocumentsQueryResult PostToDialogExpressionRelationForDocumentsQueryResult(DialogExpression expression)
        {
            var hits = Find(expression);
            // SortOrder is never read, so hits keep the order of the document elements in the
            // store, whereas the server sorts them by the given fields.
            int count = expression.Count > 0 ? expression.Count : hits.Count;
            return new DocumentsQueryResult
            {
                Count = new CountPlusValue { Value = hits.Count },
                Items = hits.Take(count).Select(d => new Document(Cabinet, d)).ToList(),
            };
        }

        internal List<XElement> Find(DialogExpression expression)
        {
            var store = Cabinet.Connection.Store;
            var cabinet = store.Cabinet(store.Read(), Cabinet.Id);
            var conditions = expression.Condition ?? new List<DialogExpressionCondition>();
            Func<XElement, DialogExpressionCondition, bool> matches = (d, c) =>
            {
                string value = (string)d.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == c.DBName) ?? "";
                return c.Value.Any(v => Matches(value, v));
            };
            return cabinet.Elements("document").Where(d => (bool?)d.Attribute("current") != false && (conditions.Count == 0
                || (expression.Operation == DialogExpressionOperation.Or ? conditions.Any(c => matches(d, c)) : conditions.All(c => matches(d, c))))).ToList();
        }

        private static bool Matches(string value, string pattern)
        {
            if (pattern == "EMPTY()")
                return value == "";
            if (pattern == "NOT EMPTY()" || pattern == "NOTEMPTY()")
                return value != "";
            var regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                if (pattern[i] == '\\' && i + 1 < pattern.Length)
                    regex.Append(Regex.Escape(pattern[++i].ToString()));
                else
                    regex.Append(pattern[i] == '*' ? ".*" : pattern[i] == '?' ? "." : Regex.Escape(pattern[i].ToString()));
            }
            return Regex.IsMatch(value, regex.Append('$').ToString(), RegexOptions.IgnoreCase);
        }
    }

    public enum DialogExpressionOperation { And, Or }

    public class DialogExpression
    {
        public DialogExpressionOperation Operation { get; set; }
        public List<DialogExpressionCondition> Condition { get; set; }
        public int Count { get; set; }
        public List<SortedField> SortOrder { get; set; }
    }

    public class DialogExpressionCondition
    {
        public string DBName { get; set; }
        public List<string> Value { get; set; }

        public static DialogExpressionCondition Create(string dbName, params string[] values)
        {
            return new DialogExpressionCondition { DBName = dbName, Value = values.ToList() };
        }
    }

    public class SortedField
    {
        public string Field { get; set; }
    }

    public class CountPlusValue
    {
        public int Value { get; set; }
    }

    public class DocumentsQueryResult
    {
        public CountPlusValue Count { get; set; }
        public List<Document> Items { get; set; }
    }

    public class DocumentFlags
    {
        public bool IsCheckedOut { get; set; }
        public bool IsDBRecord { get; set; }
    }

    public class LockInfo
    {
        public string Operation { get; set; }
        public int Interval { get; set; }
    }

    public class CheckInActionParameters
    {
        public string DocumentVersion { get; set; }
        public string Comments { get; set; }
    }

    public class Document
    {
        internal FileCabinet Cabinet;

        internal Document(FileCabinet cabinet, XElement document)
        {
            Cabinet = cabinet;
            Id = (int)document.Attribute("id");
            FileCabinetId = cabinet.Id;
            Sections = document.Elements("section").Select(s => new Section(this, s)).ToList();
            // Every Item is read back as the stored string, whereas DocuWare returns typed values,
            // such as numbers and dates, that follow the field's type.
            Fields = document.Elements("f").Select(f => DocumentIndexField.Create((string)f.Attribute("n"), f.Value)).ToList();
            CreatedAt = (DateTime?)document.Attribute("stored") ?? DateTime.MinValue;
            CreatedBy = (string)document.Attribute("storedBy") ?? "";
            LastModified = (DateTime?)document.Attribute("modified") ?? CreatedAt;
            LastModifiedBy = (string)document.Attribute("modifiedBy") ?? CreatedBy;
            Version = (string)document.Attribute("version");
            VersionComment = (string)document.Attribute("versionComment");
            FileSize = Sections.Sum(s => s.FileSize);
            TotalPages = Sections.Count;
            Flags = new DocumentFlags
            {
                IsCheckedOut = document.Attribute("checkedOutBy") != null,
                IsDBRecord = (bool?)document.Attribute("record") ?? false,
            };
            LockedBy = (string)document.Attribute("lockedBy");
        }

        public int Id { get; set; }
        public string FileCabinetId { get; set; }
        public List<Section> Sections { get; set; }
        public List<DocumentIndexField> Fields { get; set; }
        public DateTime CreatedAt { get; set; }
        public string CreatedBy { get; set; }
        public DateTime LastModified { get; set; }
        public string LastModifiedBy { get; set; }
        public string Version { get; set; }
        public string VersionComment { get; set; }
        public long FileSize { get; set; }
        public int TotalPages { get; set; }
        public DocumentFlags Flags { get; set; }
        public string LockedBy { get; set; }

        private void Change(Right right, Action<XElement, XElement> change)
        {
            if (!Cabinet.Rights.Contains(right))
                throw new WebException($"Forbidden: no right '{right}' on document {Id}.", WebExceptionStatus.ProtocolError);
            var store = Cabinet.Connection.Store;
            store.Write(root =>
            {
                var document = store.Document(root, Cabinet.Id, Id);
                var lockedBy = (string)document.Attribute("lockedBy");
                if (lockedBy != null && !string.Equals(lockedBy, Cabinet.Connection.UserName, StringComparison.OrdinalIgnoreCase))
                    throw new WebException($"Conflict: document {Id} is locked by {lockedBy}.", WebExceptionStatus.ProtocolError);
                change(root, document);
                document.SetAttributeValue("modified", DateTime.UtcNow);
                document.SetAttributeValue("modifiedBy", Cabinet.Connection.UserName);
            });
        }

        public DocumentIndexFields GetDocumentIndexFieldsFromFieldsRelation()
        {
            return new DocumentIndexFields { Field = Cabinet.GetDocument(Id).Fields };
        }

        /// <summary>Writes the given fields; the others keep their values.</summary>
        public DocumentIndexFields PutToFieldsRelationForDocumentIndexFields(DocumentIndexFields fields)
        {
            Change(Right.Edit, (root, document) => WriteFields(Cabinet, document, fields));
            return GetDocumentIndexFieldsFromFieldsRelation();
        }

        internal static void WriteFields(FileCabinet cabinet, XElement document, DocumentIndexFields fields)
        {
            foreach (var field in fields?.Field ?? new List<DocumentIndexField>())
            {
                if (!cabinet.Fields.Any(f => f.DBFieldName == field.FieldName))
                    throw new WebException($"Field '{field.FieldName}' does not exist.", WebExceptionStatus.ProtocolError);
                var element = document.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == field.FieldName);
                if (element == null)
                    document.Add(element = new XElement("f", new XAttribute("n", field.FieldName)));
                // The value is stored as its ToString text, with no check against the field's
                // type, which the DocuWare server does check.
                element.Value = field.ToString();
            }
        }

        public void DeleteSelfRelation()
        {
            Change(Right.Delete, (root, document) =>
            {
                foreach (var section in document.Elements("section"))
                    Cabinet.Connection.Store.DeleteContent(section);
                document.Remove();
            });
        }

        public string PostToLockRelationForString(LockInfo info)
        {
            Change(Right.Edit, (root, document) => document.SetAttributeValue("lockedBy", Cabinet.Connection.UserName));
            return Cabinet.Connection.UserName;
        }

        public void DeleteLockRelation()
        {
            Change(Right.Edit, (root, document) =>
            {
                if (document.Attribute("lockedBy") == null)
                    throw new WebException($"Not found: document {Id} holds no lock.", WebExceptionStatus.ProtocolError);
                document.SetAttributeValue("lockedBy", null);
            });
        }

        public void PostToCheckoutDocumentRelation()
        {
            Change(Right.Edit, (root, document) =>
            {
                if (document.Attribute("checkedOutBy") != null)
                    throw new WebException($"Conflict: document {Id} is checked out.", WebExceptionStatus.ProtocolError);
                document.SetAttributeValue("checkedOutBy", Cabinet.Connection.UserName);
            });
        }

        /// <summary>Ends a check-out; with files, they become a new version of the document, which is returned.</summary>
        public Document PostToCheckInFromFileSystemRelationForDocument(CheckInActionParameters parameters, params string[] files)
        {
            int id = Id;
            Change(Right.Update, (root, document) =>
            {
                document.SetAttributeValue("checkedOutBy", null);
                if (files.Length == 0)
                    return;
                var cabinet = document.Parent;
                id = cabinet.Elements("document").Max(d => (int)d.Attribute("id")) + 1;
                var version = new XElement("document", new XAttribute("id", id), new XAttribute("stored", DateTime.UtcNow), new XAttribute("storedBy", Cabinet.Connection.UserName),
                    new XAttribute("versionOf", (string)document.Attribute("versionOf") ?? Id.ToString()), new XAttribute("version", parameters.DocumentVersion),
                    new XAttribute("versionComment", parameters.Comments ?? ""), document.Elements("f"));
                foreach (var file in files)
                    Cabinet.Connection.Store.AddSection(version, file);
                document.SetAttributeValue("current", false);
                cabinet.Add(version);
            });
            return Cabinet.GetDocument(id);
        }

        /// <summary>Every version of the document, the first first.</summary>
        public DocumentsQueryResult GetDocumentsQueryResultFromVersionHistoryRelation()
        {
            var store = Cabinet.Connection.Store;
            var document = store.Document(store.Read(), Cabinet.Id, Id);
            string chain = (string)document.Attribute("versionOf") ?? Id.ToString();
            var versions = document.Parent.Elements("document").Where(d => (string)d.Attribute("id") == chain || (string)d.Attribute("versionOf") == chain)
                .Select(d => new Document(Cabinet, d)).ToList();
            return new DocumentsQueryResult { Count = new CountPlusValue { Value = versions.Count }, Items = versions };
        }

        /// <summary>Appends the file as a new section.</summary>
        public Section PostToSectionsRelationForSection(string file)
        {
            Change(Right.Update, (root, document) => Cabinet.Connection.Store.AddSection(document, file));
            return Cabinet.GetDocument(Id).Sections.Last();
        }
    }

    public class Section
    {
        private readonly Document _document;

        internal Section(Document document, XElement section)
        {
            _document = document;
            Id = (string)section.Attribute("id");
            OriginalFileName = (string)section.Attribute("name");
            ContentType = (string)section.Attribute("type") ?? "application/octet-stream";
            var content = document.Cabinet.Connection.Store.ContentFile(Id);
            FileSize = File.Exists(content) ? new FileInfo(content).Length : 0;
        }

        public string Id { get; set; }
        public string OriginalFileName { get; set; }
        public string ContentType { get; set; }
        public long FileSize { get; set; }

        public Stream GetStreamFromFileDownloadRelation()
        {
            var content = _document.Cabinet.Connection.Store.ContentFile(Id);
            return File.Exists(content) ? (Stream)File.OpenRead(content) : new MemoryStream();
        }

        /// <summary>The text of a text section; other sections have none.</summary>
        public string GetDocumentContentFromTextshotRelation()
        {
            var content = _document.Cabinet.Connection.Store.ContentFile(Id);
            return ContentType.StartsWith("text/") && File.Exists(content) ? File.ReadAllText(content) : string.Empty;
        }

        /// <summary>
        /// Unlike the document changes that go through Change, this delete checks no right and no
        /// lock, whereas the DocuWare server refuses it to a user without the right.
        /// </summary>
        public void DeleteSelfRelation()
        {
            var store = _document.Cabinet.Connection.Store;
            store.Write(root =>
            {
                var section = store.Document(root, _document.Cabinet.Id, _document.Id).Elements("section").First(s => (string)s.Attribute("id") == Id);
                store.DeleteContent(section);
                section.Remove();
            });
        }
    }

    public class DocumentIndexFields
    {
        public List<DocumentIndexField> Field { get; set; }

        public DocumentIndexField this[string fieldName] => Field?.FirstOrDefault(f => f.FieldName == fieldName);
    }

    public class DocumentIndexField
    {
        public string FieldName { get; set; }
        public object Item { get; set; }

        public static DocumentIndexField Create(string fieldName, object value)
        {
            return new DocumentIndexField { FieldName = fieldName, Item = value };
        }

        public override string ToString()
        {
            return Item?.ToString() ?? "";
        }
    }
}
