using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.Sec_Clsses;
using obmevel.psm_knl.psm_uni_Sec;
using milevo;
using psm_cfunc;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;
using psm_User = obmevel.psm_knl.psm_User;

namespace psm_ac.psm_Cmd
{
    /// <summary>
    /// Command helpers the kernel calls (psm_acad_Global.ObjAcCmd).
    /// </summary>
    public class psm_commads
    {
        /// <summary>
        /// Key of the solution's section library in the plan-data dictionary of the drawing.
        /// </summary>
        const string XREC_SECS_SOLUTION = "PSM_SECS";

        /// <summary>
        /// Keeps the section library of the solution in the drawing (Libs.SaveLocalDWG).
        /// </summary>
        public void COMM_XREC_SAVE_SECS_SOLUTION(Libs lib)
        {
            Database db = acad_doc.Db();
            if (db == null || lib == null) return;
            using (acad_doc.Lock(db))
            {
                dwg_loader.acadnet_add_dict(psm_constants.XDIC_MAIN_DATA, db);
                dwg_loader.acadnet_Xrecord_Set_String(psm_constants.XDIC_MAIN_DATA, XREC_SECS_SOLUTION, lib._ToxmlString(), db);
            }
        }

        /// <summary>
        /// The section library kept in the drawing (all false) or the whole library (all true).
        /// </summary>
        static Libs SecLib(bool all)
        {
            if (all) return psm_function_system.sys_Lib_Load();
            Database db = acad_doc.Db();
            if (db == null) return null;
            string xml = dwg_loader.acadnet_xrecord_Get_String(psm_constants.XDIC_MAIN_DATA, XREC_SECS_SOLUTION, ref db);
            return xml == null ? null : Libs.FromXmlString(xml);
        }

        /// <summary>
        /// Counts one use of the action code in the user's statistics (psm_stat.xml).
        /// </summary>
        public void COMM_STATISTIC_ADD(int code)
        {
            try
            {
                if (psm_Vars.uStat == null) psm_Vars.uStat = psm_function_system.sys_Load_Statistic();
                psm_Vars.uStat.SetEveDay();
                psm_Vars.uStat.GetLastDay().AddEve(code);
                psm_Vars.uStat.Save();
            }
            catch { }
        }

        /// <summary>
        /// Puts the heights hbeg / hEnd (those not equal to the error value) on the survey mark of
        /// spik at the place of p, or adds p there as a new mark with them; withDraw also puts the
        /// mark into the drawing (a new one drawn, an existing one's extended data rewritten).
        /// </summary>
        public void COMM_PIKET_ADD_MODEL(arrPikets spik, piket p, double hbeg, double hEnd, bool asRed, int MasterH, bool withDraw)
        {
            double bad = psm_function_system.HErrVAl();
            piket pk = null;
            for (int i = 0; i < spik.Count; i++)
                if (spik[i].PntEqual2D(p, 3)) { pk = spik[i]; break; }
            bool isNew = pk == null;
            if (isNew) pk = new piket(p.x, p.y);
            if (hbeg != bad) pk.H1 = new descrH(hbeg, "не определен");
            if (hEnd != bad) pk.H2 = new descrH(hEnd, "не определен");
            pk.MasterH = (short)MasterH;
            if (withDraw)
            {
                if (isNew) acad_doc.AddPiketMark(pk, asRed);
                else
                {
                    Database db = acad_doc.Db();
                    if (db != null)
                        using (acad_doc.Lock(db))
                        using (Transaction tr = db.TransactionManager.StartTransaction())
                        {
                            Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(pk.ID, db), OpenMode.ForWrite);
                            acad_doc.Piket_SetXdata(ent, pk, asRed, db);
                            tr.Commit();
                        }
                }
            }
            if (isNew) spik.Add(pk);
        }

        /// <summary>
        /// Colours a 3D face by its height band: one colour per whole metre of its mean height.
        /// </summary>
        public void Explode3dFaceByLevel(object get3dFace)
        {
            Face f = get3dFace as Face;
            if (f == null) return;
            double z = (f.GetVertexAt(0).Z + f.GetVertexAt(1).Z + f.GetVertexAt(2).Z) / 3;
            int band = (int)Math.Floor(z) % 254;
            if (band < 0) band += 254;
            acad_Func.SetColor_EntById(f.ObjectId, band + 1);
        }

        /// <summary>
        /// Draws the contour lines (horizontals) of a 3D face at each whole metre, on layer
        /// _PSM_GORIZONTALI.
        /// </summary>
        public void Explode3dFaceByLevel_Gorizonali(object get3dFace)
        {
            Face f = get3dFace as Face;
            if (f == null) return;
            Point3d[] v = { f.GetVertexAt(0), f.GetVertexAt(1), f.GetVertexAt(2) };
            double zmin = Math.Min(v[0].Z, Math.Min(v[1].Z, v[2].Z));
            double zmax = Math.Max(v[0].Z, Math.Max(v[1].Z, v[2].Z));
            const string layer = "_PSM_GORIZONTALI";
            acad_Func.acadnet_Add_laeyer(layer);
            for (double lev = Math.Ceiling(zmin); lev <= zmax; lev += 1)
            {
                List<Point3d> cut = new List<Point3d>();
                for (int i = 0; i < 3; i++)
                {
                    Point3d a = v[i], b = v[(i + 1) % 3];
                    if (a.Z == b.Z || (lev - a.Z) * (lev - b.Z) > 0) continue;
                    double t = (lev - a.Z) / (b.Z - a.Z);
                    cut.Add(new Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), lev));
                }
                if (cut.Count < 2 || cut[0].IsEqualTo(cut[1])) continue;
                Line ln = new Line(cut[0], cut[1]);
                ln.Layer = layer;
                acad_Func.add_Ent(ln);
            }
        }

        public bool COMM_ACAD_PRIMITIVE_ISEXIST(string h)
        {
            Entity ent = acad_doc.ByHandle(h, acad_doc.Db());
            return ent != null && !ent.IsErased;
        }

        public bool psm_isRemote(Trassa trs, bool flag)
        {
            return dwg_loader.psm_isRemote(trs, flag);
        }

        /// <summary>
        /// Names of the sections of the solution (all false) or of the whole library (all true).
        /// </summary>
        public List<string> COMM_GET_SEC_LIST(bool all)
        {
            List<string> s = new List<string>();
            Libs lib = SecLib(all);
            if (lib != null && lib.Secs != null)
                foreach (psm_Universal_Sec sec in lib.Secs.ToList()) s.Add(sec.Name);
            return s;
        }

        /// <summary>
        /// Adds the names of the route groups (Trassa.NameGroupe) of the project, each once.
        /// </summary>
        public void COMM_LOAD_GR_PROFILES(List<string> s)
        {
            if (psm_Vars.PrTrasses == null) return;
            foreach (Trassa t in psm_Vars.PrTrasses)
                if (!string.IsNullOrEmpty(t.NameGroupe) && !s.Contains(t.NameGroupe)) s.Add(t.NameGroupe);
        }

        /// <summary>
        /// Gives the pipe the section of that name, from the solution's sections (all false) or
        /// the whole library (all true), and saves the route's pipes to the drawing.
        /// </summary>
        public void COMM_SET_SEC_TRUBA(Communic cmm, string name, bool all)
        {
            Libs lib = SecLib(all);
            if (cmm == null || lib == null || lib.Secs == null) return;
            psm_Universal_Sec sec = lib.Secs.FindByName(name);
            if (sec == null) return;
            cmm.prSecSt = sec;
            cmm.prSecEn = sec;
            if (cmm.MyTrassa != null) new acad_function_net().acadnet_Project_XRec_Save(cmm.MyTrassa, false, false);
        }

        public double COMM_GET_ANGEL(piket p1, piket p2)
        {
            return psm_User.functions.PSM_COMM_GET_ANGEL(p1, p2);
        }

        /// <summary>
        /// Adds to the route's crossings those with the pipes of the other project routes (mode 2)
        /// or of the published ones (mode 3), found through the plan index as
        /// SelectAnyCommForLine gives them, placed in the profile as Trassa.COMM_CALC_EXIST_PERES
        /// places those with existing networks.
        /// </summary>
        public void COMM_CALC_PR_PERES_PUBLIC(int mode, Trassa trs)
        {
            arrPikets arrP = trs.GetSegments();
            if (arrP == null) return;
            for (int i = 0; i < arrP.Count; i++)
            {
                piket Seg1 = arrP[i];
                Communics Cms = psm_User.functions.SelectAnyCommForLine(Seg1, mode, trs.AXE.ID);
                if (Cms == null) continue;
                for (int c2 = 0; c2 < Cms.Count; c2++)
                {
                    Communic Comm2 = Cms[c2];
                    piket ps = Comm2 == null ? null : Comm2.AXE.PlanSegment;
                    if (ps == null || ps.@base == null) continue;
                    piket Intr1 = psm_User.functions.MakeLine(
                        new piket(ps.x, ps.y, new descrH(Comm2.AXE.H1.H, Comm2.AXE.H1.type)),
                        new piket(ps.@base.x, ps.@base.y, new descrH(Comm2.AXE.@base.H1.H, Comm2.AXE.@base.H1.type)));
                    if (Intr1 == null) continue;
                    piket[] PInt1 = new piket[2];
                    if (Intr1.CrossLine(Seg1, Seg1.@base, ref PInt1) != 0) continue;
                    foreach (piket pnt in PInt1)
                    {
                        if (pnt == null) continue;
                        piket pProfil = trs.AXE.PlanToProfil(trs.ms, 0, null, pnt);
                        if (pProfil == null) continue;
                        piket posX = pProfil.Copy(true);
                        piket zem = trs.Profil_GetPiketByX(posX.x, false);
                        if (zem == null) continue;
                        piket master = new piket(Seg1.x, Seg1.y, null, null, Seg1.@base);
                        if (Comm2.isKabel || Comm2.isTelph)
                            psm_User.functions.peres_add_Ascopy_toProfil_forKabel(zem, Comm2, posX, null, master, Intr1, pnt, trs, -1);
                        else
                            psm_User.functions.peres_add_Ascopy_toProfil_forTruba(zem, Comm2, posX, new piket(0, 0, Intr1.pGeth(pnt).H1), -1, trs, master, Intr1, pnt, null, true);
                    }
                }
            }
        }

        /// <summary>
        /// First crossing of the line with the arc of the plan segment arcSeg (its curve in
        /// ArcData); null when they do not meet.
        /// </summary>
        public piket Arc_Intersect(piket line, piket arcSeg)
        {
            Curve arc = arcSeg.ArcData as Curve;
            if (arc == null || line == null || line.@base == null) return null;
            Line ln = new Line(new Point3d(line.x, line.y, 0), new Point3d(line.@base.x, line.@base.y, 0));
            Point3dCollection pts = new Point3dCollection();
            ln.IntersectWith(arc, Intersect.OnBothOperands, pts, IntPtr.Zero, IntPtr.Zero);
            if (pts.Count == 0) return null;
            return new piket(pts[0].X, pts[0].Y);
        }
    }
}
