namespace ixvadex.PSM_KKC
{
    /// <summary>
    /// Sizes of one half of a cable-duct well ККС in millimetres, as psm_KKC.Create lofts it: the
    /// half is Lo long (Y) and Bo wide (X) at the joint, narrows by d on each side up to its top
    /// plate H higher, has walls and plate Bt thick, and an opening ww by wh for the ducts in each
    /// end wall, next to the joint. Outlines are x, y, bulge triples of closed rectangles.
    /// </summary>
    public abstract class KKC_data : CYTERIA_KKC.IShapeData
    {
        protected KKC_data(double Lo, double Bo, double H, double Bt, double d, double ww, double wh)
        {
            Arr1 = rect(-Bo / 2, -Lo / 2, Bo / 2, Lo / 2);
            Arr2 = rect(-Bo / 2 + Bt, -Lo / 2 + Bt, Bo / 2 - Bt, Lo / 2 - Bt);
            Arr3 = rect(-Bo / 2 + d, -Lo / 2 + d, Bo / 2 - d, Lo / 2 - d);
            Arr4 = rect(-Bo / 2 + d + Bt, -Lo / 2 + d + Bt, Bo / 2 - d - Bt, Lo / 2 - d - Bt);
            Arr5 = rect(-ww / 2, 0, ww / 2, wh);
            this.H = H;
            this.Bt = Bt;
            L = Lo;
        }
        static double[] rect(double x1, double y1, double x2, double y2)
        {
            return new double[] { x1, y1, 0, x2, y1, 0, x2, y2, 0, x1, y2, 0 };
        }
        /// <summary>Outer outline at the joint.</summary>
        public double[] Arr1 { get; }
        /// <summary>Inner outline at the joint.</summary>
        public double[] Arr2 { get; }
        /// <summary>Outline of the top plate.</summary>
        public double[] Arr3 { get; }
        /// <summary>Inner outline under the top plate.</summary>
        public double[] Arr4 { get; }
        /// <summary>Duct opening in the end wall, across X and up from the joint.</summary>
        public double[] Arr5 { get; }
        public double H { get; }
        public double Bt { get; }
        public double L { get; }
    }
    /// <summary>ККС-1: one shape for both load classes.</summary>
    public class KKC_1_10 : KKC_data
    {
        public KKC_1_10() : base(1000, 700, 450, 70, 30, 300, 200) { }
        public static CYTERIA_KKC.IShapeData CreateKKC_1()
        {
            return new KKC_1_10();
        }
    }
    public class KKC_2_10 : KKC_data { public KKC_2_10() : base(1520, 1000, 650, 80, 40, 500, 300) { } }
    public class KKC_2_80 : KKC_data { public KKC_2_80() : base(1520, 1000, 650, 100, 40, 500, 300) { } }
    public class KKC_3_10 : KKC_data { public KKC_3_10() : base(2300, 1300, 950, 100, 50, 700, 400) { } }
    public class KKC_3_80 : KKC_data { public KKC_3_80() : base(2300, 1300, 950, 120, 50, 700, 400) { } }
    public class KKC_4_10 : KKC_data { public KKC_4_10() : base(2700, 1300, 950, 100, 50, 800, 400) { } }
    public class KKC_4_80 : KKC_data { public KKC_4_80() : base(2700, 1300, 950, 120, 50, 800, 400) { } }
    public class KKC_5_10 : KKC_data { public KKC_5_10() : base(3300, 1300, 950, 100, 50, 900, 400) { } }
    public class KKC_5_80 : KKC_data { public KKC_5_80() : base(3300, 1300, 950, 120, 50, 900, 400) { } }
}
