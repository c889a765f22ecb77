using System;
using System.Collections.Generic;
using System.IO;
using Telmevio.Docuware;
using Telmevio.Docuware.PlatformServices;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The rules of PlatformServicesProxy that no job's test reaches: what a dialog or a basket lets through, and the platform address.</summary>
    public class ProxyTests : TestServer
    {
        [Fact]
        public void DialogsAndBasketsTakeOnlyTheirFieldsAndThePlatformAddressFollowsTheServer()
        {
            var proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin", Organization = "Telmevio" };
            proxy.Login("");
            // With a dialog only its fields are written; an empty value clears a field.
            proxy.ModifyDocumentMetadata(Invoices, 1, Values("COMPANY", "Neu GmbH", "DOCNO", "", "NOTES", "not in the dialog"), "a1b2c3d4-1001-4000-8000-000000000011");
            var changed = proxy.GetDocumentFromFileCabinet(Invoices, 1).MetadataList;
            Assert.Equal(("Neu GmbH", "", ""), (changed["COMPANY"].FieldValue, changed["DOCNO"].FieldValue, changed["NOTES"].FieldValue));
            // The basket has no NOTES field, which the server would refuse.
            string scan = Path.Combine(Root, "scan.txt");
            File.WriteAllText(scan, "scan");
            Assert.True(proxy.WebBasketStoreDocument(Basket, new Document { Files = new List<string> { scan }, MetadataList = Values("COMPANY", "Weber AG", "NOTES", "not in the basket") }) > 0);
            Assert.Equal("http://dwserver/DocuWare/Platform", proxy.GetPlatformUrl());
            proxy.DocuwareServer = "https://dwserver:8443/x";
            Assert.Equal("https://dwserver:8443/DocuWare/Platform", proxy.GetPlatformUrl());
        }
    }
}
