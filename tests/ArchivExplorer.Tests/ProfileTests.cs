/*
 * Reads a configuration saved in the admin tool's layout through LegacySettingsProvider.Configs
 * and checks every value of the profiles it yields. Each test writes the settings with
 * WriteAdminConfiguration first, then calls Initialize, and only after that asks for names and
 * profiles.
 */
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
        [Fact]
        public void AdminConfigurationBecomesProfilesWithEveryValue()
        {
            WriteAdminConfiguration();
            LegacySettingsProvider.Configs.Initialize(true, false);
            Assert.Equal(new[] { "Rechnungen\\Eingang", "Verträge" }, LegacySettingsProvider.Configs.GetConfigNames());
            // Asked for in lower case, the lookup still finds "Rechnungen\Eingang", so profile
            // names are matched without regard to case.
            var p = LegacySettingsProvider.Configs.GetProfile("rechnungen\\eingang");
            // The password was saved through Crypt.QuickEncrypt and comes back plain, and LANGUAGE
            // "0" comes back as "DE".
            Assert.Equal(("admin", "admin", "dwserver", "Telmevio", "DE"), (p.DocuwareUserName, p.DocuwarePassword, p.DocuwareServer, p.DocuwareOrganization, p.Language));
            Assert.Equal(Invoices, p.FileCabinetGuid);
            Assert.Equal(new[] { "COMPANY", "DOCTYPE" }, p.Tree);
            // Levels count from 1 here: level 2 is the second TREE entry, and level 3 lies past
            // the end and gives null.
            Assert.Equal("DOCTYPE", p.GetTreeItem(2));
            Assert.Null(p.GetTreeItem(3));
            // DIALOGIDSEARCH is saved empty, and the search dialog takes DIALOGID's value instead.
            Assert.Equal(new Guid("a1b2c3d4-1000-4000-8000-000000000011"), p.SearchDialogGuid);
            Assert.Equal(new Guid("a1b2c3d4-3000-4000-8000-000000000011"), p.StoreDialogGuid);
            Assert.Equal(new Guid("a1b2c3d4-2000-4000-8000-000000000011"), p.InfoDialogGuid);
            // COLUMNFORMATS "Date,Decimal" yields the types DateTime and String.
            Assert.Equal(new[] { "DOCDATE:Belegdatum:DateTime", "AMOUNT:Betrag:String" }, p.Columns.Select(c => $"{c.DatabaseName}:{c.DisplayName}:{c.FieldType.Name}"));
            Assert.Equal("DOCNO", p.FileNameField);
            Assert.True(p.ShowTiffAsPdf && !p.ShowStoreDialog && p.ShowDeleteEmptyFieldsCheckbox && p.IsSelective && p.ShowCheckedOut && p.FolderAsIndex && p.WebClientAvailable && p.WebclientDialogs);
            Assert.False(p.ShowEmptyFolders || p.HideStoreUser);
            Assert.Equal((5, "EXT", "DOCDATE", "Web basket"), (p.DefaultContextEntry, p.FileExtensionField, p.PropertyFieldCreationDate, p.WebbasketName));
            // WriteAdminConfiguration saves neither of these values.
            Assert.Equal((0, 10), (p.MaximumResults, p.MaximumRecentLocations));
        }

        [Fact]
        public void ConfigurationWithoutStoreDialogStillLoads()
        {
            WriteAdminConfiguration(withStoreDialog: false);
            LegacySettingsProvider.Configs.Initialize(true, false);
            // An empty DIALOGIDS reads as Guid.Empty, and the rest of the profile still loads.
            Assert.Equal(Guid.Empty, LegacySettingsProvider.Configs.GetProfile("Rechnungen\\Eingang").StoreDialogGuid);
            Assert.NotNull(LegacySettingsProvider.Configs.GetProfile("Verträge"));
        }
    }
}
