namespace psm_cfunc
{
    /// <summary>
    /// Construction database of the archive, read and written by psm_db_Manager.
    /// </summary>
    public static class Global
    {
        public static psm_DataBase_contruction PS_DB_CS;
    }
}
