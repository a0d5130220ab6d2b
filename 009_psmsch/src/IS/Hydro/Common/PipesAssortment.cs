/*
 * Keeps two static pipe tables, each mapping an outer diameter to a wall thickness, and exposes
 * them by series label through Catalog. It also defines a small value class that stores a nominal
 * diameter and width, both set once in its constructor.
 */
using obmevel.psm_knl.psm_Kernel;
using System.Collections.Generic;

namespace IS.Hydro.Common
{
    public class PipesAssortment
    {
        /// <summary>
        /// Key divided by value stays near 11 across the table, e.g. 110 / 10 = 11 and 630 / 57.2 ≈
        /// 11.0; the initial capacity of 25 equals the entry count.
        /// </summary>
        public static Dictionary<short, float> SDR11 = new Dictionary<short, float>(25)
        {
            {20,2},{25,2.3f},{32,3},{40,3.7f},{50,4.6f},{63,5.8f},{75,6.8f},{90,8.2f},{110,10},{125,11.4f},
            {140,12.7f},{160,14.6f},{180,16.4f},{200,18.2f},{225,20.5f},{250,22.7f},{280,25.4f},{315,28.6f},
            {355,32.2f},{400,36.3f},{450,40.9f},{500,45.4f},{560,50.8f},{630,57.2f},{710,64.5f}
        };

        /// <summary>
        /// Same layout with a ratio near 17, e.g. 160 / 9.5 ≈ 16.8; the table holds 26 entries.
        /// </summary>
        public static Dictionary<short, float> SRD17 = new Dictionary<short, float>(26)
        {
            {32,2},{40,2.4f},{50,3},{63,3.8f},{75,4.5f},{90,5.4f},{110,6.6f},{125,7.4f},{140,8.3f},{160,9.5f},
            {180,10.7f},{200,11.9f},{225,13.4f},{250,14.8f},{280,16.6f},{315,18.7f},{355,21.1f},{400,23.7f},
            {450,26.7f},{500,29.7f},{560,33.2f},{630,37.4f},{710,42.1f},{800,47.4f},{900,53.3f},{1000,59.3f}
        };


        /// <summary>
        /// Lookup keys contain a space ("SDR 11", "SDR 17"), unlike the field names, so callers
        /// must use these exact strings.
        /// </summary>
        public static Dictionary<string, Dictionary<short, float>> Catalog = new Dictionary<string, Dictionary<short, float>>(2)
        {
            {"SDR 11", SDR11},
            {"SDR 17", SRD17}
        };


        public short Dusl
        {
            get;
            private set;
        }

        public short Width
        {
            get;
            private set;
        }


        /// <summary>
        /// Both values are fixed here, because the private setters allow no change from outside the
        /// class.
        /// </summary>
        public PipesAssortment(short d_usl, short width)
        {
            Dusl = d_usl;
            Width = width;

        }

    }
}
