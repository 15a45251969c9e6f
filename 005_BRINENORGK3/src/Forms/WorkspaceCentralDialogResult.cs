namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// What the user chose in Workspace Central.
    /// </summary>
    internal enum WorkspaceCentralDialogResult
    {
        Open,
        Local,
        Close
    }
}
