namespace psm_sch
{
    /// <summary>
    /// Material is stored as the text of these names through ToString, so renaming a member changes
    /// the stored strings.
    /// </summary>
    public enum eMater {

        /// <summary>
        /// Полиэтилен
        /// </summary>
        ПЭ,
        /// <summary>
        /// Чугун
        /// </summary>
        Чугун,
        /// <summary>
        /// Сталь
        /// </summary>
        Сталь,
        /// <summary>
        /// Стеклопластик
        /// </summary>
        Стеклопластик
    }
}
