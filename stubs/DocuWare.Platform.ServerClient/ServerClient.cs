// Stand-in for the DocuWare Platform .NET client (DocuWare.Platform.ServerClient): the members the
// project calls, each working on the file-backed server of ServerStore.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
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

        public List<Organization> Organizations
        {
            get
            {
                var org = Store.Read().Element("organization");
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
            return new Dialog { Id = Id, DisplayName = DisplayName, Type = Type, Query = new DialogQuery { Cabinet = Cabinet } };
        }
    }

    public class Dialog
    {
        public string Id { get; set; }
        public string DisplayName { get; set; }
        public DialogTypes Type { get; set; }
        public DialogQuery Query { get; set; }
    }

    public class DialogQuery
    {
        internal FileCabinet Cabinet;

        /// <summary>
        /// Runs the search on the server: the conditions are joined by the expression's operation,
        /// the values of one condition by "or". EMPTY() matches an empty field, "*" and "?" are
        /// wildcards, other values compare without regard to case. Count limits the items; the
        /// result's Count is the number of all hits.
        /// </summary>
        public DocumentsQueryResult PostToDialogExpressionRelationForDocumentsQueryResult(DialogExpression expression)
        {
            var store = Cabinet.Connection.Store;
            var cabinet = store.Cabinet(store.Read(), Cabinet.Id);
            var conditions = expression.Condition ?? new List<DialogExpressionCondition>();
            Func<XElement, DialogExpressionCondition, bool> matches = (d, c) =>
            {
                string value = (string)d.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == c.DBName) ?? "";
                return c.Value.Any(v => Matches(value, v));
            };
            var hits = cabinet.Elements("document").Where(d => conditions.Count == 0
                || (expression.Operation == DialogExpressionOperation.Or ? conditions.Any(c => matches(d, c)) : conditions.All(c => matches(d, c)))).ToList();
            int count = expression.Count > 0 ? expression.Count : hits.Count;
            return new DocumentsQueryResult
            {
                Count = new CountPlusValue { Value = hits.Count, HasMore = hits.Count > count },
                Items = hits.Take(count).Select(d => new Document(Cabinet, d)).ToList(),
            };
        }

        private static bool Matches(string value, string pattern)
        {
            if (pattern == "EMPTY()")
                return value == "";
            if (pattern == "NOTEMPTY()")
                return value != "";
            var regex = "^" + Regex.Escape(pattern).Replace("\\*", ".*").Replace("\\?", ".") + "$";
            return Regex.IsMatch(value, regex, RegexOptions.IgnoreCase);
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
        public bool HasMore { get; set; }
    }

    public class DocumentsQueryResult
    {
        public CountPlusValue Count { get; set; }
        public List<Document> Items { get; set; }
    }

    public class Document
    {
        internal FileCabinet Cabinet;

        internal Document(FileCabinet cabinet, XElement document)
        {
            Cabinet = cabinet;
            Id = (int)document.Attribute("id");
            FileCabinetId = cabinet.Id;
            Sections = document.Elements("section").Select(s => new Section { Id = (string)s.Attribute("id"), OriginalFileName = (string)s.Attribute("name") }).ToList();
            Fields = document.Elements("f").Select(f => DocumentIndexField.Create((string)f.Attribute("n"), f.Value)).ToList();
        }

        public int Id { get; set; }
        public string FileCabinetId { get; set; }
        public List<Section> Sections { get; set; }
        public List<DocumentIndexField> Fields { get; set; }

        public DocumentIndexFields GetDocumentIndexFieldsFromFieldsRelation()
        {
            var store = Cabinet.Connection.Store;
            return new DocumentIndexFields { Field = new Document(Cabinet, store.Document(store.Read(), Cabinet.Id, Id)).Fields };
        }

        /// <summary>Writes the given fields; the others keep their values.</summary>
        public DocumentIndexFields PutToFieldsRelationForDocumentIndexFields(DocumentIndexFields fields)
        {
            var store = Cabinet.Connection.Store;
            store.Write(root =>
            {
                var document = store.Document(root, Cabinet.Id, Id);
                foreach (var field in fields.Field)
                {
                    if (!Cabinet.Fields.Any(f => f.DBFieldName == field.FieldName))
                        throw new WebException($"Field '{field.FieldName}' does not exist.", WebExceptionStatus.ProtocolError);
                    var element = document.Elements("f").FirstOrDefault(f => (string)f.Attribute("n") == field.FieldName);
                    if (element == null)
                        document.Add(element = new XElement("f", new XAttribute("n", field.FieldName)));
                    element.Value = field.ToString();
                }
            });
            return GetDocumentIndexFieldsFromFieldsRelation();
        }
    }

    public class Section
    {
        public string Id { get; set; }
        public string OriginalFileName { get; set; }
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
