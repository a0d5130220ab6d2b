/*
 * Builds AutoCAD geometry in memory: a block definition and reference from entities, ring, swept
 * and lofted solids, closed polylines from arrays or point lists, and a mirrored point list. Apart
 * from the block definition written by acadnet_Blocks_AddByName_ and the entities Centr_mass adds,
 * returned objects are left for the caller to place in a database. CREATE_BLOCK_ELEMENTS chains
 * that definition step with acadnet_Create_BlockReference, which only builds the reference.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using milevo;

namespace psm_cfunc
{
    public static partial class acad_lib
    {
        /// <summary>
        /// Any exception yields null; when the name already exists, the stored definition is reused
        /// and ents are not copied. The reference gets rotation 0 and is not appended to any space.
        /// </summary>
        public static BlockReference CREATE_BLOCK_ELEMENTS(Entity[] ents, string BlkName, Point3d pos, double scale)
        {
            try
            {
                ObjectId LineFarm_Dk_id;
                LineFarm_Dk_id = new ObjectId();
                acadnet_Blocks_AddByName_(BlkName, ref LineFarm_Dk_id, false, ents);
                return acadnet_Create_BlockReference(LineFarm_Dk_id, pos, 0, scale);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Scale is applied only when it is positive and not 1, so 0 or a negative value keeps the
        /// default unit scale; sc = 2 gives 2, 2, 2.
        /// </summary>
        public static BlockReference acadnet_Create_BlockReference(ObjectId id, Point3d pos, double rot, double sc)
        {
            try
            {
                BlockReference br = new BlockReference(pos, id);
                if (sc != 0 && sc != 1 && sc > 0) br.ScaleFactors = new Scale3d(sc, sc, sc);
                br.Rotation = rot;
                return br;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// With filter set, id becomes the first block whose name contains bName and ents are not
        /// used. Otherwise a missing name gets a new record holding clones of ents, and an existing
        /// one returns its id unchanged. A null or blank name returns false with id untouched, and
        /// the transaction still commits.
        /// </summary>
        public static bool acadnet_Blocks_AddByName_(string bName, ref ObjectId id, bool filter, Entity[] ents)
        {
            bool bloks_add_by_name_ = false;
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return false;
            Database db = doc.Database;
            using (doc.LockDocument())
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    // The record is built before the name checks but only joins the table in the
                    // branch where the name is absent.
                    BlockTableRecord bt_name = new BlockTableRecord();
                    bt_name.Name = bName;
                    BlockTable bt = tr.GetObject(db.BlockTableId, OpenMode.ForWrite) as BlockTable;
                    if (bName != null)
                    {
                        if (bName.Trim() != "")
                        {
                            try
                            {
                                if (filter)
                                {
                                    foreach (ObjectId pp in bt)
                                    {
                                        DBObject obj5 = (DBObject)tr.GetObject(pp, OpenMode.ForRead);
                                        if (obj5 != null)
                                            if ((obj5 as BlockTableRecord).Name.IndexOf(bName) != -1)
                                            {
                                                id = pp; bloks_add_by_name_ = true; break;
                                            }
                                    }
                                }
                                else
                                {
                                    if (!bt.Has(bName))
                                    {
                                        id = bt.Add(bt_name);
                                        tr.AddNewlyCreatedDBObject(bt_name, true);
                                        BlockTable bt1 = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForWrite);
                                        BlockTableRecord btr1 = (BlockTableRecord)tr.GetObject(id, OpenMode.ForWrite, false);
                                        foreach (Entity ent in ents)
                                        {
                                            // Clones are appended, so the caller's entities stay
                                            // outside the database.
                                            Entity ent2 = ent.Clone() as Entity;
                                            btr1.AppendEntity(ent2);
                                            tr.AddNewlyCreatedDBObject(ent2, true);
                                        }
                                        bloks_add_by_name_ = true;
                                    }
                                    else
                                    {
                                        id = bt[bName]; bloks_add_by_name_ = true;
                                    }
                                }
                            }
                            catch
                            {
                                // The commit below still keeps anything added before the
                                // exception.
                                bloks_add_by_name_ = false;
                            }
                        }
                    }
                    tr.Commit();
                }
            }
            return bloks_add_by_name_;
        }

        /// <summary>
        /// The clone is rotated by ang radians about the Z axis through the world origin, not the
        /// solid's own centre, then united into self, so self is changed and returned.
        /// </summary>
        public static Solid3d SelfCopyAsRotate(Solid3d self, double ang)
        {
            var opt = BooleanOperationType.BoolUnite;
            var copy = self.Clone() as Solid3d;
            copy.TransformBy(Matrix3d.Rotation(ang, Vector3d.ZAxis, new Point3d(0, 0, 0)));
            self.BooleanOperation(opt, copy);
            return self;
        }
        /// <summary>
        /// Builds a ring about the Z axis from z=-h/2 up to h/2, between radii r1 and r2 in either
        /// order. If r2 is zero or less, a solid cylinder is built instead. When a1 differs from
        /// a2, the ring is cut back to the sector between those angles in radians.
        /// </summary>
        public static Solid3d CreateRing(double r1, double r2, double h,
         double a1 = 0, double a2 = 0, double offZ = 0)
        {
            if (r1 == 0) return null;
            var so = new Solid3d();
            var outR = Math.Max(r1, r2);
            var inR = Math.Min(r1, r2);
            so.CreateFrustum(h, outR, outR, outR);
            // The angle cut happens only in this branch, so a solid cylinder ignores a1 and a2.
            if (r2 > 0)
            {
                var so2 = new Solid3d();
                so2.CreateFrustum(h, inR, inR, inR);
                so.BooleanOperation(BooleanOperationType.BoolSubtract, so2);
                if (a1 != a2)
                {
                    var angs = new double[] { a1, a2 };
                    var dirs = new double[] { 1.0, -1 };
                    // Each plane contains the Z axis and the radial direction at its angle;
                    // flipping the sign flips the first in-plane axis and so the plane's normal.
                    // With a1 = 0 and a2 = π/2 the cuts are the XZ plane with normal +Y and the YZ
                    // plane with normal +X.
                    for (int i = 0; i < angs.Length; i++)
                    {
                        var x = outR * Math.Cos(angs[i]);
                        var y = outR * Math.Sin(angs[i]);
                        Vector3d normal = new Vector3d(-dirs[i] * x, -dirs[i] * y, 0);
                        Point3d point = new Point3d(dirs[i] * x, dirs[i] * y, 0);
                        Plane plane = new Plane(point, normal, Vector3d.ZAxis);
                        so.Slice(plane);
                    }
                }
            }
            // The ring is built centred on z=0 and only moved up afterwards, so offZ does not
            // change its shape.
            if (offZ != 0)
                so.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, offZ)));
            return so;
        }
        /// <summary>
        /// Values are read in triples of x, y and bulge; leftovers that do not fill a triple are
        /// ignored, so 7 values give 2 vertices.
        /// </summary>
        public static Polyline createfromArr(double[] arr)
        {
            var lnn = new Polyline();
            for (int i = 0; i < arr.Length / 3; i++)
            {
                var x = arr[i * 3];
                var y = arr[i * 3 + 1];
                var z = arr[i * 3 + 2];
                lnn.AddVertexAt(i, new Point2d(x, y), z, 0, 0);

            }
            var length = lnn.GeometricExtents;
            lnn.Closed = true;
            return lnn;
        }


        public static Solid3d Sweep(Entity Axis, Entity prof)
        {
            var su = new Solid3d();
            var sop = new SweepOptionsBuilder { Align = SweepOptionsAlignOption.AlignSweepEntityToPath };
            su.CreateSweptSolid(prof, Axis, sop.ToSweepOptions());
            return su;
        }
        /// <summary>
        /// The path runs from the origin to (0, 0, h) and is never added to the drawing.
        /// </summary>
        public static Solid3d Sweep(double h, Entity prof)
        {
            var su = new Solid3d();
            var sop = new SweepOptionsBuilder { Align = SweepOptionsAlignOption.AlignSweepEntityToPath };
            var lnn = new Line(Point3d.Origin, new Point3d(0, 0, h));
            su.CreateSweptSolid(prof, lnn, sop.ToSweepOptions());
            return su;
        }
        /// <summary>
        /// Профили не должны быть в одной плоскоти !!!
        /// </summary>
        public static Solid3d Loft3d(Entity Prof1, Entity Prof2)
        {
            var profZ = new Solid3d();

            var lOpt = new LoftOptionsBuilder { Ruled = true };

            Entity[] ents = { Prof1, Prof2 };
            // A ruled loft between the two sections, with no guides and no path.
            profZ.CreateLoftedSolid(ents, new Entity[] { }, null, lOpt.ToLoftOptions());
            return profZ;
        }

        /// <summary>
        /// Returns the input followed by copies with X negated, in reverse order; an end point
        /// whose mirror equals it (X = 0) is not repeated. For (0,5), (3,2), (0,0) the result is
        /// (0,5), (3,2), (0,0), (-3,2).
        /// </summary>
        public static List<Point2d> add_Simetric_Pnts_ByY(List<Point2d> vertex)
        {
            List<Point2d> pls = new List<Point2d>();
            pls.AddRange(vertex);
            for (int i = vertex.Count - 1; i >= 0; i--)
            {
                var p2 = new Point2d(-vertex[i].X, vertex[i].Y);
                if ((i == vertex.Count - 1 || i == 0) && vertex[i].Equals(p2)) continue;

                pls.Add(p2);
            }
            return pls;
        }

        public static Polyline CreatePoly(
       List<Point2d> vertex,
       double lev = 0, bool closed = true)
        {
            Polyline pl_ = new Polyline();
            // Each vertex is inserted at index 0, so A, B, C become C, B, A in the polyline.
            foreach (var v in vertex)
                pl_.AddVertexAt(0, v, 0, 0, 0);
            pl_.Closed = closed;
            return pl_;
        }

        /// <summary>
        /// Walks the vertices, moving a running point toward each next vertex by 1/q of the way
        /// with q = 2, 3, 4 and so on. Each step adds the segment line and a circle of radius 25 at
        /// its start to the drawing. A last vertex that repeats the first is not counted again.
        /// </summary>
        public static Point3d Centr_mass(Polyline pl)
        {
            var cnt = pl.NumberOfVertices - (pl.GetPoint3dAt(0).IsEqualTo(pl.GetPoint3dAt(pl.NumberOfVertices - 1)) ? 1 : 0);
            double q = 2;
            var first = pl.GetPoint3dAt(0);
            // Moving 1/q of the way with q counting up keeps the running point at the mean of the
            // vertices so far; for A, B, C it is (A+B)/2, then (A+B)/2 + (C−(A+B)/2)/3 =
            // (A+B+C)/3.
            for (int i = 0; i < cnt - 1; i++)
            {
                var secnd = pl.GetPoint3dAt((i + 1));
                var cron1 = new Line(first, secnd);
                first = cron1.GetPointAtDist(cron1.Length / q);

                var entCln = (cron1.Clone() as Entity);
                // The circle marks the running point before this step's move.
                var la1 = (entCln as Line).StartPoint;
                acad_Func.add_Ent(entCln);
                var cr2 = new Circle(la1, Vector3d.ZAxis, 25);
                cr2.ColorIndex = pl.ColorIndex;
                acad_Func.add_Ent(cr2);
                q++;
            }
            return first;

        }

    }
}
