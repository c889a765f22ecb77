// Stand-in for LogicNP's EZNamespaceExtensions framework: the enums, with both naming sets the
// extension code uses as equal values.
using System;

namespace LogicNP.EZNamespaceExtensions
{
    public enum NSETarget { NSE_TARGETINFO_DEFAULT }

    [Flags]
    public enum NSEItemAttributes
    {
        NSE_ITEMATTRIBUTE_COPYABLE = 0x1,
        NSE_ITEMATTRIBUTE_MOVEABLE = 0x2,
        NSE_ITEMATTRIBUTE_LINKABLE = 0x4,
        NSE_ITEMATTRIBUTE_CANRENAME = 0x10,
        NSE_ITEMATTRIBUTE_DELETABLE = 0x20,
        NSE_ITEMATTRIBUTE_DROPTARGET = 0x100,
        NSE_ITEMATTRIBUTE_FILESYSTEMANCESTOR = 0x10000000,
        NSE_ITEMATTRIBUTE_FOLDER = 0x20000000,
        NSE_ITEMATTRIBUTE_FILESYSTEM = 0x40000000,
        NSE_ITEMATTRIBUTE_HASSUBFOLDER = unchecked((int)0x80000000),
        NSE_ITEMATTRIBUTE_BROWSABLE = 0x8000000,
        NSEItemAttribute_SFGAO_CANCOPY = NSE_ITEMATTRIBUTE_COPYABLE,
        NSEItemAttribute_SFGAO_CANLINK = NSE_ITEMATTRIBUTE_LINKABLE,
        NSEItemAttribute_SFGAO_CANRENAME = NSE_ITEMATTRIBUTE_CANRENAME,
        NSEItemAttribute_SFGAO_CANDELETE = NSE_ITEMATTRIBUTE_DELETABLE,
        NSEItemAttribute_SFGAO_DROPTARGET = NSE_ITEMATTRIBUTE_DROPTARGET,
        NSEItemAttribute_SFGAO_FILESYSTEM = NSE_ITEMATTRIBUTE_FILESYSTEM,
    }

    public enum IconExtractMode { IconFile, IconIndex, NSE_ICON_USE_INDEX = IconFile }

    public enum ShellColumnDataType { VT_LPWSTR = 31, VT_UI8 = 21, VT_DATE = 7, ShellColumnDataType_DateTime = VT_DATE }

    public enum VarType { VT_EMPTY = 0, VT_DATE = 7, VT_BSTR = 8, VT_UI8 = 21 }

    [Flags]
    public enum ChildrenType { NSE_CHILDRENTYPE_FOLDERS = 1, NSE_CHILDRENTYPE_NONFOLDERS = 2 }

    [Flags]
    public enum DisplayNameFlags
    {
        NSE_DISPLAYNAME_INFOLDER = 1,
        NSE_DISPLAYNAME_NAMESPACE_FORPARSING = 0x8000,
        NSE_DISPLAYNAME_FILESYSPATH = 0x10000,
        InFolder = NSE_DISPLAYNAME_INFOLDER,
        ForAddressBar = 0x4000,
        ForParsing = NSE_DISPLAYNAME_NAMESPACE_FORPARSING,
    }

    public enum CommonDialogType
    {
        NSE_COMMONDIALOGTYPE_OTHER,
        NSE_COMMONDIALOGTYPE_OPEN,
        NSE_COMMONDIALOGTYPE_SAVE,
        CommonDialogType_None = NSE_COMMONDIALOGTYPE_OTHER,
        CommonDialogType_Open = NSE_COMMONDIALOGTYPE_OPEN,
        CommonDialogType_Save = NSE_COMMONDIALOGTYPE_SAVE,
    }

    [Flags]
    public enum BrowseFlags { NSE_BROWSE_FLAG_DEFAULT = 0, NSE_BROWSE_FLAG_OPEN_NEW_VIEW = 1, NSE_BROWSE_FLAG_FILE_OPERATION = 2 }

    public enum ItemSelectionCommand { NSE_SELECTIONCOMMAND_SELECT, NSE_SELECTIONCOMMAND_ENTER_RENAME }

    public enum OverlayIconType { DefaultOverlayIcon, ShortcutOverlayIcon }

    public enum CachingPolicy { Default }

    [Flags]
    public enum GetSystemIconIndexFlags { SelectedIcon = 2 }
}
