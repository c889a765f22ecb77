using System;
using System.Collections.Generic;
using System.Linq;
using Telmevio.Docuware;
using Xunit;
using static ArchivExplorer.Tests.TestServer;

namespace ArchivExplorer.Tests
{
    /// <summary>The rules of the model that listing, storing and versioning rest on.</summary>
    public class ModelRulesTests
    {
        [Fact]
        public void MetadataCollectionRules()
        {
            var c = Values("Company", "A", "TYPE", "EMPTY()", "NOTE", " ");
            c.SetValue("company", "B", false);
            c.SetValue("MISSING", "x", false);
            Assert.Equal("B", c["COMPANY"].FieldValue);
            Assert.False(c.Contains("MISSING"));
            var clone = c.Clone();
            clone.SetValue("COMPANY", "C", false);
            Assert.Equal("B", c["COMPANY"].FieldValue);
            c.ClearEntriesContains("EMPTY()");
            c.ClearEmptyEntries();
            Assert.Equal(new[] { "Company" }, c.Select(m => m.FieldName));
            var target = Values("COMPANY", "", "YEAR", "");
            target.Merge(Values("COMPANY", "X", "OTHER", "Y"), false);
            Assert.Equal(new[] { "COMPANY=X", "YEAR=" }, target.Select(m => m.FieldName + "=" + m.FieldValue));
            var common = MetadataCollection.GetIntersectingCollection(new List<MetadataCollection> { Values("A", "1", "B", "2"), Values("A", "1", "B", "3") });
            Assert.Equal(new[] { "A" }, common.Select(m => m.FieldName));
        }

        [Fact]
        public void DataStringHoldsKeyValuePairsInUtc()
        {
            var document = new Document
            {
                FileSize = 2048,
                IsCheckedOut = true,
                ModificationDate = new DateTime(2026, 5, 1, 12, 0, 0, DateTimeKind.Utc),
                StoreUser = "admin",
                Version = new DocumentVersion(2, 1, "c"),
                MetadataList = Values("DOCNO", "A|B"),
            };
            string data = document.GetDataString();
            Assert.EndsWith("|", data);
            var pairs = data.TrimEnd('|').Split('|');
            var map = Enumerable.Range(0, pairs.Length / 2).ToDictionary(i => pairs[2 * i], i => pairs[2 * i + 1]);
            Assert.Equal(("True", "2048", "admin", "2.1", "c", "AB"), (map["DW_CO"], map["DW_SZ"], map["DW_SU"], map["DW_VN"], map["DW_VC"], map["DOCNO"]));
            Assert.Equal(document.ModificationDate, Convert.ToDateTime(map["DW_MD"]).ToUniversalTime());
        }

        [Fact]
        public void VersionsOrderByMajorThenMinor()
        {
            var v = new DocumentVersion(1, 9);
            Assert.True(v < new DocumentVersion(2, 0) && new DocumentVersion(2, 0) > v && v == new DocumentVersion(1, 9) && v != null);
            Assert.Equal("2.0", v.NextMajor(false).ToString());
            Assert.Equal("1.10", v.NextMinor().ToString());
            v.Increment(DocumentVersion.Incrementation.Major);
            Assert.Equal("2.0", v.ToString());
        }

        [Theory]
        [InlineData("pdf", "a.PDF")]
        [InlineData("tif", "a.DWTIFF")]
        [InlineData("tif", "a.tif", "b.jpg")]
        [InlineData("zip", "a.tif", "b.docx")]
        [InlineData("", new string[0])]
        public void VirtualExtensionFollowsTheFiles(string expected, params string[] files)
        {
            Assert.Equal(expected, DocuwareProxyBase.GetVirtualExtension(files.ToList()));
        }
    }
}
