// Stand-in for a DocuWare server: the server's data is kept in files. Each server host is a folder
// below the root folder that the environment variable DW_SERVER_ROOT names; the folder holds
// server.xml (organisation, users, file cabinets and baskets with their fields, dialogs and
// documents) and files/ (the documents' section contents). Every call reads the current file, and
// every change writes it back, so several processes see one server.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace DocuWare.Platform.ServerClient
{
    internal class ServerStore
    {
        internal readonly string Folder;
        private string FileName => Path.Combine(Folder, "server.xml");

        private ServerStore(string folder)
        {
            Folder = folder;
        }

        internal static ServerStore Open(Uri serviceUri)
        {
            string root = Environment.GetEnvironmentVariable("DW_SERVER_ROOT") ?? "";
            string folder = Path.Combine(root, serviceUri.Host.ToLowerInvariant());
            if (root == "" || !File.Exists(Path.Combine(folder, "server.xml")))
                throw new WebException($"The remote name could not be resolved: '{serviceUri.Host}'", WebExceptionStatus.NameResolutionFailure);
            return new ServerStore(folder);
        }

        internal XElement Read()
        {
            lock (typeof(ServerStore))
                return XDocument.Load(FileName).Root;
        }

        internal void Write(Action<XElement> change)
        {
            lock (typeof(ServerStore))
            {
                var root = XDocument.Load(FileName).Root;
                change(root);
                root.Document.Save(FileName);
            }
        }

        internal XElement Cabinet(XElement root, string id)
        {
            var cabinet = root.Elements("cabinet").FirstOrDefault(c => string.Equals((string)c.Attribute("id"), id, StringComparison.OrdinalIgnoreCase));
            if (cabinet == null)
                throw new WebException($"File cabinet '{id}' not found.", WebExceptionStatus.ProtocolError);
            return cabinet;
        }

        internal string ContentFile(string sectionId)
        {
            return Path.Combine(Folder, "files", sectionId);
        }

        /// <summary>Adds the file as a section of the document and keeps its content.</summary>
        internal void AddSection(XElement document, string file)
        {
            int number = document.Elements("section").Count() + 1;
            string id = (string)document.Attribute("id") + "-" + number;
            while (File.Exists(ContentFile(id)))
                id += "x";
            Directory.CreateDirectory(Path.Combine(Folder, "files"));
            File.Copy(file, ContentFile(id));
            string type = Path.GetExtension(file).Equals(".txt", StringComparison.OrdinalIgnoreCase) ? "text/plain" : "application/octet-stream";
            document.Add(new XElement("section", new XAttribute("id", id), new XAttribute("name", Path.GetFileName(file)), new XAttribute("type", type)));
        }

        internal void DeleteContent(XElement section)
        {
            File.Delete(ContentFile((string)section.Attribute("id")));
        }

        internal XElement Document(XElement root, string cabinetId, int id)
        {
            var document = Cabinet(root, cabinetId).Elements("document").FirstOrDefault(d => (int)d.Attribute("id") == id);
            if (document == null)
                throw new WebException($"Document {id} not found.", WebExceptionStatus.ProtocolError);
            return document;
        }
    }
}
