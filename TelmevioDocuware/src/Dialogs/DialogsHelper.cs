/*
 * Stores one file as a new document in a file cabinet, optionally letting the user edit its index
 * values first in a store-mode FieldDialog shown on an STA thread. Without the dialog the preset
 * values are stored unchanged.
 */
using System;
using System.Collections.Generic;

namespace Telmevio.Docuware.Dialogs
{
    public static class DialogsHelper
    {
        /// <summary>
        /// Stores the file with the preset index values, after the store dialog when asked for it.
        /// Returns the new document id; 0 when the dialog was left without committing.
        /// </summary>
        public static int ShowStoreDialog(string filePath, Guid fileCabinetGuid, Guid storeDialogGuid, MetadataCollection presetFields, DocuwareProxyBase dms, bool showStoreDialog)
        {
            // Without the dialog, the preset collection itself is what gets stored.
            var index = presetFields;
            if (showStoreDialog)
            {
                // DialogThread runs the dialog directly on an STA caller, otherwise on a new STA
                // thread, and rethrows its failures as InvalidOperationException.
                index = DialogThread.Run(() =>
                {
                    using (var dialog = new FieldDialog
                    {
                        DmsProxy = dms,
                        IsSearchDialog = false,
                        FileCabinetId = fileCabinetGuid.ToString(),
                        DialogId = storeDialogGuid.ToString(),
                        PresetFieldContent = presetFields,
                        SystemFieldsVisible = false,
                    })
                    {
                        dialog.ShowDialog();
                        // Only Commit and CommitAll yield values; any abort result becomes null.
                        return dialog.Result == FieldDialogResult.Commit || dialog.Result == FieldDialogResult.CommitAll ? dialog.CommitedFieldContent : null;
                    }
                });
                // A null index means the dialog was not committed, so nothing is stored and 0 is
                // returned.
                if (index == null)
                    return 0;
            }
            // The dialog's committed collection, or the presets, become the new document's
            // metadata with the single file.
            return dms.StoreDocument(fileCabinetGuid, new Document { Files = new List<string> { filePath }, MetadataList = index, FileCabinetGuid = fileCabinetGuid });
        }
    }
}
