/*
 * Presents one archived document as an item in a shell namespace extension. Each item is built
 * from a path, a document id, a config name and a pipe-separated key/value index string.
 * GetDataValue parses that string lazily, and the result feeds the icon, size, type and column
 * values. The archive profile is looked up on demand through CurrentProfile, using a config name
 * held in a static field shared by every item, and is then cached per item. Column display and
 * sorting share one layout: three fixed columns, then the profile's own columns, then a run of
 * standard index fields. Renames, dropped files, streams and physical paths are delegated to the
 * folder class and its document management service.
 */
using Telmevio.ArchiveXplorer.Properties;
using Telmevio.ArchiveXplorer.WatchDog;
using Telmevio.Common;
using Telmevio.Docuware;
using Telmevio.Docuware.Dialogs;
using LogicNP.EZNamespaceExtensions;
using log4net;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Utils = LogicNP.EZNamespaceExtensions.Utils;

namespace Telmevio.ArchiveXplorer
{
/// <summary>
/// ArchiveXplorerItem : One file;
/// </summary> 
public class ArchiveXplorerItem : NSEItem
{
	internal string DisplayName;

	internal int DocId;

	private string _fullPath;

	/// <summary>
	/// Static, so one value is shared by every item: each constructor overwrites it, and
	/// CurrentProfile may overwrite it again. Whichever write came last decides the profile that
	/// any item's first uncached lookup resolves.
	/// </summary>
	private static string _lastConfigName = string.Empty;

	internal string VirtualPath;

    /// <summary>
    /// The raw path is stored as given, but every read strips invalid path characters. Callers
    /// therefore always see the cleaned form, even though the backing field may still hold the
    /// original.
    /// </summary>
    internal string FullPath
    {
        get { return FileSystem.RemoveInvalidCharsFromPath(_fullPath, '\0'); }
        set { _fullPath = value; }
    }

	internal long FileSize = 0;
	/// <summary>
	/// Holds IndexData split on '|'. It is filled on the first GetDataValue call and never rebuilt,
	/// so assigning IndexData afterwards does not change the values returned.
	/// </summary>
	internal string[] _dataList = null;
	internal bool IsCheckedOut;
	internal bool IsLockedByCurrentUser;
	internal bool IsMoreDocumentsItem = false;
	internal string ConfigName;
	internal string IndexData;

	/// <summary>
	/// Filled on the first successful CurrentProfile read and reused afterwards. Later changes to
	/// the shared config name no longer affect this item once the cache is set.
	/// </summary>
	ArchiveProfile _currentProfile = null;
	[Localizable(false)]
	public ArchiveXplorerItem([Localizable(false)] string path, int docId, String configName, String lastConfigName, [Localizable(false)] string indexData) : base ()
	{
		FullPath = path;
		DocId = docId;
		_lastConfigName = lastConfigName;
		DisplayName = GetNameFromPath(path);
		ConfigName = configName;
		IndexData = indexData;
		// GetDataValue reads IndexData, so IndexData must be assigned before these lookups. A null
		// IndexData would fail inside the split.
		IsCheckedOut = GetDataValue("DW_CO").ToBoolean();
        string size = GetDataValue("DW_SZ");
        if (string.IsNullOrEmpty(size))
            FileSize = 0;
        else
        {
            // Convert.ToInt64 throws on a non-numeric DW_SZ value, so the index string must carry
            // either a whole number or nothing for that key.
            FileSize = Convert.ToInt64(size);
        }
		VirtualPath = path;
	}

	[Localizable(false)]
	ArchiveProfile CurrentProfile
	{
		get
		{
			// Configs are initialized on every read, before the blank check. A blank ConfigName
			// yields null instead of a profile.
			LegacySettingsProvider.Configs.Initialize();
			if (string.IsNullOrWhiteSpace(ConfigName))
				return null;
			// Names starting with "$AXP" do not replace the shared name. Such an item therefore
			// resolves its profile through whatever name another item or constructor stored last.
			if (!ConfigName.StartsWith("$AXP"))
				_lastConfigName = ConfigName;
			return (_currentProfile ?? (_currentProfile = LegacySettingsProvider.Configs.GetProfile(_lastConfigName)));
		}
	}

	[Localizable(false)]
	string GetNameFromPath(string path)
	{
		// Trailing backslashes are removed before the last segment is taken, so
		// "Cab\Year\doc.pdf\" yields "doc.pdf". A path without any backslash is returned whole,
		// because LastIndexOf gives -1 and the substring then starts at 0.
		path = path.TrimEnd("\\".ToCharArray());
		if (string.IsNullOrWhiteSpace(path))
			return path;
		return path.Substring(path.LastIndexOf("\\") + 1);
	}

	[Localizable(false)]
	string GetPathFromFullpath(string fullPath)
	{
		// A path ending in a backslash is treated as already being a directory. Otherwise the text
		// before the last backslash is returned, so "Cab\Year\doc.pdf" gives "Cab\Year".
		if (fullPath.EndsWith("\\"))
			return fullPath;
		return fullPath.Substring(0, fullPath.LastIndexOf("\\"));
	}

	/// <summary>
	/// Keys and values alternate, and keys are matched case-insensitively. For
	/// "DW_CO|true|DW_SZ|2048|" the split gives five entries; the trailing empty one is excluded,
	/// so the loop checks indexes 0 and 2, and "dw_sz" returns "2048". A key that is not present
	/// returns null.
	/// </summary>
	internal string GetDataValue([Localizable(false)]string key)
	{
		if (_dataList == null)
			_dataList = IndexData.Split('|');
		// A trailing '|' produces an empty last element. Dropping it from the bound keeps that
		// element from being read as a key.
		var trailingEmpty = IndexData.EndsWith("|") ? 1 : 0;
		for (var i = 0; i < _dataList.Length - trailingEmpty; i+= 2)
		{
			if (_dataList[i].Equals(key, StringComparison.InvariantCultureIgnoreCase))
				return _dataList[i + 1];
		}
		return null; 
	}

	public override void GetIconFileAndIndex(GetIconFileAndIndexEventArgs e)
	{
		// Checked-out state takes precedence over the more-documents marker. Only items that are
		// neither get an icon derived from their file extension.
		if (IsCheckedOut)
		{
			e.IconExtractMode = IconExtractMode.IconFile;
			e.IconFile = Path.Combine(Environment.SystemDirectory, "Shell32.dll");
			// For icon files the shell treats a negative index as a resource identifier, not a
			// position. These values select a fixed icon from Shell32.dll.
			e.IconIndex = -48;
		}
		else if (IsMoreDocumentsItem)
		{
			e.IconExtractMode = IconExtractMode.IconFile;
			e.IconFile = Path.Combine(Environment.SystemDirectory, "Shell32.dll");
			e.IconIndex = -16784;
		}
		else
		{
			e.IconExtractMode = IconExtractMode.IconIndex;
			// The extension comes from DisplayName, not FullPath, so a rename that changes the
			// extension also changes the icon.
			e.IconIndex = Utils.GetSystemIconIndexFromExtension(Path.GetExtension(DisplayName), 
				GetSystemIconIndexFlags.SelectedIcon);
		}
	}

	[Localizable(false)]
	public override void GetThumbnail(GetThumbnailEventArgs e)
	{
		// Check If item is a supported picture format
		if (FullPath.EndsWith(".jpg") || FullPath.EndsWith(".bmp") || FullPath.EndsWith(".gif"))
		{
			Bitmap picture = new Bitmap(FullPath);
			if (picture != null)
			{
				// Create a scaled thumbnail bitmap
				e.Thumbnail = new Bitmap(picture, e.Width, e.Height);
				picture.Dispose();
			}
		}
	}

	public override bool IsValid()
	{
		// Validate the Item
		return File.Exists(FullPath);
	}

    public override string GetInfoTip()
    {
        // Items without a document id show no tooltip and make no call to the document service.
        // Blank full text is replaced by a localized notice.
        if (DocId == 0)
            return string.Empty;

        var fulltext = ArchiveXplorerFolder.Dms.GetDocumentFulltext(CurrentProfile.FileCabinetGuid, DocId);

        if (string.IsNullOrWhiteSpace(fulltext))
            fulltext = Resources.AXP_NoFulltextAvailable;

        return fulltext;
    }

	[Localizable(false)]
	public override void GetOverlayIcon(GetOverlayIconEventArgs e)
	{
		// If the Item has a shortcut(+) overlay
		if (FullPath.EndsWith(".lnk"))
		{
			e.OverlayIconType = OverlayIconType.ShortcutOverlayIcon;
		}
		else
		{
			e.OverlayIconType = OverlayIconType.DefaultOverlayIcon;
		}
	}

	public override void Serialize(BinaryWriter writer)
	{
		// The field order written here is the serialized layout. Any reader must consume a version
		// byte, a directory flag of 0, then the values in exactly this order.
		writer.Write((byte) 1); // Version
		writer.Write((byte) 0); // Not a directory
		writer.Write(FullPath);
		writer.Write(DocId);
		// BinaryWriter.Write(string) throws on null, so ConfigName and IndexData must be non-null
		// for serialization to succeed.
		writer.Write(ConfigName);
		writer.Write(IndexData);
		writer.Write(IsMoreDocumentsItem);
		writer.Write(IsLockedByCurrentUser);
	}

	public override void DragDrop(NSEDragEventArgs e)
	{
		// Only file-list drops are handled; any other dropped data is ignored. The dropped files
		// update the document identified by DocId in the current profile.
		string[] files = e.Data.GetData(DataFormats.FileDrop) as string[];
		if (files != null)
			ArchiveXplorerFolder.UpdateDocument(DocId, files.ToList(), CurrentProfile);
	}

	public override void DragEnter(NSEDragEventArgs e)
	{
		e.Effect = DragDropEffects.Copy;
	}

	public override void DragOver(NSEDragEventArgs e)
	{
		e.Effect = DragDropEffects.Copy;
	}

	public override int[] GetPreviewDetailsColumnIndices()
	{
		return base.GetPreviewDetailsColumnIndices();
	}

	public override int[] GetContentViewColumnIndices()
	{
		return base.GetContentViewColumnIndices();
	}

	public override int[] GetTileViewColumnIndices()
	{
		return base.GetTileViewColumnIndices();
	}

	public override CachingPolicy GetThumbnailCachingPolicy()
	{
		return base.GetThumbnailCachingPolicy();
	}

	public override string GetDisplayName()
	{
		return DisplayName;
	}

	public override NSEItemAttributes GetAttributes(NSEItemAttributes attributes)
	{
		// The requested attribute mask is ignored and the same fixed set is always returned.
		// DROPTARGET in this set is what makes the item accept drops at all.
		return NSEItemAttributes.NSEItemAttribute_SFGAO_CANCOPY
			| NSEItemAttributes.NSEItemAttribute_SFGAO_CANLINK
			| NSEItemAttributes.NSEItemAttribute_SFGAO_CANRENAME
			| NSEItemAttributes.NSEItemAttribute_SFGAO_CANDELETE
			| NSEItemAttributes.NSEItemAttribute_SFGAO_DROPTARGET
			| NSEItemAttributes.NSEItemAttribute_SFGAO_FILESYSTEM;
	}

	public override bool OnChangeName(ChangeNameEventArgs e)
	{
		// An unchanged name is accepted without contacting the document service.
		if (e.NewName == DisplayName) return true;
		if (!FileSystem.IsValidFileName(e.NewName))
		{
			// Only printable ASCII characters (0x20 to 0x7E) of the invalid set are listed in the
			// warning, so control characters are kept out of the message.
			var invalid = Regex.Replace(new string(Path.GetInvalidFileNameChars()), "[^\\u0020-\\u007E]", string.Empty);
			MessageBox.Show(string.Format(Resources.AXP_RenameFileMsg, invalid), Resources.AXP_RenameFileTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			return false;
		}
		var field = CurrentProfile.FileNameField;
		// Without a file-name field in the profile, the rename is reported as accepted, but
		// neither the metadata nor DisplayName changes.
		if (string.IsNullOrEmpty(field)) return true;
		try
		{
			// A fresh, cleared list carrying only the file-name field is sent, so no other index
			// field is touched by the modification.
			var mdCollection = ArchiveXplorerFolder.Dms.NewMetadataList(CurrentProfile.FileCabinetGuid);
			mdCollection.Clear();
			mdCollection.SetValue(field, e.NewName, true);
            ArchiveXplorerFolder.Dms.ModifyDocumentMetadata(CurrentProfile.FileCabinetGuid, DocId,
                mdCollection, "");
			// Local state is updated only after the service call returns. If the call throws, the
			// catch leaves DisplayName and FullPath unchanged and rejects the rename.
			DisplayName = e.NewName;
			FullPath = ArchiveXplorerFolder.PathCombine(GetPathFromFullpath(FullPath), e.NewName);
			return true;
		}
		catch(Exception e1)
		{
			ArchiveXplorerFolder.Log.Error(e1.Message, e1);
			return false;
		}
	}

	[Localizable(false)]
	string SizeStrFromLength(long length)
	{
		// Each step divides by 1024 with truncation. 5000 bytes gives "4 KB", 500 bytes gives "0
		// KB", and 1,500,000 bytes gives 1464 KB, which is then reported as "1 MB".
		if (length <= 0) return "0 bytes";
		length = length / 1024;
		if (length < 1024)
		{
			return length.ToString() + " KB";
		}
		length = length / 1024;
		if (length < 1024)
		{
			return length.ToString() + " MB";
		}
		length = length / 1024;
		return length.ToString() + " GB";
	}

	public override bool GetColumnValueEx(ref VARIANT value, ShellColumn column)
	{
		// Column layout: 0 is Name, 1 is Size and 2 is Type. Indexes from 3 up map to profile
		// columns, followed by the standard fields. With two profile columns, indexes 3 and 4 are
		// profile fields and 5 to 10 are DW_MD, DW_MU, DW_SD, DW_SU, DW_VN and DW_VC.
		if (column.Index == 0) // Name
		{
			value.SetValue(DisplayName);
			return true;
		}
		if (column.Index == 1) // Size
		{
		    value.SetValue(FileSize);
			return true;
		}
		if (column.Index == 2) // Type
		{
            value.SetValue(Utils.GetFileTypeFromExtension(GetDataValue("DW_FEX")));
			return true;
		}
		if (column.Index > 2 && column.Index < CurrentProfile.Columns.Count + 3)
		{
			var field = CurrentProfile.Columns[column.Index - 3];
			if (column.DataType == ShellColumnDataType.ShellColumnDataType_DateTime)
			{
                DateTime time1;
                // An unparsable or missing date sets a null string, so the cell shows empty
                // instead of failing. Parsed dates are shown as short dates.
                if (DateTime.TryParse(GetDataValue(field.DatabaseName), out time1))
				    value.SetValue(time1.ToShortDateString());
                else
                    value.SetValue((string)null);
			}
			else
                value.SetValue(GetDataValue(field.DatabaseName));
			return true;
		}
		// The standard fields begin right after the profile columns, so their indexes move
		// whenever the profile's column count changes.
		var standardShift = CurrentProfile.Columns.Count + 3;
		if (column.Index == standardShift)
		{
		    var dateString = GetDataValue("DW_MD");
			// A missing date returns false, leaving the cell without a value. Convert.ToDateTime
			// throws on text it cannot parse.
			if (string.IsNullOrEmpty(dateString)) return false;
			var date = Convert.ToDateTime(dateString);
			// DateTime.MinValue is replaced with 1 January 1900. If the variant already expects a
			// string, the local-time text is written instead of a date value.
			if (date.Equals(DateTime.MinValue)) date = new DateTime(1900,1,1);
			if (value.vt == VarType.VT_BSTR)
				value.SetValue(date.ToLocalTime().ToString());
			else
				value.SetValue(date, true);
			return true;
		}
		if (column.Index == standardShift + 1)
		{
		    value.SetValue(GetDataValue("DW_MU"));
			return true;
		}
		if (column.Index == standardShift + 2)
		{
		    var dateString = GetDataValue("DW_SD");
			if (string.IsNullOrEmpty(dateString)) return false;
			var date = Convert.ToDateTime(dateString);
			if (date.Equals(DateTime.MinValue)) date = new DateTime(1900, 1, 1);
			if (value.vt == VarType.VT_BSTR)
				value.SetValue(date.ToLocalTime().ToString());
			else
				value.SetValue(date, true);
			return true;
		}
		if (column.Index == standardShift + 3)
		{
			// With HideStoreUser set, the column is filled with an empty string, so the user name
			// is never shown.
			if (CurrentProfile.HideStoreUser)
				value.SetValue("");
			else
			    value.SetValue(GetDataValue("DW_SU"));
			return true;
		}
		if (column.Index == standardShift + 4)
		{
		    value.SetValue(GetDataValue("DW_VN"));
			return true;
		}
		if (column.Index == standardShift + 5)
		{
		    value.SetValue(GetDataValue("DW_VC"));
			return true;
		}
		return false;
	}

	public override int CompareTo(NSEItem item2, ShellColumn column)
	{
		// Returning 1 against a folder places documents after folders. Returning -1 against the
		// more-documents item keeps that entry after every real document.
		if (item2 is ArchiveXplorerFolder)
			return 1;
		var archiveXplorerItem = item2 as ArchiveXplorerItem;
		if (archiveXplorerItem.IsMoreDocumentsItem)
			return -1;
		if (column.Index == 0)
		{
			return DisplayName.CompareTo(archiveXplorerItem.DisplayName);
		}
		if (column.Index == 1)
		{
			return FileSize.CompareTo(archiveXplorerItem.FileSize);
		}
	    if (column.Index == 2)
		{
		    var fileType1 = Utils.GetFileTypeFromExtension(GetDataValue("DW_FEX"));
		    var fileType2 = Utils.GetFileTypeFromExtension(archiveXplorerItem.GetDataValue("DW_FEX"));
			return fileType1.CompareTo(fileType2);
		}
		if (column.Index > 2 && column.Index < CurrentProfile.Columns.Count + 3)
		{
			var field = CurrentProfile.Columns[column.Index - 3];
			if (column.DataType == ShellColumnDataType.ShellColumnDataType_DateTime)
			{
				var str1 = GetDataValue(field.DatabaseName);
				DateTime date1;
                // An unparsable date on this item returns 1 and one on the other item returns -1,
                // so undated documents sort after dated ones.
                if (!DateTime.TryParse(str1, out date1))
                    return 1;
                var str2 = archiveXplorerItem.GetDataValue(field.DatabaseName);
                DateTime date2;
                if (!DateTime.TryParse(str2, out date2))
                    return -1;
                return date1.CompareTo(date2);
			}
		    return string.Compare(GetDataValue(field.DatabaseName), archiveXplorerItem.GetDataValue(field.DatabaseName));
		}
		var standardShift = CurrentProfile.Columns.Count + 3;
		if (column.Index == standardShift)
		{
			var dateString1 = GetDataValue("DW_MD");
			// The DW_MD and DW_SD comparisons follow the same rule: a missing value on this item
			// sorts it later, and a missing value on the other item sorts this one earlier.
			if (string.IsNullOrEmpty(dateString1)) return 1;
			var dateTime1 = Convert.ToDateTime(dateString1);
			var dateString2 = archiveXplorerItem.GetDataValue("DW_MD");
            if (string.IsNullOrEmpty(dateString2)) return -1;
			var dateTime2 = Convert.ToDateTime(dateString2);
			return dateTime1.CompareTo(dateTime2);
		}
		if (column.Index == standardShift + 1)
		{
		    return string.Compare(GetDataValue("DW_MU"), archiveXplorerItem.GetDataValue("DW_MU"));
		}
		if (column.Index == standardShift + 2)
		{
			var dateString1 = GetDataValue("DW_SD");
			if (string.IsNullOrEmpty(dateString1)) return 1;
			var dateTime1 = Convert.ToDateTime(dateString1);
			var dateString2 = archiveXplorerItem.GetDataValue("DW_SD");
            if (string.IsNullOrEmpty(dateString2)) return -1;
			var dateTime2 = Convert.ToDateTime(dateString2);
			return dateTime1.CompareTo(dateTime2);
		}
		if (column.Index == standardShift + 3)
		{
		    return string.Compare(GetDataValue("DW_SU"), archiveXplorerItem.GetDataValue("DW_SU"));
		}
		// Standard column + 4 shows DW_VN and orders by it.
		if (column.Index == standardShift + 4)
			return string.Compare(GetDataValue("DW_VN"), archiveXplorerItem.GetDataValue("DW_VN"));
		// Columns with no ordering rule, such as DW_VC, compare as equal.
		return 0;
	}

	public override string ToString()
	{
		return FullPath;
	}

	public override Stream GetStream()
	{
		// The document is downloaded to a temporary file that is opened read-only. The caller owns
		// the returned stream, and a failed download yields null.
		var tempFile = ArchiveXplorerFolder.DownloadFileFromDocuWare(this, true, ConfigName, CurrentProfile.FileCabinetGuid);
		if (string.IsNullOrEmpty(tempFile)) return null;
		ArchiveXplorerFolder.Log.Debug(tempFile);
		return File.OpenRead(tempFile);
	}

	MemoryStream StreamToMemory(string path)
	{
		return null; 
	}

	MemoryStream StreamToMemory(Stream input)
	{
		return null; 
	}

	public override FileDescriptor GetFileDescriptor()
	{
		FileDescriptor fd = new FileDescriptor();
		fd.FileName = DisplayName;
		fd.Attributes = FileAttributes.Normal;
		// The timestamps are the current time, not the archive's dates. Only the name and size
		// come from the document.
		fd.CreationTime = DateTime.Now;
		fd.FileSize = FileSize;
		fd.LastAccessTime = DateTime.Now;
		fd.LastWriteTime = DateTime.Now;
		return fd;
	}

	public override string GetDisplayNameEx(DisplayNameFlags flags)
	{
		var dialogType = GetForegroundWndType();
		// The base name is used unless the request is for parsing without InFolder or
		// ForAddressBar. Only such pure parsing requests get the physical file path.
		if (
			((flags & DisplayNameFlags.InFolder) != 0 || 
			 (flags & DisplayNameFlags.ForAddressBar) != 0) || 
			(flags & DisplayNameFlags.ForParsing) == 0)
		{
			return base.GetDisplayNameEx(flags);
		}
		var path = ArchiveXplorerFolder.GetFullPathForPhysicalFile(ConfigName, FullPath, DisplayName, DocId, false);
		// Create an empty file if it does not exist yet
		if (dialogType == CommonDialogType.CommonDialogType_Open && Environment.OSVersion.Version.Major > 5)
		{
			var file = new FileInfo(path);
			if (!file.Exists)
				File.Create(path).Close();
		}
		return path;
	}

	public CommonDialogType GetForegroundWndType()
	{
		return GetDialogType(Win32.GetForegroundWindow());
	}

	public CommonDialogType GetDialogType(IntPtr hWnd)
	{
		// The title is lowercased and searched for each list word as a substring, so list entries
		// must be lowercase to match. Open words are checked first, so a title containing both
		// kinds of word counts as Open.
		var title = Win32.GetWindowText(hWnd).ToLower();
		foreach (var openWord in Utils.OpenDialogWordList)
		{
			if (title.IndexOf(openWord) == -1) continue;
			return CommonDialogType.CommonDialogType_Open;
		}
		foreach (var saveWord in Utils.SaveDialogWordList)
		{
			if (title.IndexOf(saveWord) == -1) continue;
			return CommonDialogType.CommonDialogType_Save;
		}
		return CommonDialogType.CommonDialogType_None;
	}

	[Localizable(false)]
	internal string GetVirtualPath()
	{
		var document = ArchiveXplorerFolder.Dms.GetDocumentFromFileCabinet(CurrentProfile.FileCabinetGuid, DocId);
		// The path starts with the shared config name, then each tree field value followed by a
		// backslash. With tree fields holding "Acme" and "2020", the result is "Cfg\Acme\2020\".
		var path = _lastConfigName + "\\";
		for (var i = 0; i < CurrentProfile.Tree.Count; i++)
		{
			var field = CurrentProfile.Tree[i];
			var value = document.MetadataList[field].FieldValue;
			if (!string.IsNullOrWhiteSpace(value))
			{
				path = path + value + "\\";
				continue;
			}
			// A blank tree value adds nothing unless ShowEmptyFolders is set. In that case a "*"
			// segment is added, but only when the tree item returned for i + 2 has a non-blank
			// value.
			if (!CurrentProfile.ShowEmptyFolders)
				continue;
			var nextTreeItem = CurrentProfile.GetTreeItem(i + 2);
			if (nextTreeItem == null)
				continue;
			var nextValue = document.MetadataList[nextTreeItem].FieldValue;
			if (!string.IsNullOrWhiteSpace(nextValue))
				path += "*\\";
		}
		return path;
	}
}
}
