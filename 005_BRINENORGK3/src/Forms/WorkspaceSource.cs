namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Where the open workspace came from: a file, the user's own remote workspaces, or one shared by a contact (read-only).
    /// </summary>
    internal enum WorkspaceSource
    {
        Local,
        Remote,
        Friend
    }
}
