namespace Telmevio.Docuware
{
    /// <summary>
    /// Contains all possible results of FieldDialog.
    /// </summary>
    public enum FieldDialogResult
    {
        /// <summary>
        /// Dialog has been closed without a button click.
        /// </summary>
        None,

        /// <summary>
        /// Commit button was pressed.
        /// </summary>
        Commit,

        /// <summary>
        /// CommitAll button was pressed.
        /// </summary>
        CommitAll,

        /// <summary>
        /// Abort button was pressed.
        /// </summary>
        Abort,

        /// <summary>
        /// AbortAll button was pressed. The callers stop on Abort, so both are one value.
        /// </summary>
        AbortAll = Abort,

        /// <summary>
        /// Abort was pressed and only the current item is skipped.
        /// </summary>
        AbortCurrent
    }
}
