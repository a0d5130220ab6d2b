namespace psm_cfunc
{
    /// <summary>
    /// Host of a drawing read outside the editor; the file search and settings of the running
    /// host serve it, so it adds nothing of its own.
    /// </summary>
    public class cDwgHost
    {
    }
}
