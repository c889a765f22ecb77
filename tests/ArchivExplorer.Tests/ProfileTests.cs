using System;
using System.Linq;
using Telmevio.ArchiveXplorer;
using Telmevio.Common;
using Telmevio.Configuration.Legacy;
using Telmevio.Docuware;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>A configuration written the way the admin tool writes it, read by the extension.</summary>
    public class ProfileTests : TestServer
    {
        private static void WriteAdminConfiguration(bool withStoreDialog = true)
        {
            var s = new Settings("ArchivExplorer");
            s.SaveSetting("USER", "admin");
            s.SaveSetting("PASSWORD", Crypt.QuickEncrypt("admin"));
            s.SaveSetting("SERVER", "dwserver");
            s.SaveSetting("ORGANISATION", "Telmevio");
            s.SaveSetting("LANGUAGE", "0");
            s.SaveSetting("SETTINGS", "Rechnungen\\Eingang;Verträge");
            s.SaveSetting("Rechnungen\\Eingang", "Config1", "ConfigurationNames");
            s.SaveSetting("Verträge", "Config2", "ConfigurationNames");
            foreach (var kv in new[] {
                new[] { "GUID", Invoices.ToString() }, new[] { "TREE", "COMPANY,DOCTYPE" }, new[] { "FILENAME", "DOCNO" },
                new[] { "TIFASPDF", "True" }, new[] { "SHOWSTOREDIALOG", "False" }, new[] { "SHOWDELETEEMPTY", "True" },
                new[] { "DIALOGID", "a1b2c3d4-1000-4000-8000-000000000011" }, new[] { "DIALOGIDSEARCH", "" },
                new[] { "DIALOGIDS", withStoreDialog ? "a1b2c3d4-3000-4000-8000-000000000011" : "" }, new[] { "DIALOGIDI", "a1b2c3d4-2000-4000-8000-000000000011" },
                new[] { "SELECTIV", "True" }, new[] { "WEBCLIENTURL", "http://dwserver/DocuWare/Platform/WebClient" },
                new[] { "COLUMNS", "DOCDATE,AMOUNT" }, new[] { "COLUMNSTEXT", "Belegdatum,Betrag" }, new[] { "COLUMNFORMATS", "Date,Decimal" },
                new[] { "SHOWCHECKEDOUT", "True" }, new[] { "SHOWEMPTYFOLDERS", "False" }, new[] { "FOLDERSASINDEX", "True" },
                new[] { "HIDESYSTEM", "False" }, new[] { "EXTENSIONFIELD", "EXT" }, new[] { "DEFAULTCLICK", "5" },
                new[] { "PROPERTYCREATIONDATE", "DOCDATE" }, new[] { "WEBCLIENTDIALOGS", "True" }, new[] { "WEBBASKETNAME", "Web basket" } })
                s.SaveSetting(kv[0], kv[1], "Config1");
            s.SaveSetting("GUID", Contracts.ToString(), "Config2");
            s.SaveSetting("TREE", "COMPANY", "Config2");
            s.SaveSetting("DIALOGID", "b1b2c3d4-1000-4000-8000-000000000012", "Config2");
            s.SaveSetting("DIALOGIDI", "b1b2c3d4-2000-4000-8000-000000000012", "Config2");
        }

        [Fact]
        public void AdminConfigurationBecomesProfilesWithEveryValue()
        {
            WriteAdminConfiguration();
            LegacySettingsProvider.Configs.Initialize(true, false);
            Assert.Equal(new[] { "Rechnungen\\Eingang", "Verträge" }, LegacySettingsProvider.Configs.GetConfigNames());
            var p = LegacySettingsProvider.Configs.GetProfile("rechnungen\\eingang");
            Assert.Equal(("admin", "admin", "dwserver", "Telmevio", "DE"), (p.DocuwareUserName, p.DocuwarePassword, p.DocuwareServer, p.DocuwareOrganization, p.Language));
            Assert.Equal(Invoices, p.FileCabinetGuid);
            Assert.Equal(new[] { "COMPANY", "DOCTYPE" }, p.Tree);
            Assert.Equal("DOCTYPE", p.GetTreeItem(2));
            Assert.Null(p.GetTreeItem(3));
            Assert.Equal(new Guid("a1b2c3d4-1000-4000-8000-000000000011"), p.SearchDialogGuid);
            Assert.Equal(new Guid("a1b2c3d4-3000-4000-8000-000000000011"), p.StoreDialogGuid);
            Assert.Equal(new Guid("a1b2c3d4-2000-4000-8000-000000000011"), p.InfoDialogGuid);
            Assert.Equal(new[] { "DOCDATE:Belegdatum:DateTime", "AMOUNT:Betrag:String" }, p.Columns.Select(c => $"{c.DatabaseName}:{c.DisplayName}:{c.FieldType.Name}"));
            Assert.Equal("DOCNO", p.FileNameField);
            Assert.True(p.ShowTiffAsPdf && !p.ShowStoreDialog && p.ShowDeleteEmptyFieldsCheckbox && p.IsSelective && p.ShowCheckedOut && p.FolderAsIndex && p.WebClientAvailable && p.WebclientDialogs);
            Assert.False(p.ShowEmptyFolders || p.HideStoreUser);
            Assert.Equal((5, "EXT", "DOCDATE", "Web basket"), (p.DefaultContextEntry, p.FileExtensionField, p.PropertyFieldCreationDate, p.WebbasketName));
            Assert.Equal((0, 10), (p.MaximumResults, p.MaximumRecentLocations));
        }

        [Fact]
        public void ConfigurationWithoutStoreDialogStillLoads()
        {
            WriteAdminConfiguration(withStoreDialog: false);
            LegacySettingsProvider.Configs.Initialize(true, false);
            Assert.Equal(Guid.Empty, LegacySettingsProvider.Configs.GetProfile("Rechnungen\\Eingang").StoreDialogGuid);
            Assert.NotNull(LegacySettingsProvider.Configs.GetProfile("Verträge"));
        }
    }
}
