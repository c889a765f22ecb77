/*
 * Holds the settings of one archive profile as plain properties, with nothing checked on
 * assignment. Tree lists the index field used at each folder level from the top, and GetTreeItem
 * turns a 1-based level into a position in that list. Tree and Columns start as empty lists, while
 * the Guid properties start as Guid.Empty and the strings as null until they are set.
 */
using System;
using System.Collections.Generic;

namespace Telmevio.Docuware
{
    /// <summary>One configuration of the admin tool: a file cabinet shown as a folder tree.</summary>
    public class ArchiveProfile
    {
        public string Name { get; set; }
        public string DocuwareUserName { get; set; }
        public string DocuwarePassword { get; set; }
        public string DocuwareServer { get; set; }
        public int DocuwarePort { get; set; }
        public string DocuwareOrganization { get; set; }
        public bool EnableAutoUpdate { get; set; }
        public string FixedBasePath { get; set; }
        public string Language { get; set; }
        public string LicenseKey { get; set; }
        public bool UseAlternativeWatcher { get; set; }

        public bool ShowDeleteEmptyFieldsCheckbox { get; set; }
        public Guid FileCabinetGuid { get; set; }
        /// <summary>The field of each folder level, from the top.</summary>
        public List<string> Tree { get; set; } = new List<string>();
        public string FileNameField { get; set; }
        public bool ShowTiffAsPdf { get; set; }
        public bool ShowStoreDialog { get; set; }
        /// <summary>
        /// The four dialog Guids are Guid.Empty until assigned, so a profile that never sets them
        /// keeps that value for each dialog.
        /// </summary>
        public Guid TreeStructureDialogGuid { get; set; }
        public Guid SearchDialogGuid { get; set; }
        public Guid StoreDialogGuid { get; set; }
        public Guid InfoDialogGuid { get; set; }
        public bool IsSelective { get; set; }
        public string WebClientUrl { get; set; }
        public bool WebClientAvailable { get; set; }
        public string SelectiveField { get; set; }
        public string SelectionFrom { get; set; }
        public bool CreateThumbnails { get; set; }
        public bool ShowCheckedOut { get; set; }
        public bool ShowEmptyFolders { get; set; }
        public bool FolderAsIndex { get; set; }
        public bool HideStoreUser { get; set; }
        public bool AutoCheckOut { get; set; }
        public string FileExtensionField { get; set; }
        public string AnnotationField { get; set; }
        public int DefaultContextEntry { get; set; }
        public string PropertyFieldCreationDate { get; set; }
        public string PropertyFieldModifiedDate { get; set; }
        public string PropertyFieldLastAccessDate { get; set; }
        public string PropertyFieldSize { get; set; }
        public string PropertyFieldExtension { get; set; }
        public string PropertyFieldFolder { get; set; }
        public string PropertyFieldPath { get; set; }
        public string PropertyFieldRandom { get; set; }
        public bool CloningEnabled { get; set; }
        public bool OnlyShowDefaultAction { get; set; }
        public string VersionField { get; set; }
        public string InitialVersion { get; set; }
        /// <summary>
        /// Columns starts as an empty list rather than null, so it can be enumerated or added to on
        /// a new profile.
        /// </summary>
        public List<DocuwareField> Columns { get; set; } = new List<DocuwareField>();
        public int MaximumResults { get; set; }
        public int MaximumResultsBlockSize { get; set; }
        public int MaximumRecentLocations { get; set; }
        public int UnfilteredLevel { get; set; }
        public bool WebclientDialogs { get; set; }
        public string WebbasketName { get; set; }

        /// <summary>The field of the 1-based folder level; null below the deepest level.</summary>
        public string GetTreeItem(int level)
        {
            // Levels are 1-based, so level n reads Tree[n - 1]; with Tree = ["Customer", "Year"],
            // level 1 gives "Customer", level 2 gives "Year", and 0, 3 or any negative level give
            // null instead of throwing.
            return level >= 1 && level <= Tree.Count ? Tree[level - 1] : null;
        }
    }
}
