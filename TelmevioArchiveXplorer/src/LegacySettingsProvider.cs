/*
 * Builds archive profiles from the legacy "ArchivExplorer" settings store and holds them in one
 * lazily created, process-wide instance. Initialize reads a semicolon-separated list of internal
 * names from SETTINGS in the General section and keeps each whose ConfigurationNames value is
 * non-blank. It then builds one ArchiveProfile per kept entry from General settings plus the
 * section named by that value, and names the profile after the internal name. The lookup methods
 * call Initialize first, so the list is built on first use and rebuilt only when force is passed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Telmevio.Common;
using Telmevio.Configuration.Legacy;
using Telmevio.Docuware;
using log4net;
using System.ComponentModel;

namespace Telmevio.ArchiveXplorer
{
  [Localizable(false)]
  public sealed class LegacySettingsProvider
  {
    protected static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    private Settings _settings;
    /// <summary>
    /// Set only after every profile is built, so a load that throws part way leaves this false and
    /// the next lookup starts over.
    /// </summary>
    private bool _isInitialized = false;
    private List<ArchiveProfile> _profiles = new List<ArchiveProfile>();

    public bool NeverEverShowDialog = false;

    private LegacySettingsProvider()
    {
    }

    public static LegacySettingsProvider Configs
    {
      get
      {
        // The instance lives in a nested class, so it is created only when this property is first
        // read.
        return Nested.instance;
      }
    }

    private class Nested
    {
      /// <summary>
      /// An explicit static constructor keeps the runtime from running the field initializer before
      /// Nested is first touched.
      /// </summary>
      static Nested() { }
      internal static readonly LegacySettingsProvider instance = new LegacySettingsProvider();
    }

    public void Initialize()
    {
      Initialize(false, false);
    }

    /// <summary>
    /// With force false, a finished load returns at once. With force true, the store is read again
    /// and the profile list replaced.
    /// </summary>
    public void Initialize(bool force, bool enableDialog)
    {
      if (_isInitialized && !force)
        return;

      // Cleared first so a forced reload, or a retry after a failed load, does not keep profiles
      // from an earlier run.
      _profiles.Clear();
      // Maps internal name to configuration name. Add throws if SETTINGS lists the same internal
      // name twice and both have a non-blank value.
      var names = new Dictionary<string, string>();
      _settings = new Settings("ArchivExplorer");

      var entryNames = _settings.GetSetting("SETTINGS", "General");
      // For example "A;B" yields "A" and "B". An empty SETTINGS value yields one empty name, which
      // is kept only if it has a non-blank ConfigurationNames value.
      var profileList = entryNames.Split(';');
      foreach (var internalConfigName in profileList)
      {
        var configName = _settings.GetSetting(internalConfigName, "ConfigurationNames");
        if (!string.IsNullOrWhiteSpace(configName))
          names.Add(internalConfigName, configName);
      }

      foreach (var entry in names)
      {
        // The section read for this profile is the configuration name (the value), while the
        // profile's Name is the internal name (the key).
        var profile = CreateArchiveProfile(entry.Value);
        profile.Name = entry.Key;
        _profiles.Add(profile);
      }

      _isInitialized = true;
    }

    public ArchiveProfile GetProfile(string name)
    {
      Initialize();
      if (_profiles is null) return null;
      // Matches against the internal name, ignoring case. The first match wins, and null is
      // returned when none matches.
      return _profiles.FirstOrDefault(p => p.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
    }

    public ArchiveProfile GetFirstProfileForGeneralSettings()
    {
      Initialize();
      if (_profiles is null) return null;
      // Returns the first profile in load order, or null when no profile was loaded.
      return _profiles.FirstOrDefault();
    }

    public List<string> GetConfigNames()
    {
      Initialize();
      return _profiles.Select(profile => profile.Name).ToList();
    }

    /// <summary>
    /// Each GUID setting read here but the store dialog's must parse, or the Guid constructor throws
    /// and no profile list is completed.
    /// </summary>
    private ArchiveProfile CreateArchiveProfile(string internalConfigName)
    {
      var profile = new ArchiveProfile();
      profile.DocuwareUserName = _settings.GetSetting("USER", "General");
      profile.DocuwarePassword = Crypt.QuickDecrypt(_settings.GetSetting("PASSWORD", "General"));
      profile.EnableAutoUpdate = _settings.GetSetting("AUTOUPDATE", "General").ToBoolean();
      profile.DocuwareServer = _settings.GetSetting("SERVER", "General");
      profile.DocuwarePort = _settings.GetSetting("PORT", "General").ToInt();
      profile.DocuwareOrganization = _settings.GetSetting("ORGANISATION", "General");
      profile.FixedBasePath = _settings.GetSetting("BASEPATH", "General");
      // The language comes from the General section, so every profile gets the same value.
      profile.Language = GetLanguage();
      profile.LicenseKey = _settings.GetSetting("LICSTRING", "General");
      profile.UseAlternativeWatcher = _settings.GetSetting("ALTWATCHER", "General").ToBoolean();

      profile.ShowDeleteEmptyFieldsCheckbox = _settings.GetSetting("SHOWDELETEEMPTY", internalConfigName).ToBoolean();
      profile.FileCabinetGuid = new Guid(_settings.GetSetting("GUID", internalConfigName));
      // Comma-separated, so "A,B" gives a two-entry tree. An empty setting gives one empty entry.
      profile.Tree = new List<string>(_settings.GetSetting("TREE", internalConfigName).Split(','));
      profile.FileNameField = _settings.GetSetting("FILENAME", internalConfigName);
      profile.ShowTiffAsPdf = _settings.GetSetting("TIFASPDF", internalConfigName).ToBoolean();
      profile.ShowStoreDialog = _settings.GetSetting("SHOWSTOREDIALOG", internalConfigName).ToBoolean();
      profile.TreeStructureDialogGuid = new Guid(_settings.GetSetting("DIALOGID", internalConfigName));
      var searchDialogGuid = _settings.GetSetting("DIALOGIDSEARCH", internalConfigName);
      // A blank search dialog id falls back to the tree-structure dialog id, so both dialogs then
      // share one GUID.
      if (string.IsNullOrWhiteSpace(searchDialogGuid))
        searchDialogGuid = _settings.GetSetting("DIALOGID", internalConfigName);

      profile.SearchDialogGuid = new Guid(searchDialogGuid);
      // The admin tool saves no store dialog when the store mask is off: that gives Guid.Empty.
      profile.StoreDialogGuid = Guid.TryParse(_settings.GetSetting("DIALOGIDS", internalConfigName), out var storeDialogGuid) ? storeDialogGuid : Guid.Empty;
      profile.InfoDialogGuid = new Guid(_settings.GetSetting("DIALOGIDI", internalConfigName));
      profile.IsSelective = _settings.GetSetting("SELECTIV", internalConfigName).ToBoolean();
      profile.WebClientUrl = _settings.GetSetting("WEBCLIENTURL", internalConfigName);
      profile.SelectiveField = _settings.GetSetting("SELECTIVFIELD", internalConfigName);
      profile.SelectionFrom = _settings.GetSetting("SELECTIVFROM", internalConfigName);
      profile.CreateThumbnails = _settings.GetSetting("WIN7THUMBS", internalConfigName).ToBoolean();
      profile.ShowCheckedOut = _settings.GetSetting("SHOWCHECKEDOUT", internalConfigName).ToBoolean();
      profile.ShowEmptyFolders = _settings.GetSetting("SHOWEMPTYFOLDERS", internalConfigName).ToBoolean();
      profile.FolderAsIndex = _settings.GetSetting("FOLDERSASINDEX", internalConfigName).ToBoolean();
      profile.HideStoreUser = _settings.GetSetting("HIDESYSTEM", internalConfigName).ToBoolean();
      profile.AutoCheckOut = _settings.GetSetting("AUTOCHECKOUT", internalConfigName).ToBoolean();
      profile.FileExtensionField = _settings.GetSetting("EXTENSIONFIELD", internalConfigName);
      profile.AnnotationField = _settings.GetSetting("ANNOTATIONFIELD", internalConfigName);
      profile.DefaultContextEntry = _settings.GetSetting("DEFAULTCLICK", internalConfigName).ToInt();
      profile.PropertyFieldCreationDate = _settings.GetSetting("PROPERTYCREATIONDATE", internalConfigName);
      profile.PropertyFieldModifiedDate = _settings.GetSetting("PROPERTYMODIFIEDDATE", internalConfigName);
      profile.PropertyFieldLastAccessDate = _settings.GetSetting("PROPERTYACCESSDATE", internalConfigName);
      profile.PropertyFieldSize = _settings.GetSetting("PROPERTYSIZE", internalConfigName);
      profile.PropertyFieldExtension = _settings.GetSetting("PROPERTYEXTENSION", internalConfigName);
      profile.PropertyFieldFolder = _settings.GetSetting("PROPERTYFOLDER", internalConfigName);
      profile.PropertyFieldPath = _settings.GetSetting("PROPERTYPATH", internalConfigName);
      profile.PropertyFieldRandom = _settings.GetSetting("RANDOMFIELD", internalConfigName);
      profile.CloningEnabled = _settings.GetSetting("CLONING", internalConfigName).ToBoolean();
      profile.OnlyShowDefaultAction = _settings.GetSetting("ONLYDEFAULTBEHAVIOUR", internalConfigName).ToBoolean();
      // Derived, not read: a web client counts as available whenever a URL is configured.
      profile.WebClientAvailable = !string.IsNullOrEmpty(profile.WebClientUrl);
      profile.VersionField = _settings.GetSetting("VERSIONNUMBER", internalConfigName);
      profile.InitialVersion = _settings.GetSetting("FIRSTVERSION", internalConfigName);
      // Three parallel comma-separated settings describe the extra columns: database names,
      // captions and formats.
      profile.Columns = GetUserColumns(_settings.GetSetting("COLUMNS", internalConfigName), _settings.GetSetting("COLUMNSTEXT", internalConfigName), _settings.GetSetting("COLUMNFORMATS", internalConfigName));
      profile.MaximumResults = _settings.GetSetting("MAXRESULTS", internalConfigName).ToInt();
      // The block size is not stored separately and always equals the result limit.
      profile.MaximumResultsBlockSize = profile.MaximumResults;
      profile.MaximumRecentLocations = _settings.GetSetting("MAXRECENT", internalConfigName).ToInt();
      // A zero or negative stored value is replaced by a default of 10 recent locations.
      if (profile.MaximumRecentLocations <= 0) profile.MaximumRecentLocations = 10;

      profile.WebclientDialogs = _settings.GetSetting("WEBCLIENTDIALOGS", internalConfigName).ToBoolean();
      profile.WebbasketName = _settings.GetSetting("WEBBASKETNAME", internalConfigName);

      return profile;
    }

    private List<DocuwareField> GetUserColumns(string names, string captions, string types)
    {
      var fields = new List<DocuwareField>();
      // Entries are paired by position, so captions and types need at least as many entries as
      // names, or the indexing below throws.
      var name = names.Split(',');
      var caption = captions.Split(',');
      var type = types.Split(',');

      // An empty or blank names setting yields no columns, whatever the captions and types hold.
      if (name.Length == 0 || string.IsNullOrWhiteSpace(names))
        return fields;

      // Example: names "A,B", captions "Alpha,Beta", types "Date,Text" give A as DateTime
      // captioned Alpha and B as string captioned Beta.
      for (var index = 0; index < name.Length; index++)
      {
        fields.Add(new DocuwareField()
        {
          DatabaseName = name[index],
          DisplayName = caption[index],
          FieldType = GetUserColumnFieldType(type[index]),
          IsFulltext = false,
          IsReadOnly = false,
          PredefinedValue = string.Empty
        });
      }

      return fields;
    }

    private Type GetUserColumnFieldType(string typeString)
    {
      // Only "Date", in any letter case, maps to DateTime. Every other text, empty included, maps
      // to string.
      if (typeString.Equals("Date", StringComparison.InvariantCultureIgnoreCase))
        return typeof(DateTime);

      return typeof(string);
    }

    private string GetLanguage()
    {
      var languageName = _settings.GetSetting("LANGUAGE", "General");

      // With no setting stored, the installed UI culture's two-letter code is used, which keeps
      // that culture's own form such as "de".
      if (string.IsNullOrWhiteSpace(languageName))
        return CultureInfo.InstalledUICulture.TwoLetterISOLanguageName;

      // The stored value is a numeric code: "0" means German, and "1" and every other non-blank
      // value mean English.
      if (languageName == "0")
        return "DE";

      if (languageName == "1")
        return "EN";

      // Genuines Fallback
      return "EN";
    }

    /// <summary>
    /// Get current culture corresponding to the value in the file
    /// </summary>
    public CultureInfo GetCurrentCulture()
    {
      // Builds a culture from the resolved code; culture names ignore case, so "DE" gives the
      // neutral German culture.
      return new CultureInfo(GetLanguage());
    }
  }
}
