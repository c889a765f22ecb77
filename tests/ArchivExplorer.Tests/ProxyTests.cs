using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Telmevio.Docuware;
using Telmevio.Docuware.PlatformServices;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>PlatformServicesProxy against a copy of the demo server, member group by member group.</summary>
    public class ProxyTests : TestServer
    {
        private readonly PlatformServicesProxy _proxy;
        private readonly string _work = Path.Combine(Path.GetTempPath(), "work-" + Guid.NewGuid().ToString("N"));

        public ProxyTests()
        {
            Directory.CreateDirectory(_work);
            _proxy = Connect("admin", "admin");
        }

        public override void Dispose()
        {
            Directory.Delete(_work, true);
            base.Dispose();
        }

        private static PlatformServicesProxy Connect(string user, string password)
        {
            var proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = user, Password = password, Organization = "Telmevio" };
            proxy.Login("");
            return proxy;
        }

        private string LocalFile(string name, string text)
        {
            string path = Path.Combine(_work, name);
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void LoginTakesTheProfilesAccountAndRefusesAWrongPassword()
        {
            Assert.True(_proxy.IsConnected);
            Assert.Equal("Anna Admin", _proxy.GetSessionInfo().UserDisplayName);
            Assert.Throws<WebException>(() => Connect("admin", "wrong"));
            _proxy.Logout();
            Assert.False(_proxy.IsConnected);
        }

        [Fact]
        public void TreeLevelsAndFolderDocumentsComeFromTheServer()
        {
            var dialog = new Guid("a1b2c3d4-1000-4000-8000-000000000011");
            Assert.Equal(new[] { "Fischer KG", "Müller GmbH", "Schmidt & Co", "Weber AG" }, _proxy.GetSelectList(Invoices, dialog, "COMPANY", null, true));
            Assert.Equal(new[] { "Angebot", "Lieferschein", "Rechnung" }, _proxy.GetSelectList(Invoices, dialog, "DOCTYPE", Values("COMPANY", "Weber AG"), true));
            // A folder lists what lies exactly there: quoted values, deeper levels EMPTY().
            var documents = _proxy.SearchFileCabinetFast(Invoices, Values("COMPANY", "\"Schmidt & Co\"", "DOCTYPE", "\"Lieferschein\""), SearchMode.ssmExact, "EXT", true, 0, false);
            Assert.Equal(new[] { 1, 13, 25 }, documents.Select(d => d.DocumentId));
            Assert.Equal(2, _proxy.SearchFileCabinetFast(Invoices, Guid.Empty, Values("COMPANY", "Schmidt*"), SearchMode.ssmExact, null, true, 2, false).Count);
            Assert.Empty(_proxy.SearchFileCabinetFast(Invoices, Values("COMPANY", "\"Schmidt\\*\""), SearchMode.ssmExact, null, true, 0, false));
        }

        [Fact]
        public void DocumentCarriesItsIndexDataAndFiles()
        {
            var document = _proxy.GetDocumentFromFileCabinet(Invoices, 4);
            Assert.Equal(new[] { "RE-1004.tif", "RE-1004-anlage.docx" }, document.Files);
            Assert.Equal("RE-1004", document.MetadataList["DOCNO"].FieldValue);
            Assert.Equal(("zip", "", "admin", 2), (document.VirtualExtension, document.VirtualExtensionPdf, document.StoreUser, document.PageCount));
            var files = _proxy.ExportDocument(Invoices, 4, null);
            Assert.Equal(new[] { "RE-1004.tif", "RE-1004-anlage.docx" }, files.Select(f => Path.GetFileName(f.Path)));
            Assert.True(files.All(f => new FileInfo(f.Path).Length > 0));
            Assert.Equal("VE-1002 Weber AG", _proxy.GetDocumentFulltext(Contracts, 2).Trim());
        }

        [Fact]
        public void StoredDocumentsAndRecordsCanBeFoundChangedAndDeleted()
        {
            var index = _proxy.NewMetadataList(Invoices);
            index.SetValue("COMPANY", "Neu AG", false);
            index.SetValue("DOCNO", "NEW-1", false);
            int id = _proxy.StoreDocument(Invoices, new Document { Files = new List<string> { LocalFile("new.txt", "new text") }, MetadataList = index });
            _proxy.StoreDbRecord(Invoices, Values("COMPANY", "Leer GmbH"));
            var found = _proxy.SearchFileCabinetFast(Invoices, Values("COMPANY", "\"Neu AG\""), SearchMode.ssmExact, null, true, 0, false).Single();
            Assert.Equal((id, "txt"), (found.DocumentId, found.VirtualExtension));
            Assert.True(_proxy.SearchFileCabinetFast(Invoices, Values("COMPANY", "Leer GmbH"), SearchMode.ssmExact, null, true, 0, false).Single().NoDocument);
            // With a dialog only its fields are written; an empty value clears a field.
            _proxy.ModifyDocumentMetadata(Invoices, id, Values("COMPANY", "Neu GmbH", "DOCNO", "", "NOTES", "not in the dialog"), "a1b2c3d4-1001-4000-8000-000000000011");
            var changed = _proxy.GetDocumentFromFileCabinet(Invoices, id).MetadataList;
            Assert.Equal(("Neu GmbH", "", ""), (changed["COMPANY"].FieldValue, changed["DOCNO"].FieldValue, changed["NOTES"].FieldValue));
            _proxy.DeleteDocument(Invoices, id);
            Assert.Throws<WebException>(() => _proxy.GetDocumentFromFileCabinet(Invoices, id));
        }

        [Fact]
        public void FilesAreReplacedAppendedAndVersioned()
        {
            _proxy.UpdateDocument(Invoices, new Document { DocumentId = 1, Files = new List<string> { LocalFile("edited.docx", "edited") } }, UpdateMode.VersionFileOnly);
            var document = _proxy.GetDocumentFromFileCabinet(Invoices, 1);
            Assert.Equal(new[] { "edited.docx" }, document.Files);
            document.Files.Add(LocalFile("page2.txt", "page 2"));
            _proxy.AttachDocument(Invoices, document);
            Assert.Equal(new[] { "edited.docx", "page2.txt" }, _proxy.GetDocumentFromFileCabinet(Invoices, 1).Files);

            Assert.True(_proxy.IsVersioningActivated(Contracts));
            Assert.Equal("1.0", _proxy.GetCurrentDocumentVersion(Contracts, 1).ToString());
            int newId = _proxy.StoreDocumentVersion(Contracts, new Document { DocumentId = 1, Files = new List<string> { LocalFile("v2.txt", "second") } }, new DocumentVersion(2, 0, "reworked"));
            var history = _proxy.GetDocumentVersionHistory(Contracts, newId);
            Assert.Equal(new[] { "1.0", "2.0" }, history.Select(d => d.Version.ToString()));
            Assert.Equal("reworked", _proxy.GetCurrentDocumentVersion(Contracts, newId).Comment);
            Assert.DoesNotContain(1, _proxy.SearchFileCabinetFast(Contracts, new MetadataCollection(), SearchMode.ssmExact, null, true, 0, false).Select(d => d.DocumentId));
        }

        [Fact]
        public void CheckOutLocksAndRightsAreKeptPerUser()
        {
            _proxy.CheckoutDocument(Invoices, 2);
            Assert.True(_proxy.IsDocumentCheckedOut(Invoices, 2));
            Assert.DoesNotContain(2, _proxy.SearchFileCabinetFast(Invoices, new MetadataCollection(), SearchMode.ssmExact, null, false, 0, false).Select(d => d.DocumentId));
            _proxy.CheckinDocument(Invoices, 2);
            Assert.False(_proxy.IsDocumentCheckedOut(Invoices, 2));

            var demo = Connect("demo", "demo");
            Assert.Equal(4, demo.GetRights(Invoices, 0).Count);
            Assert.Empty(demo.GetRights(Contracts, 0));
            _proxy.LockDocument(Invoices, 3);
            Assert.Equal(new[] { Rights.DWRIGHT_STOREDOCUMENT }, demo.GetRights(Invoices, 3).ToArray());
            Assert.Throws<WebException>(() => demo.ModifyDocumentMetadata(Invoices, 3, Values("NOTES", "x"), null));
            _proxy.UnlockDocument(Invoices, 3);
            demo.ModifyDocumentMetadata(Invoices, 3, Values("NOTES", "x"), null);
            Assert.False(demo.HasRight(Rights.DWRIGHT_STOREDOCUMENT, Contracts, 0));
        }

        [Fact]
        public void BasketsPlatformUrlAndLoginToken()
        {
            var basket = _proxy.GetWebBaskets(false).Single();
            Assert.Equal(("Web basket", Basket), (basket.Name, basket.Guid));
            Assert.DoesNotContain(Basket, _proxy.GetFileCabinets(false).Select(c => c.Guid));
            var document = new Document { Files = new List<string> { LocalFile("scan.txt", "scan") }, MetadataList = Values("COMPANY", "Weber AG", "NOTES", "not in the basket") };
            Assert.True(_proxy.WebBasketStoreDocument(Basket, document) > 0);
            Assert.Equal("http://dwserver/DocuWare/Platform", _proxy.GetPlatformUrl());
            _proxy.DocuwareServer = "https://dwserver:8443/x";
            Assert.Equal("https://dwserver:8443/DocuWare/Platform", _proxy.GetPlatformUrl());
            Assert.NotEqual(_proxy.GetLoginToken(true), _proxy.GetLoginToken(true));
        }
    }
}
