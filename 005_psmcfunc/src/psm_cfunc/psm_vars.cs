namespace psm_cfunc
{
    /// <summary>
    /// Plug-in wide state: the storm-drain flow window, created once by PSM_TRS_VDS_SHEMA_DIA and
    /// shown again by PSM_TRS_VDS_SHEMA_S.
    /// </summary>
    public static class psm_vars
    {
        public static FrmQParam fQ;
    }
}
