namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Where Save As writes the workspace.
    /// </summary>
    internal enum WorkspaceSaveMode
    {
        Cancel,
        Local,
        Remote
    }
}
