/*
 * Builds a flat composition of solids from hard-coded coordinate tables. Each table becomes a
 * polyline through acad_lib.createfromArr and is swept 25 units up Z along the shared line araph.
 * Ten of the profiles form one block that is placed once. Two tables make a band by subtraction.
 * Two further groups become template blocks that are placed here only through clones rotated about
 * the origin, some of them first pushed out along Y. The sweep-then-realign loop appears three
 * times with the same steps.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;

namespace ixvadex
{
    static class psm_samolet
    {
        public static void Create()
        {
            // Each table is a flat list whose length is a multiple of three, read by
            // acad_lib.createfromArr. Most tables end by repeating their first triple.
            double[] A = new double[] {
                -198.550270934988, 12.6435163082963, 0.100960122452842,
                -195.415793992213, -0.65495143705482, 0.303145583444595,
                -183.286634213408, -6.73966413060145, 0.364805398259433,
                -172.596230334076, 3.98066849818531, 0,
                -160.030121487142, 2.18652910756566, -0.366502628732534,
                -185.44578426566, -16.2270034348841, -0.868883852160603,
                -185.44578426566, 41.5140360514766, -0.366502628732534,
                -160.030121487142, 23.1005035090269, 0,
                -172.596230334076, 21.3063641184073, 0.364805398259433,
                -183.286634213408, 32.026696747194, 0.303145583444595,
                -195.415793992213, 25.9419840536474, 0.100960122452842,
            };
            double[] D = new double[] {
                -117.957730755639, 12.9247042379234, 0,
                -131.934712453988, 10.0738792682416, 0.479856996112145,
                -139.448773093422, -0.988855502405499, 0.729067203321129,
                -118.171664946628, 1.02250789402634, 0,
                -117.756400088007, -6.57646126711043, -0.261297637107585,
                -134.458481368683, -16.686694721247, -0.871427039994217,
                -142.192810531395, 15.3774865954566, 0,
                -119.208108667782, 20.5443627300747, 0,
            };
            // E shares vertices with D: its first two points match D's fourth and fifth, and it
            // also passes through D's first and last points, so the two outlines meet along common
            // edges.
            double[] E = new double[] {
                -118.171664946628,	1.02250789402634,	0,
                -117.756400088007,	-6.57646126711008,	0,
                -119.097475424393,	-16.1702996362062,	0,
                -106.674867475105,	-16.3819273246622,	0,
                -106.052646353043,	28.353484364708,	0.330205421630652,
                -127.837936795497,	41.8910514861855,	0.354372327211144,
                -150.75199951951,	26.435661610774,	0,
                -139.577161227893,	22.3743920331244,	-0.793009868152491,
                -118.010247607673,	22.2201454568503,	-0.356851229022055,
                -119.208108667782,	20.5443627300747,	0,
                -117.957730755639,	12.9247042379234,	0,
                -118.171664946628,	1.02250789402634,	0
            };
            double[] H = new double[] {
                -82.3457330615183,	-17.6702606628351,	0,
                -93.5708391602857,	-17.4585866943708,	0,
                -92.5092305451353,	38.8386964665382,	0,
                -74.8274857821362,	38.5052684302751,	0,
                -60.9545039894201,	-1.90053505222386,	0,
                -46.0230020617673,	37.7883639548872,	0,
                -28.8676491037386,	37.576689986422,	0,
                -29.5649188483464,	-18.9343144721502,	0,
                -39.6610305798689,	-18.8097420403554,	0,
                -40.5203316781699,	23.623801022919,	0,
                -55.8457691935073,	-17.9581657836725,	0,
                -67.9523161785273,	-17.787746497198,	0,
                -81.7640039550097,	23.623801022919,	0,
                -82.3457330615183,	-17.6702606628351,	0
            };
            // P and S share the same start point (7.83, 37.78) and the same later X value of 7.83.
            double[] P = new double[] {
                7.82774805200643,	37.7839707027615,	0.447001110296927,
                -18.3280931020108,	7.65226008113223,	0.425855178279307,
                7.82774805200643,	-20.0583896328608,	0,
                7.82774805200643,	-9.57028558334423,	-0.354450578653308,
                -8.59509515174068,	9.29018016410191,	-0.43617301442076,
                7.82774805200643,	27.6013098759267,	0,
                7.82774805200643,	37.7839707027615,	0
            };
            // S mirrors P about x ≈ 7.83. The Y values are the same, X is reflected (-18.33
            // becomes 33.98), and the non-zero third values are negated.
            double[] S = new double[] {
                7.82774805200643,	37.7839707027615,	-0.447001110296927,
                33.9835892060237,	7.65226008113223,	-0.425855178279307,
                7.82774805200643,	-20.0583896328608,	0,
                7.82774805200643,	-9.57028558334423,	0.354450578653308,
                24.2505912557535,	9.29018016410191,	0.43617301442076,
                7.82774805200643,	27.6013098759267,	0,
                7.82774805200643,	37.7839707027615,	0,
            };
            double[] T = new double[] {
                92.9549493604463,	-20.1848265314284,	0,
                81.547045691017,	-20.5586419219771,	0,
                82.1030845719743,	25.7397278811222,	0,
                61.4089921616484,	25.9882619015467,	0,
                60.4854476999753,	-2.85213540390487,	0,
                60.3165280746931,	-8.1271484736616,	-0.410627060352971,
                48.8287164903504,	-20.6215038246928,	0,
                39.2913950561233,	-20.26846786843,	0,
                39.6787093037547,	-9.80511304525492,	0,
                44.7047455196859,	-9.99115810139983,	0.508803191681218,
                49.2997001996173,	-6.02943906360451,	0,
                48.8303625427025,	37.229711936294,	0,
                94.0342658821373,	36.833347737479,	0,
                92.9549493604463,	-20.1848265314284,	0,
            };

            // W and X share their start point (130.32, 36.92) and the vertices (130.41, 12.20) and
            // (130.36, 27.17).
            double[] W = new double[] {
                130.324043923565,	36.9231176861294,	0.412919388464258,
                103.765188765901,	11.2498997319226,	0,
                104.440239477519,	-3.32303618109199,	0.325648576223418,
                130.527750044785,	-21.5093895538921,	0.339408283265329,
                155.069471395236,	-4.53744875384291,	0,
                143.483191822367,	-2.66891523094435,	-0.338564119886942,
                130.495866425681,	-12.3636663278793,	-0.389285551156421,
                116.051217726186,	3.82849510585129,	0,
                130.439242804763,	3.87865432234232,	0,
                130.410248618854,	12.1955520567191,	0,
                116.320932721335,	12.1464341936034,	-0.46057773557621,
                130.358029251194,	27.1745254944259,	0,
                130.324043923565,	36.9231176861294,	0
            };
            double[] X = new double[] {
                130.324043923565,	36.9231176861294,	-0.439643979146783,
                156.040839348456,	12.6243543406681,	0,
                155.784952071122,	3.58826250523907,	0,
                130.440563183762,	3.49990745427889,	0,
                130.410248618854,	12.1955520567191,	0,
                145.295034288198,	12.2474430690528,	0.417121373322362,
                130.358029251194,	27.1745254944259,	0,
                130.324043923565,	36.9231176861294,	0
            };
            double[] Y = new double[] {
                190.129625923686,	-21.3722712182616,	0,
                177.253657811149,	-21.4484175973239,	0,
                178.161623460572,	25.1838044606457,	0,
                159.886982413484,	25.5396259418881,	0,
                160.097263673559,	36.3394644827479,	0,
                210.192866422802,	35.3640641163034,	0,
                210.098791619412,	25.3652891574111,	0,
                191.264189299582,	25.5424970171202,	0,
                191.541586219513,	-21.3639211149554,	0
            };
            // Z and AS each trace a long outline, and AS lies outside Z at each corner.
            // Subtracting Z's solid from AS's therefore leaves a band.
            double[] Z = new double[] {
                -230.444216186923,	-36.8160120889588,	-0.379474166713625,
                -238.610380242317,	-32.1231716754774,	0,
                -236.053118552776,	59.5082276161523,	-0.429286572379586,
                -223.117486859584,	64.4338981826295,	0,
                228.576245672462,	58.3690263583121,	-0.470677989306982,
                235.898343075358,	46.3466837647647,	0,
                236.180240371745,	-36.3205443243496,	-0.502037415048004,
                225.442951941135,	-44.3163714175316,	0,
                -230.444216186923,	-36.8160120889588,	0,
            };
            double[] AS = new double[] {
                -233.650970614675,	-47.0579908561995,	-0.261877152392985,
                -247.397059649462,	-34.3650114972043,	0,
                -244.319267749626,	60.5012014024978,	-0.393233084788181,
                -223.741496470117,	73.4257990957194,	0,
                226.331143768606,	67.6777765533261,	-0.443518082552783,
                245.087268552568,	52.2797566362424,	0,
                244.071170601004,	-39.4118190547306,	-0.290110906105216,
                229.050408464158,	-52.9170076639421,	0,
                -233.650970614675,	-47.0579908561995,	0,
            };
            // BT, BY and CI are the profiles of the IXVADEX_MAN block. BY and CI both pass through
            // (0.094, 155.57) and (0.222, 179.00).
            double[] BT = new double[] {
                0.255670554372045,	153.208531840039,	-0.486733368367066,
                9.66071717759769,	144.091955336386,	-0.329091470096266,
                0.605861090269173,	135.802978703108,	-0.432333197759832,
                -7.57878638136315,	144.743865890992,	-0.433079189654678,
                0.255670554372045,	153.208531840039,	0,
            };
            double[] BY = new double[] {
                11.4564126286423,	197.113115666973,	0,
                8.42282716560294,	176.161358086982,	0,
                7.39359188795788,	166.5511253138,	0.491129771491439,
                10.7630866751279,	164.622877188864,	0,
                19.5530165555538,	175.123567095798,	-0.277559894877188,
                21.8878315223265,	170.182076531382,	0,
                12.2051591518102,	158.44596906822,	-0.246091356794993,
                7.87894172174856,	155.357532973954,	0,
                0.093709491462505,	155.567234259916,	0,
                0.222002824262745,	179.002154304552,	0.168946216008606,
                3.59986657555783,	185.815363022512,	0,
                5.71013946422681,	197.716601910294,	0,
                11.4564126286423,	197.113115666973,	0,
            };

            // CI is close to a mirror of BY about the Y axis. Its third values are BY's with the
            // sign flipped, and its Y values nearly match.
            double[] CI = new double[] {
                -10.8134444023951,	197.23503091883,	0,
                -8.00943265064501,	176.251315696107,	0,
                -7.08547741549625,	166.630390276226,	-0.491129771491439,
                -10.4758818126785,	164.739148891406,	0,
                -19.1503172578546,	175.335446619003,	0.277559894877188,
                -21.539094561067,	170.419815131296,	0,
                -11.9854961960771,	158.578399637272,	0.246091356794993,
                -7.6933520421438,	155.442782740649,	0,
                0.093709491462505,	155.567234259916,	0,
                0.222002824262745,	179.002154304552,	-0.168946216008606,
                -3.08106354095726,	185.851937450298,	0,
                -5.06090834059174,	197.775567488926,	0,
                -10.8134444023951,	197.23503091883,	0,
            };
            double[] DB = new double[] {
                46.952779258263,	144.959072628249,	-0.395084448604509,
                51.3581728271137,	134.003311630364,	-0.441530805088136,
                39.9746574620288,	129.425914826076,	-0.325619898448376,
                35.5074278783159,	139.045934890274,	-0.43589093167775,
                46.952779258263,	144.959072628249,	0,
            };
            // DC, DO and DY join at shared points. DC and DO both start at (46.82, 167.56). DY
            // starts at DC's last point (61.98, 162.96). DO and DY both pass through (56.77,
            // 172.52).
            double[] DC = new double[] {
                46.8162572560373,	167.556403221346,	0,
                42.7735971630536,	157.414459650339,	0,
                36.1458334021663,	173.974450099229,	0.424281770990367,
                33.2001624506083,	169.926454397342,	0,
                38.9686163148399,	151.636637191785,	0,
                42.6068735088556,	149.182210351513,	0,
                51.3386973663146,	147.000493677808,	-0.251811563237843,
                54.4312176291824,	142.864321747635,	0,
                59.4786744987723,	127.940804345186,	0.253696405053299,
                64.364830243594,	129.593408065542,	0,
                58.0097858763256,	149.875082896458,	0,
                61.977016790478,	162.959684411084,	0,
            };
            double[] DO = new double[] {
                46.8162572560373,	167.556403221346,	0,
                51.3580746127326,	190.450799756544,	0,
                56.5262536808716,	189.979162239776,	0,
                56.7660409292475,	172.515796168071,	0,
                54.4246083705906,	165.254468745525,	0,
                46.8162572560373,	167.556403221346,	0,
            };
            double[] DY = new double[] {
                61.977016790478,	162.959684411084,	0,
                71.2235212475607,	184.427627103938,	0,
                66.6636367336627,	186.905523398678,	0,
                56.7660409292475,	172.515796168071,	0,
                54.4231673667473,	165.249999857158,	0,
                61.977016790478,	162.959684411084,	0,

            };
            // These are the ten profiles of the first block. Z, AS and the hole tables are handled
            // separately below.
            Polyline[] SEC = new Polyline[] {
                acad_lib.createfromArr(A),
                acad_lib.createfromArr(D),
                acad_lib.createfromArr(E),
                acad_lib.createfromArr(H),
                acad_lib.createfromArr(P),
                acad_lib.createfromArr(S),
                acad_lib.createfromArr(T),
                acad_lib.createfromArr(W),
                acad_lib.createfromArr(X),
                acad_lib.createfromArr(Y),
            };

            // The shared sweep path is a 25-unit segment straight up Z from the origin, so every
            // solid here is 25 thick.
            Line araph = new Line(Point3d.Origin, new Point3d(0, 0, 25));


            List<Entity> res = new List<Entity>();
            // For each profile, the solid is swept and then shifted by the difference between the
            // minimum corners of the profile's and the solid's extents. Whatever placement Sweep
            // produced, this puts the solid back over where the profile was drawn. Z is not
            // touched, so the height still follows the path. Example: a profile minimum of (-200,
            // -20) and a solid minimum of (0, 0) give a move of (-200, -20).
            foreach (var item in SEC)
            {
                Solid3d sol = acad_lib.Sweep(araph, item);
                Extents3d ext_sec = item.GeometricExtents;
                Extents3d ext_res = sol.GeometricExtents;
                double dx = ext_sec.MinPoint.X - ext_res.MinPoint.X;
                double dy = ext_sec.MinPoint.Y - ext_res.MinPoint.Y;
                sol.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
                res.Add(sol as Entity);
            }
            string fusBlockName = "IXVADEX_Samolet";
            // All ten solids go into one block named IXVADEX_Samolet, with insertion point at the
            // origin and scale 1. The returned reference is added to the drawing.
            BlockReference UST = acad_lib.CREATE_BLOCK_ELEMENTS(res.ToArray(), fusBlockName, Point3d.Origin, 1);
            acad_lib.Add_Ent(UST);


            Polyline secMainPoly = acad_lib.createfromArr(Z);
            Polyline secMainPolyHole = acad_lib.createfromArr(AS);

            // The band is AS's solid minus Z's. The difference is kept in secMainHole and added,
            // while secMain serves only as the cutter. Unlike the loop solids, these two are not
            // realigned by their extents.
            Solid3d secMain = acad_lib.Sweep(araph, secMainPoly);
            Solid3d secMainHole = acad_lib.Sweep(araph, secMainPolyHole);
            secMainHole.BooleanOperation(BooleanOperationType.BoolSubtract, secMain);
            acad_lib.Add_Ent(secMainHole);


            Polyline[] holeSec = new Polyline[] {
                acad_lib.createfromArr(BT),
                acad_lib.createfromArr(BY),
                acad_lib.createfromArr(CI),
            };
            List<Entity> holes = new List<Entity>();
            // This uses the same realign step as the first loop, so the three solids sit over
            // their profiles before being grouped into IXVADEX_MAN.
            foreach (var item in holeSec)
            {
                Solid3d sol = acad_lib.Sweep(araph, item);
                Extents3d ext_sec = item.GeometricExtents;
                Extents3d ext_res = sol.GeometricExtents;
                double dx = ext_sec.MinPoint.X - ext_res.MinPoint.X;
                double dy = ext_sec.MinPoint.Y - ext_res.MinPoint.Y;
                sol.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
                holes.Add(sol as Entity);
            }
            string manBlockName = "IXVADEX_MAN";
            // man itself is not passed to Add_Ent here. It is the template that every clone below
            // copies.
            BlockReference man = acad_lib.CREATE_BLOCK_ELEMENTS(holes.ToArray(), manBlockName, Point3d.Origin, 1);


            // Angles are in radians. baseAng = 2π is a full turn, giving the same orientation as
            // 0. secAngStep = π/10 (18°) and loc_ang = π/15 (12°).
            double baseAng = Math.PI * 2;
            double secAng = Math.PI;
            double secAngStep = secAng / 10;
            double ang180 = Math.PI;
            double loc_ang = Math.PI / 15;

            // There are twelve rotations, six around 0 and six around π: 0°, 18°, 36°, 54°, -36°,
            // -54°, then 180°, 198°, 234°, 162°, 144° and 126°.
            double[] angles = new double[12] {
                baseAng, baseAng+secAngStep,baseAng+secAngStep*2,baseAng + secAngStep * 3,baseAng - secAngStep * 2, baseAng - secAngStep * 3,
                ang180,ang180+secAngStep,ang180 + secAngStep * 3, ang180-secAngStep, ang180-secAngStep*2, ang180-secAngStep*3,
            };


            // Each clone keeps the template's insertion point at the origin and only sets
            // Rotation, so these copies turn in place about the origin.
            foreach (var c in angles)
            {
                BlockReference manClone = man.Clone() as BlockReference;
                manClone.Rotation = c;
                acad_lib.Add_Ent(manClone);
            }

            double dist = 70;
            // There are nineteen angles in 12° steps, not a full set. Around 0 the offsets are 0,
            // -12°, -24°, -36°, -60°, +24°, +36°, +48° and +60°. Around 180° the offsets are +12°
            // to +60°, then 0, -12°, -24°, -48° and -60°.
            double[] angles2 = new double[] {
                baseAng,baseAng-loc_ang,baseAng-loc_ang*2, baseAng-loc_ang*3,baseAng-loc_ang *5,baseAng+loc_ang*2, baseAng+loc_ang*3,baseAng+loc_ang*4, baseAng+loc_ang*5,
                ang180+loc_ang, ang180+loc_ang*2,ang180+loc_ang*3, ang180+loc_ang*4, ang180+loc_ang*5,
                ang180,ang180-loc_ang,ang180-loc_ang*2, ang180-loc_ang*4,ang180-loc_ang*5

            };

            foreach (var c in angles2)
            {
                BlockReference manClone = man.Clone() as BlockReference;
                // The displacement comes first and the rotation about the origin second, so each
                // clone lands on a circle of radius 70. For c = π/2, the offset (0, 70) becomes
                // (-70, 0) and the clone is also turned 90°. Swapping the two transforms would
                // rotate in place and then shift every clone by the same (0, 70).
                manClone.TransformBy(Matrix3d.Displacement(new Vector3d(0, dist, 0)));
                manClone.TransformBy(Matrix3d.Rotation(c, Vector3d.ZAxis, Point3d.Origin));
                acad_lib.Add_Ent(manClone);

            }
            // These are the four profiles of the second template block, IXVADEX_MAN_2. They go
            // through the same sweep-and-realign loop.
            Polyline[] holeSec2 = new Polyline[] {
                acad_lib.createfromArr(DB),
                acad_lib.createfromArr(DC),
                acad_lib.createfromArr(DO),
                acad_lib.createfromArr(DY),
            };
            List<Entity> holes2 = new List<Entity>();
            foreach (var item in holeSec2)
            {
                Solid3d sol = acad_lib.Sweep(araph, item);
                Extents3d ext_sec = item.GeometricExtents;
                Extents3d ext_res = sol.GeometricExtents;
                double dx = ext_sec.MinPoint.X - ext_res.MinPoint.X;
                double dy = ext_sec.MinPoint.Y - ext_res.MinPoint.Y;
                sol.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));
                holes2.Add(sol as Entity);
            }
            string manBlockName2 = "IXVADEX_MAN_2";
            BlockReference man2 = acad_lib.CREATE_BLOCK_ELEMENTS(holes2.ToArray(), manBlockName2, Point3d.Origin, 1);

            // Two in-place rotations of man2: 0 (written as 2π) and π + 54°, which is 234°.
            double[] angles3 = new double[2] {baseAng,ang180+secAngStep * 3 };

            foreach (var c in angles3)
            {
                BlockReference man2Clone = man2.Clone() as BlockReference;
                man2Clone.Rotation = c;
                acad_lib.Add_Ent(man2Clone);
            }
            // These three clones are placed like the radius-70 ring but 75 out, at 384° (which
            // equals 24°), 324° and 156°.
            double[] angles4 = new double[3] { baseAng+loc_ang*2,baseAng-loc_ang*3, ang180-loc_ang*2 };
            foreach (var c in angles4)
            {
                BlockReference man2Clone = man2.Clone() as BlockReference;
                man2Clone.TransformBy(Matrix3d.Displacement(new Vector3d(0, dist + 5, 0)));
                man2Clone.TransformBy(Matrix3d.Rotation(c, Vector3d.ZAxis, Point3d.Origin));
                acad_lib.Add_Ent(man2Clone);
            }
        }
    }
}
