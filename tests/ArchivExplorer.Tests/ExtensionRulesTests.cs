using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Telmevio.ArchiveXplorer;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The rules the browsing rests on: paths and criteria, item data, counts, recent locations.</summary>
    public class ExtensionRulesTests : TestServer
    {
        public ExtensionRulesTests()
        {
            var settings = WriteAdminConfiguration();
            settings.SaveSetting("TREE", "COMPANY,DOCTYPE,RATE", "Config1");
            settings.SaveSetting("MAXRESULTS", "25", "Config1");
            LegacySettingsProvider.Configs.Initialize(true, false);
        }

        /// <summary>
        /// Finds a non-public static or instance method by name. A Type target is called with a
        /// null instance, and any other target on its runtime type. The result is cast to T.
        /// </summary>
        private static T Call<T>(object target, string name, params object[] args) =>
            (T)(target as Type ?? target.GetType()).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance).Invoke(target is Type ? null : target, args);

        [Fact]
        public void PathsBecomeCriteria()
        {
            var folder = new ArchiveXplorerFolder(@"\Rechnungen\Eingang\Weber AG\*", @"Rechnungen\Eingang", 3, 0);
            // The internal path is what is left after the profile's path: the leading
            // \Rechnungen\Eingang\ is dropped, leaving the company level and the * level.
            Assert.Equal(@"Weber AG\*", folder.internalPath);
            // An empty "*" level also asks the next field to be empty; values are escaped and quoted.
            var criteria = folder.GetPathRelatedCriteria(false, @"Weber*\*", false, true);
            // Traced: the * inside the company value is escaped to \* and quoted, the * level
            // makes DOCTYPE a quoted EMPTY(), and RATE gets EMPTY() without quotes.
            Assert.Equal(new[] { "COMPANY=\"Weber\\*\"", "DOCTYPE=\"EMPTY()\"", "RATE=EMPTY()" }, criteria.Select(m => m.FieldName + "=" + m.FieldValue));
            criteria = folder.GetPathRelatedCriteria(true, "Weber AG", true, false, false);
            Assert.Equal(new[] { "COMPANY=Weber AG", "DOCTYPE=EMPTY()", "RATE=EMPTY()" }, criteria.Select(m => m.FieldName + "=" + m.FieldValue));
        }

        [Fact]
        public void ItemsReadTheirDataString()
        {
            var item = new ArchiveXplorerItem(@"\Verträge\Weber AG\2.txt", 2, "Verträge", "Verträge", "DW_SZ|12|dw_co|True|NOTE|a|b|");
            // The data string is name|value pairs: DW_SZ gives the size, dw_co gives the
            // checked-out flag, and the lower-case name note finds NOTE.
            Assert.Equal((12L, true, "a"), (item.FileSize, item.IsCheckedOut, item.GetDataValue("note")));
            Assert.Null(item.GetDataValue("MISSING"));
            Assert.Throws<FormatException>(() => new ArchiveXplorerItem(@"\x", 1, "Verträge", "Verträge", "DW_SZ|many|"));
            // A column sorts items that lack its field first.
            var withAmount = new ArchiveXplorerItem(@"\Rechnungen\Eingang\1.pdf", 1, @"Rechnungen\Eingang", @"Rechnungen\Eingang", "AMOUNT|5|");
            var without = new ArchiveXplorerItem(@"\Rechnungen\Eingang\2.pdf", 2, @"Rechnungen\Eingang", @"Rechnungen\Eingang", "DW_SZ|1|");
            Assert.True(without.CompareTo(withAmount, new LogicNP.EZNamespaceExtensions.ShellColumn("Betrag") { Index = 4 }) < 0);
        }

        [Theory]
        [InlineData(0, true, true, 0)]
        [InlineData(0, false, true, 6)]
        [InlineData(1, true, false, 6)]
        [InlineData(5, true, true, 5)]
        [InlineData(6, false, false, 6)]
        public void DefaultActionFallsBackToOpen(int configured, bool canEdit, bool webClient, int expected)
        {
            var folder = new ArchiveXplorerFolder(@"\Verträge", "Verträge", 1, 0);
            Call<object>(folder, "get_CurrentProfile").GetType().GetProperty("DefaultContextEntry").SetValue(Call<object>(folder, "get_CurrentProfile"), configured);
            // GetDefaultAction takes webClient before canEdit. Traced: 0 without edit rights and 1
            // without the web client both fall back to 6, while 5 and 6 are kept.
            Assert.Equal(expected, Call<int>(folder, "GetDefaultAction", webClient, canEdit));
        }

        [Fact]
        public void VirtualPathsDropTheConfigAndSystemFolders()
        {
            Assert.Equal(@"2020\Jan", Call<string>(typeof(ArchiveXplorerFolder), "GetVirtualPathFromFullpath", @"\Cab\2020\Jan", "Cab"));
            Assert.Equal("", Call<string>(typeof(ArchiveXplorerFolder), "GetVirtualPathFromFullpath", @"\Search results", "$AXPSEARCH"));
        }

        [Fact]
        public void MaximumCountIsKeptPerPath()
        {
            var profile = LegacySettingsProvider.Configs.GetProfile(@"Rechnungen\Eingang");
            Assert.Equal(25, ArchiveXplorerFolder.GetMaxCount(@"\a", profile));
            ArchiveXplorerFolder.LastMaxCount = 50;
            // With LastMaxCount at 50, the path \a, already asked for, gets 50, while the new path
            // \b still gets the profile's 25.
            Assert.Equal(50, ArchiveXplorerFolder.GetMaxCount(@"\a", profile));
            Assert.Equal(25, ArchiveXplorerFolder.GetMaxCount(@"\b", profile));
        }

        [Fact]
        public void RecentLocationsAreLimitedPerProfile()
        {
            File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "UserConfig.config"));
            // The first level picks the profile, and each profile keeps 2. A gets 1, 2, 2 again
            // and 3, and ends as \A\3, \A\2, newest first, with the repeat kept once and \A\1
            // dropped. B keeps \B\1.
            foreach (var path in new[] { @"\A\1", @"\B\1", @"\A\2", @"\A\2", @"\A\3" })
                ArchiveXplorerFolder.AddRecentLocation(path, 2);
            var folder = new ArchiveXplorerFolder(@"\Recent locations", "$AXPRECENT", 2, 0);
            Assert.Equal(new[] { @"\A\3", @"\A\2" }, Call<System.Collections.Generic.IEnumerable<object>>(folder, "GetRecentItems", "A").Cast<ArchiveXplorerFolder>().Select(f => f.FullPath));
            Assert.Equal(new[] { @"\B\1" }, Call<System.Collections.Generic.IEnumerable<object>>(folder, "GetRecentItems", "B").Cast<ArchiveXplorerFolder>().Select(f => f.FullPath));
        }
    }
}
