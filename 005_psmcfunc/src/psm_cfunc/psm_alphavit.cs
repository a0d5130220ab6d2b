using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace psm_cfunc
{
    /// <summary>
    /// Raised 3D letters for the covers: each letter is a solid of straight strokes, 60 high, set
    /// on z = 0 and centred with the rest of the word on the origin.
    /// </summary>
    public static class psm_alphavit
    {
        /// <summary>
        /// Strokes of each letter as x1, y1, x2, y2 on a cell 4 wide and 6 high (Д has feet down
        /// to -1).
        /// </summary>
        static Dictionary<char, double[]> strokes = new Dictionary<char, double[]>
        {
            { 'Г', new double[] { 0,0, 0,6,  0,6, 4,6 } },
            { 'Т', new double[] { 0,6, 4,6,  2,0, 2,6 } },
            { 'К', new double[] { 0,0, 0,6,  0,3, 4,6,  0,3, 4,0 } },
            { 'С', new double[] { 4,6, 1,6,  1,6, 0,5,  0,5, 0,1,  0,1, 1,0,  1,0, 4,0 } },
            { 'В', new double[] { 0,0, 0,6,  0,6, 3,6,  3,6, 4,5,  4,5, 4,4,  4,4, 3,3,  0,3, 3,3,
                                  3,3, 4,2,  4,2, 4,1,  4,1, 3,0,  3,0, 0,0 } },
            { 'Д', new double[] { 0,-1, 0,0,  4,-1, 4,0,  0,0, 4,0,  0.5,0, 1.5,6,  3.5,0, 3.5,6,  1.5,6, 3.5,6 } },
        };
        const double size = 60;    // высота буквы
        const double width = 10;   // толщина штриха
        /// <summary>
        /// One solid per letter of s, h high; letters without strokes leave a gap.
        /// </summary>
        public static Entity[] Text3d(string s, double h)
        {
            double u = size / 6;
            double step = 5 * u;
            double x0 = -(s.Length * step - u) / 2;
            List<Entity> letters = new List<Entity>();
            for (int i = 0; i < s.Length; i++)
            {
                double[] st;
                if (!strokes.TryGetValue(char.ToUpper(s[i]), out st)) continue;
                Solid3d letter = null;
                for (int j = 0; j + 3 < st.Length; j += 4)
                {
                    double xa = x0 + i * step + st[j] * u, ya = (st[j + 1] - 3) * u;
                    double xb = x0 + i * step + st[j + 2] * u, yb = (st[j + 3] - 3) * u;
                    double len = Math.Sqrt((xb - xa) * (xb - xa) + (yb - ya) * (yb - ya));
                    Solid3d bar = new Solid3d();
                    bar.CreateBox(len + width, width, h);
                    bar.TransformBy(Matrix3d.Rotation(Math.Atan2(yb - ya, xb - xa), Vector3d.ZAxis, Point3d.Origin));
                    bar.TransformBy(Matrix3d.Displacement(new Vector3d((xa + xb) / 2, (ya + yb) / 2, h / 2)));
                    if (letter == null) letter = bar;
                    else letter.BooleanOperation(BooleanOperationType.BoolUnite, bar);
                }
                letters.Add(letter);
            }
            return letters.ToArray();
        }
        /// <summary>
        /// The letters as one block named name (an existing block of that name is reused).
        /// </summary>
        public static BlockReference ToBlkRef(Entity[] ents, string name)
        {
            return acad_lib.CREATE_BLOCK_ELEMENTS(ents, name, Point3d.Origin, 1);
        }
    }
}
