namespace psm_ac
{
    /// <summary>
    /// Loaded by the kernel as psm_Vars.ObjExec; the kernel calls no member of it.
    /// </summary>
    public class acad_function_outprofil
    {
    }
}
