/*
 * SDR 17 pipe range as outer diameter and wall thickness pairs, in rising order of diameter from
 * 200 to 1000.
 */
namespace psm_sch
{
    /// <summary>
    /// Сортамент труб SDR 17
    /// </summary>
    public static class psmCatalog
    {
        /// <summary>
        /// The array is static and not readonly, so changing an element changes it for every user.
        /// </summary>
        public static PipeGeometry[] SDR17 = new PipeGeometry[]{
            new PipeGeometry(200, 11.9f),
            new PipeGeometry(225, 13.4f),
            new PipeGeometry(250, 14.8f),
            new PipeGeometry(280, 16.6f),
            new PipeGeometry(315, 18.7f),
            new PipeGeometry(355, 21.1f),
            new PipeGeometry(400, 23.7f),
            new PipeGeometry(450, 26.7f),
            new PipeGeometry(500, 29.7f),
            new PipeGeometry(560, 33.2f),
            new PipeGeometry(630, 37.4f),
            new PipeGeometry(710, 42.1f),
            new PipeGeometry(800, 47.4f),
            new PipeGeometry(900, 53.3f),
            new PipeGeometry(1000, 59.3f),
        };
    }
}
