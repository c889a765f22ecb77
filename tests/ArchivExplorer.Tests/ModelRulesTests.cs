using System.Linq;
using Telmevio.Docuware;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The model's rule for a document's shown extension, whose branches the listings of the demo documents do not all reach.</summary>
    public class ModelRulesTests
    {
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
