namespace Telmevio.Docuware
{
    /// <summary>
    /// Defines the provided behaviour in DocumentChangedDialog.
    /// </summary>
    public enum DocumentChangedDialogMode
    {
        /// <summary>
        /// Shows the Version dialog.
        /// </summary>
        Version,

        /// <summary>
        /// Shows the "Solve conflict" dialog.
        /// </summary>
        SolveConflict,

        /// <summary>
        /// Shows the Version Append dialog.
        /// </summary>
        VersionAppend
    }

    /// <summary>
    /// Contains all possible results of DocumentChangedDialog.
    /// </summary>
    public enum DocumentChangedDialogResult
    {
        /// <summary>
        /// No button was checked.
        /// </summary>
        None,

        /// <summary>
        /// Overwrite radio button was checked.
        /// </summary>
        Overwrite,

        /// <summary>
        /// New version radio button was checked.
        /// </summary>
        NewVersion,

        /// <summary>
        /// New document radio button was checked.
        /// </summary>
        NewDocument,

        /// <summary>
        /// Append radio button was checked.
        /// </summary>
        Append
    }
}
