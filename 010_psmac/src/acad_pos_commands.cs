namespace psm_ac.Panel_POS_Commands
{
    /// <summary>
    /// Loaded by the kernel as psm_acad_Global.ObjAcCmd_Panel_POS; the kernel calls no member of
    /// it.
    /// </summary>
    public class acad_pos_commands
    {
    }
}
