/*
 * Assembles 3D manhole covers as AutoCAD block references from parts gathered in the static list
 * imgs. sborka is the entry point: it clears imgs, adds ears, the letter block or grating, the
 * round base and an optional ornament, then turns imgs into one block named from the letter, ear
 * count, ornament code and pet value. The base, ear, letters, grating and ornament elements are
 * built on first use and cached in static fields, and each cover receives clones of them. The
 * helpers append to imgs directly, so they expect to run between the clear and the block creation
 * in sborka.
 */
using System;
using System.Collections.Generic;
using obmevel.psm_knl;
using milevo;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using System.Linq;

namespace psm_cfunc
{
    /// <summary>
    /// Pairs an ornament's block name with the entities that form it; both constructors copy the
    /// given items into elems, so later changes to the caller's collection do not reach it.
    /// </summary>
    public class OrnamentImage
    {
        public string nameBlk;
        public List<Entity> elems = new List<Entity>();
        public OrnamentImage(List<Entity> items, string name)
        {
            elems.AddRange(items);
            nameBlk = name;
        }
        public OrnamentImage(Entity[] items, string name)
        {
            elems.AddRange(items);
            nameBlk = name;
        }
    }
    /// 
    /// Библиотека для создания 3d крышек люков
    /// 
    static class psm_cover
    {
        const double h = 5;
        const double hLuk = 10;
        const double rLuk = 300;
        const double rmin = 293;
        const double rcnt1 = 100;
        const double rcnt2 = 92;
        const BooleanOperationType plus3d = BooleanOperationType.BoolUnite;
        const BooleanOperationType minus3d = BooleanOperationType.BoolSubtract;

        static string BASENAME = "IXVADEX_COVER_";
        static string BASENAME_LIT = BASENAME + "LITERA_";
        static string BASENAME_IMG = "IMG_";
        static string BLKNAMEU = BASENAME + "USHKO_";
        static string BLKNAME_BASE = BASENAME + "BASE_ELEM_";
        // имя блока резинового уплотнителя для ДК
        static string BLKNAME_RH = BASENAME + "RESH_DK_";
        /// <summary>
        /// Indexed by ornament code: 1 WAVE, 2 RND2 and 3 _SAN match CreateOrnanet, while index 0
        /// RESH only appears in block names for covers without ornament.
        /// </summary>
        static string[] NamesOrnamet = { BASENAME_IMG + "RESH", BASENAME_IMG + "WAVE", BASENAME_IMG + "RND2",
                                       BASENAME_IMG + "_SAN", BASENAME_IMG + "SMLT"};

        /// <summary>
        /// Filled in code order 1, 2, 3 by AddOrnament_image, so entry code-1 belongs to that code.
        /// </summary>
        static List<OrnamentImage> Ornams = new List<OrnamentImage>();
        // точка вставки
        static Point3d p0 = Point3d.Origin;
        // блок основания крышки
        static BlockReference bBody = null;

        /// <summary>
        /// Letter blocks are built once when the type initializes; sborka and create_cover_resh put
        /// clones of them into imgs.
        /// </summary>
        static BlockReference Rus__D = psm_alphavit.ToBlkRef(psm_alphavit.Text3d("Д", 5), BASENAME_LIT + "__D");
        static BlockReference Rus__V = psm_alphavit.ToBlkRef(psm_alphavit.Text3d("В", 5), BASENAME_LIT + "__V");
        static BlockReference Rus_TS = psm_alphavit.ToBlkRef(psm_alphavit.Text3d("ТС", 5), BASENAME_LIT + "_TS");
        static BlockReference RusGTS = psm_alphavit.ToBlkRef(psm_alphavit.Text3d("ГТС", 5), BASENAME_LIT + "GTS");
        static BlockReference Rus__K = psm_alphavit.ToBlkRef(psm_alphavit.Text3d("К", 5), BASENAME_LIT + "__K");

        /// <summary>
        /// Runs during type initialization while Ushko is still null, so CreateUshko builds the ear
        /// block and it is stored here; later CreateUshko calls only clone it.
        /// </summary>
        static BlockReference Ushko = CreateUshko(10, -5);

        // элементы для сборки блока
        static List<Entity> imgs = new List<Entity>();


        /// 
        /// важная функция для сборки крышек люков
        /// 
        /// <param name="litera">литера крышки "Д", "В", "К", "ТС", "ДК", "ГТС"</param>
        /// <param name="Cnt">0-Без , 1-Одно 1, 2-Два </param>
        /// <param name="CodeOrmanetImage">0-Без орнамента, 1-Орнамент волна, 2-Орнамент из пластин, 3-Орнамент сан</param>
        /// <returns></returns>
        public static BlockReference  sborka(string litera, int Cnt, int CodeOrmanetImage,int pet)
        {
            // imgs is cleared here and then filled by AddUho, the switch, create_cover_resh,
            // Add_cover_base and AddSelectOrnament before it becomes the block.
            imgs.Clear();
            // Upper-casing lets lowercase Cyrillic input such as "д" match the cases below.
            litera = litera.ToUpper();
            AddUho(Cnt,pet);
            // Letters not listed, including "ДК", add no letter entity but still get ears, base
            // and ornament.
            switch (litera)
            {
                case "Д":
                    // "Д" - буквы всякие присоединяются так!
                    imgs.Add(Rus__D.Clone() as Entity);
                    break;
                case "В":
                    imgs.Add(Rus__V.Clone() as Entity);
                    break;
                case "ТС":
                    imgs.Add(Rus_TS.Clone() as Entity);
                    break;
                case "ГТС":
                    imgs.Add(RusGTS.Clone() as Entity);
                    break;
                case "К":
                    imgs.Add(Rus__K.Clone() as Entity);
                    break;
                case "РЕШ":
                    // create_cover_resh itself adds a raised "Д" to imgs, then returns the grating
                    // block added here.
                    imgs.Add(create_cover_resh(Cnt));
                    break;
            }
            // AddOrnament_image adds the cover base only with an ornament: code 0 gives a lettered
            // cover its base here, while the grating is its own base.
            if (CodeOrmanetImage == 0 && litera != "РЕШ")
                Add_cover_base();
            AddOrnament_image(CodeOrmanetImage);

            // For example "Д" with one ear, ornament 0 and pet 0 gives the block name
            // IXVADEX_COVER_DRN_IMG_RESH_UHO_1_PETL_0.
            return acad_lib.CREATE_BLOCK_ELEMENTS(imgs.ToArray(), SelectNameBlk(litera, Cnt, CodeOrmanetImage,pet), p0, 1);

        }
        static string SelectNameBlk(string s, int Cnt, int codeOrn,int pet)
        {
            string BlckName = "__";
            if (s == "К") BlckName = "K1_";
            if (s == "ДК") BlckName = "K2_";
            if (s == "ТС") BlckName = "TPS_";
            if (s == "РЕШ") BlckName = "RESH_";
            if (s == "ГТС") BlckName = "GTS_";
            if (s == "Д") BlckName = "DRN_";
            if (s == "В") BlckName = "VDP_";

            // codeOrn indexes NamesOrnamet, so it must be from 0 to 4; code 0 gives the "IMG_RESH"
            // name. Letters not listed use the "__" prefix. Example: "В", 1, 1, 0 gives
            // IXVADEX_COVER_VDP_IMG_WAVE_UHO_1_PETL_0.
            return BASENAME + BlckName + NamesOrnamet[codeOrn] + "_UHO_" + Cnt.ToString() + "_PETL_" + pet.ToString();
        }
        /// 
        /// функция создает основание для 3D крышки люка
        /// .
        /// </summary>
        public static void Add_cover_base()
        {
            // The base solid is built on the first call and kept in bBody; every call appends a
            // fresh clone, so each sborka gets one base whether it arrives here directly or via
            // AddOrnament_image.
            if (bBody == null)
            {
                // ниже создано ровное основание круглой формы
                Solid3d bs_base = acad_lib.CreateRing(100, 92, 10);
                // Inner ring (100, 92) and rim ring (300, 293), each 10 high, are united into one
                // solid.
                bs_base.BooleanOperation(BooleanOperationType.BoolUnite, acad_lib.CreateRing(100, 92, 10));
                bs_base.BooleanOperation(BooleanOperationType.BoolUnite, acad_lib.CreateRing(300, 293, 10));

                var c = new Solid3d();
                // CreateFrustum centers the solid on the origin, so this radius-300 disk 10 high
                // spans Z -5 to 5; the -7.5 shift moves it to -12.5 to -2.5.
                c.CreateFrustum(10, 300, 300, 300);
                c.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, -7.5)));
                bs_base.BooleanOperation(BooleanOperationType.BoolUnite, c);


                bBody = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { bs_base }, BLKNAME_BASE);
            }
            imgs.Add(bBody.Clone() as BlockReference);

        }

        /// 
        /// Добавляет уши для люка (остальное по обстоятельствам) dK
        /// 
        /// <param name="uhi">Один или два</param>
        static void AddUho(int uhi, int pet)
        {
            // A count of 0 or less adds no ears. Rotation is uhcoef·π/2: one ear sits at 0, two
            // ears at 0 and π because the second index is raised to 2, so they face each other.
            for (int i = 0;i<uhi;i++)
            {
                var uh = Ushko.Clone() as BlockReference;
                    var uhcoef = i;
                    if (uhi == 2 && i == 1) uhcoef = i + 1;
                    uh.Rotation = uhcoef * Math.PI / 2;
                imgs.Add(uh);

                // With a single ear and pet 1, another ear clone is added stretched to twice its X
                // scale, and the first ear is turned to π.
                if (uhi == 1 && pet == 1)
                {
                    var uh1 = Ushko.Clone() as BlockReference;
                    uh1.ScaleFactors = new Scale3d(2,1,1);

                    uh.Rotation = Math.PI;
                    imgs.Add(uh1);
                }
            }
        }

        /// 
        /// Создает выпуклую петлю для крышки
        /// 
        /// Высота
        /// Смещение по Z
        /// Возвращает блок
        public static BlockReference CreateUshko(double h, double movZ = 0)
        {
            // важный блок для люка дк - создается только один раз!
            if (Ushko == null)
            {
                // контур выпуклости
                double[] pt2d = new double[] {-32.5, -333.75, 0.0, //1
                                              -32.5, -311.737813113013, 0.288598993975506, //2
                                              -41.7266491681601, -297.083972555231, 0.0694265399235082, //3
                                              41.7266491681603, -297.083972555231, 0.288598993975522, //4
                                              32.5, -311.737813113013, 0.0, //5
                                              32.5, -333.75, -0.414213562373095, //6
                                              16.25, -350.0, 0.0, //7
                                              -16.25, -350, -0.414213562373095};//8
                // Each commented triple of pt2d is one outline point passed to createfromArr.
                var ushLine = acad_lib.createfromArr(pt2d);

                // The h parameter here is the sweep height and hides the class constant h.
                var ush = acad_lib.Sweep(h, ushLine);

                var eBase = ushLine.GeometricExtents;
                var eSolid = ush.GeometricExtents;

                var v = new Vector3d(eBase.MinPoint.X - eSolid.MinPoint.X, eBase.MinPoint.Y - eSolid.MinPoint.Y, movZ);


                // Moves the solid so its minimum X and Y corner matches the outline's, keeping the
                // outline's place relative to the origin, and shifts it by movZ in Z (-5 for the
                // cached ear).
                ush.TransformBy(Matrix3d.Displacement(new Vector3d(eBase.MinPoint.X - eSolid.MinPoint.X
                    , eBase.MinPoint.Y - eSolid.MinPoint.Y, movZ)));

                // Only this branch builds geometry; the static initializer stores the result in
                // Ushko.
                return acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { ush }, BLKNAMEU);
            }
            else
                return Ushko.Clone() as BlockReference;
        }


        public static void initImage(int code)
        {
            // Codes of 0 and below are ignored; an ornament already in Ornams under its name is
            // not rebuilt, so repeated calls keep one entry per code.
            if (code > 0)
            {
                string nmImage = NamesOrnamet[code];
                var im = Ornams.Find(x => x.nameBlk == nmImage);
                if (im == null) Ornams.Add(new OrnamentImage(CreateOrnanet(code), nmImage));
            }
        }
        public static Entity[] CreateOrnanet(int code)
        {
            // Codes 1 to 3 give the wave, plate and sun ornaments, each built with height 5; any
            // other code gives null.
            if (code == 1)
            {
                return new Entity[] { create_cover_ornament_volna(600, 5) };
            }
            else if (code == 2)
                return create_cover_ornament_2(5, code).ToArray();
            else if (code == 3)
                return create_cover_ornament_sun(5, code).ToArray();

            return null;
        }
        public static void AddOrnament_image(int code)
        {
            // Code 0 adds nothing here, not even the base.
            if (code == 0) return;

            Add_cover_base();
            // On first use Ornams is filled for codes 1, 2, 3 in that order, which
            // AddSelectOrnament relies on when it reads index code-1.
            if (Ornams.Count == 0)
            {
                // сперва нужно создать все Блоки
                for (int i = 1; i < 4; i++)
                    initImage(i);
            }

            AddSelectOrnament(code);

        }
        /// 
        /// Выбирает тип орнамента и вставляет его в список элементов люка
        /// 
        /// Код орнамента
        public static void AddSelectOrnament(int code)
        {
            try
            {
                // Code 2 reads Ornams[1], the RND2 plates. A code outside 1 to 3 raises an index
                // error that the empty catch swallows, so the cover just gets no ornament.
                var B = Ornams[code - 1];

                List<Entity> items = new List<Entity>();
                // Cached elements are cloned, so the stored entities themselves never go into a
                // block and can be cloned again for the next cover.
                foreach(var elem in B.elems)
                    items.Add(elem.Clone() as Entity);

                imgs.Add(acad_lib.CREATE_BLOCK_ELEMENTS(items.ToArray(), B.nameBlk));
            }
            catch
            {
            }
        }
        /// 
        /// орнамент в виде волны
        /// </summary>
        /// <param name="d">диаметр крышки</param>
        /// <param name="h">высота выпуклости</param>
        /// <returns></returns>
        public static Solid3d create_cover_ornament_volna(double d, double h)
        {
            // dy starts at 0 and is set by create_cover_fragment_wave to the fragment's height,
            // which becomes the row spacing.
            double dy = 0;
            double dy1 = d / 2;
            double rmax = 282.5;
            double dy2 = 2 * dy;
            // With d 600, dx0 is 600/11 ≈ 54.55 and dx starts at -6·dx0 ≈ -327.3.
            double dx0 = d / 11;
            double dx = -6 * dx0;
            var ds = create_cover_fragment_wave(h, ref dy);
            Solid3d val = null;
            // dx is advanced before each copy, so the first fragment lands at -5·dx0 ≈ -272.7 and
            // copies step right by dx0 until dx reaches 6·dx0, forming one row.
            while (dx < 6 * dx0)
            {

                dx = dx + dx0;
                var b = ds.Clone() as Solid3d;
                b.TransformBy(Matrix3d.Displacement(new Vector3d(dx, 0, 0)));
                // сложим
                if (val == null)
                    val = b;
                else
                    val.BooleanOperation(BooleanOperationType.BoolUnite, b);
            }

            // Each pass copies all of val, so rows grow from {0} to {0, dy}, then {-dy, 0, dy},
            // then {-3dy … dy}: five rows after the three shifts.
            var dops = new double[] { dy, -dy, -2 * dy };

            for (int i = 0; i < dops.Length; i++)
            {
                var b = val.Clone() as Solid3d;
                b.TransformBy(Matrix3d.Displacement(new Vector3d(0, dops[i], 0)));
                // сложим
                val.BooleanOperation(BooleanOperationType.BoolUnite, b);

            }
            // тут определим радиус описывающей окружности для обрезки элемента по окружности
            var ex = val.GeometricExtents;
            // ширина по x и y будет одинакова а центр описывающей окружности 0,0
            var R = Math.Max(ex.MaxPoint.X - ex.MinPoint.X, ex.MaxPoint.Y - ex.MinPoint.Y);
            // rmax - констатно R - вычисляют
            var c = acad_lib.CreateRing(R, rmax, h * 3);
            // CreateRing may return null, and then no trimming is done.
            if (c != null)
                val.BooleanOperation(BooleanOperationType.BoolSubtract, c);

            var rg = new Solid3d();
            // A cylinder centered on the origin, radius rcnt1 100 and height 15, clears the middle
            // of the pattern.
            rg.CreateFrustum(h * 3, rcnt1, rcnt1, rcnt1);

            val.BooleanOperation(BooleanOperationType.BoolSubtract, rg);



            return val;
        }

        /// 
        /// фрагмент узора (крышка люка - орнамент) - даданный и переделанный
        ///  
        public static Solid3d create_cover_fragment_wave(double h, ref double dy)
        {
            // крышки выполняются из чугуна - следоателльно из за литья будут скруглены углы: порядка 0.1
            var pt2d = new double[] {4.594046336676,41.690544647969,-0.0987258730624113,//1
  0.846706639753506,22.8970155622864,0,//2
  -15.6230855142275,-16.7603530036961,0.0987258730624104,//3
  -19.982235773914,-38.6222133686728,0,//4
  -11.982235773914,-38.6222133686728,-0.0987258730624108,//5
  -8.23489607699048,-19.8286842829912,0,//6
  8.23489607699048,19.8286842829912,0.0987258730624111,//7
  12.594046336676,41.6905446479688,0.0987258730624104,//8
  8.23489607698957,63.5524050129453,0,//9
  -8.2348960769915,103.209773578928,-0.0987258730624108,//10
  -11.9822357739149,122.003302664609,0,//11
  -19.9822357739149,122.003302664609,0.0987258730624114,//12
  -15.6230855142285,100.141442299633,0,//13
  0.84670663975362,60.4840737336501,-0.0987258730624111};
            var bl = acad_lib.createfromArr(pt2d);
            var xtent = bl.GeometricExtents;
            // Passed back by ref so create_cover_ornament_volna can space rows by the outline's Y
            // height.
            dy = xtent.MaxPoint.Y - xtent.MinPoint.Y;
            // The sweep path runs from p0 straight up by h, giving the fragment its thickness.
            var sl = new Line(p0, new Point3d(0, 0, h));

            var val = acad_lib.Sweep(sl, bl);


            return val;
        }
       
        public static List<Entity> create_cover_ornament_sun(double h, int code)
        {
            var pt2d = new double[] {100.000000000065,-2.50000000001342, 0.160364712215905,
            246.614477106764, 85.1088891142437, -0.558350751712895,
            269.498850762114, 82.729370855791, 0,
            284.459888966049, 71.5155140406355, 0.0575362563402092,
            247.735371235492, 156.195216267701, -0.221521892007893,
            245.463595901378, 103.970368951356, -0.163358643366814,
            100.000000000065, 2.49999999998658, 0,
            100.000000000065, -2.50000000001342, 0};
            var bl = acad_lib.createfromArr(pt2d);
            // нужна Line
            var sl = new Line(Point3d.Origin, new Point3d(0, 0, h));

            var val = acad_lib.Sweep(sl, bl);
            // нужно центр крышки и контура смело привязать к координате 0,0
            var extb = bl.GeometricExtents;
            var exts = val.GeometricExtents;

            // Moves the swept solid so its minimum corner matches the outline's, keeping the
            // outline's distance from the origin, the center the copies turn about.
            var dx = extb.MinPoint.X - exts.MinPoint.X;
            var dy = extb.MinPoint.Y - exts.MinPoint.Y;
            val.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
            // сделать блок 
            var BlkRef = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { val }, NamesOrnamet[code] + "_ELEM");
            // 16 clones 2π/16 = 22.5° apart fill a full circle, the last at 337.5°.
            double angl = 2.0 * Math.PI / 16.0;
            List<Entity> items = new List<Entity>();
            for (int i = 0; i < 16; i++)
            {
                var br = BlkRef.Clone() as BlockReference;
                br.Rotation = Convert.ToDouble(i) * angl;
                items.Add(br);
            }
            return items;
        }

        public static List<Entity> create_cover_ornament_2(double h, int code)
        {

            var pt2d = new double[] {122.703445017924,48.660708797498,0,
            130.594654916108,19.2103125242974,0,
            98.9353383049363,14.5533100853821,0,
            92.9571553165543,36.8641733314403,0,
            122.703445017924,48.660708797498,0 };

            var pt2d1 = new double[] {182.821033552838,46.9339098016326,0,
            188.738947615324,1.98288972275157,0,
            141.803865404047,1.48979016206829,0,
            137.357601928529,35.2625142424978,0,
            182.821033552838,46.933909801633,0 };

            var pt2d2 = new double[] {233.686951221692,32.2268597158136,0,
            231.713047999912,62.0873240873973,0,
            218.492266148794,88.9341964128792,0,
            179.896209558978,72.772599122321,0,
            189.802604833553,50.857454686541,0,
            192.180987083731,26.9251852402627,0,
            233.686951221692,32.2268597158136,0 };
            var pt2d3 = new double[] {239.779120299706,62.5401317551896,0,
            241.80887663332,31.834742547614,0,
            247.795422083815,1.65027450970189,0,
            297.738947615324,1.98288972275105,0,
            288.106948618347,75.1451857178074,0,
            239.779120299706,62.5401317551899,0 };

            // Four closed outlines, each repeating its first point at the end, make one plate
            // group.
            Polyline[] pls = new Polyline[] { acad_lib.createfromArr(pt2d), acad_lib.createfromArr(pt2d1),
                                              acad_lib.createfromArr(pt2d2), acad_lib.createfromArr(pt2d3) };

            // Sweeps run from Z 5-h up to 5, so with h 5 the plates span Z 0 to 5.
            var sl = new Line(new Point3d(0, 0, 5 - h), new Point3d(0, 0, 5));

            List<Entity> items = new List<Entity>();
            for (int i = 0; i < 4; i++)
            {
                var val = acad_lib.Sweep(sl, pls[i]);
                var exp = pls[i].GeometricExtents;
                var exv = val.GeometricExtents;

                // Same minimum-corner alignment as the sun ornament, so each plate keeps its place
                // around the origin.
                var dx = exp.MinPoint.X - exv.MinPoint.X;
                var dy = exp.MinPoint.Y - exv.MinPoint.Y;
                val.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
                items.Add(val);
            }
            // здесь нужно сделать блок из items а потом провести построение элементов по кругу
            var blk = acad_lib.CREATE_BLOCK_ELEMENTS(items.ToArray(), NamesOrnamet[code] + "_ELEM");
            // Clones of the group are turned in steps of 0.2618 rad for as long as the angle stays
            // below 2π.
            double step = 0.2617993877991494;
            List<Entity> items1 = new List<Entity>();
            for (double d = 0d; d < Math.PI * 2; d = d + step)
            {

                var blk1 = blk.Clone() as BlockReference;
                blk1.Rotation = d;
                items1.Add(blk1);
            }
            return items1;
        }
        /// 
        /// Создает блок резинового вставого кольца (без верхнего перекрытия, отдельно под ДК)
        /// </summary>
        /// <param name="Cnt">Количество петель 0-без петель, 1-одна петля, 2-две петли(ДК)</param>
        /// <returns>Блок</returns>
        public static BlockReference create_cover_resh(int Cnt)
        {
            // сперва создать резиновое кольцо
            double h = 33;
            // h here is 33 and hides the class constant; movH is 16.5.
            double movH = h / 2;
            // The grating solid is built once and kept in vds_resh; Cnt does not change it.
            if (vds_resh == null)
            {
                var c = Math.PI / 6;

                Solid3d soliDiskRH = acad_lib.CreateRing(100, 0, movH);
                soliDiskRH.BooleanOperation(BooleanOperationType.BoolUnite, acad_lib.CreateRing(100, 100 + 4, movH + 3, 0, 0, 3));
                Solid3d sP = new Solid3d();
                // CreateBox centers the box, so this 600-long strip with a 16.5 by 16.5 section
                // crosses the origin.
                sP.CreateBox(600, movH, movH);
                // используем функцию копирования
                var sP4 = acad_lib.SelfCopyAsRotate(sP, c);
                // SelfCopyAsRotate unites the rotated copy into the solid it is given and returns
                // that solid, so sP4 and sP are one solid and each call keeps the strips before it.
                sP = acad_lib.SelfCopyAsRotate(sP4, 2 * c);
                sP = acad_lib.SelfCopyAsRotate(sP4, 4 * c);

                double xR = rcnt1; // так можно понять до какого раззмера рисовать накладки из резины (дуги по наружному диаметру)
                for (int i = 0; i < 3; i++)
                {
                    // xR starts at rcnt1 100 with h 33, so the rings go from 133 to 166, 199 to
                    // 232, and 265 to 300, the last outer value being fixed at 300.
                    var rN = i == 2 ? 300 : xR + 2 * h;
                    soliDiskRH.BooleanOperation(BooleanOperationType.BoolUnite, acad_lib.CreateRing(xR + h, rN, movH));
                    xR = rN;
                }
                soliDiskRH.BooleanOperation(BooleanOperationType.BoolUnite, sP);

                vds_resh = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { soliDiskRH }, BLKNAME_RH);
            }
            // The "Д" letter goes into imgs here rather than being returned, raised to Z 8.25
            // (movH/2).
            BlockReference D = Rus__D.Clone() as BlockReference;
            // специально сместил фактическую литеру по Z
            D.Position = new Point3d(0, 0, movH / 2);
            imgs.Add(D);

            // Callers get a clone, so the cached block reference itself never goes into an
            // assembled block.
            return vds_resh.Clone() as BlockReference;
        }
        static BlockReference vds_resh = null;
    }
}
