namespace psm_cfunc
{
    /// <summary>
    /// Averaged depth interval of the two-line sampling; the command keeps an empty list of them.
    /// </summary>
    public class LenData
    {
    }
}
