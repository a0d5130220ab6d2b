using System;
using System.Collections.Generic;
using System.IO;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    /// <summary>
    /// Surfaces published in this session.
    /// </summary>
    public static class source_data
    {
        public static List<psm_surface_model> ExistTrg;
    }

    public static class psm_Loader
    {
        /// <summary>
        /// GUID of the active plan as the CAD function library gives it (the kernel takes it the
        /// same way for the publication folder); "" when it cannot be had.
        /// </summary>
        public static string GET_GUID_FILE_PLAN()
        {
            try
            {
                object g = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(psm_acad_Global.ObjAcfNet, null, "GET_GUID_FILE_PLAN", new object[0], null, null, null);
                return g == null ? "" : g.ToString();
            }
            catch { return ""; }
        }
    }

    /// <summary>
    /// Ground surface saved to and loaded from a surface file (.tsur existing, .rsur planned): a
    /// header (name, plan GUID or author, planned flag, time), the points and the triangles,
    /// written with the kernel's point records (psm_IO.WritePnt / LoadPnt) in the layout of
    /// arrPikets.SaveAsPiket and SaveAsTrg.
    /// </summary>
    public class psm_surface_model
    {
        const string SIGN = "PSM_SURFACE";
        public string Name = "";
        public string Author = "";
        public bool IsProject;
        public DateTime Created;
        public arrPikets Pikets = new arrPikets();

        public psm_surface_model()
        {
        }
        /// <summary>
        /// A named model is listed in source_data.ExistTrg when that list exists.
        /// </summary>
        public psm_surface_model(string name, string author)
        {
            Name = name;
            Author = author;
            if (source_data.ExistTrg != null) source_data.ExistTrg.Add(this);
        }

        public void save(string fileName, arrPikets trgs, arrPikets pikets, bool isProject)
        {
            IsProject = isProject;
            Created = DateTime.Now;
            using (BinaryWriter bw = new BinaryWriter(File.Open(fileName, FileMode.Create)))
            {
                bw.Write(SIGN);
                bw.Write(Name ?? "");
                bw.Write(Author ?? "");
                bw.Write(IsProject);
                bw.Write(Created.Ticks);
                List<piket> pks = pikets == null ? new List<piket>() : pikets.FindAll(x => x != null);
                bw.Write(pks.Count);
                foreach (piket p in pks)
                    psm_IO.WritePnt(bw, p, true, p.ID ?? "", false);
                List<piket> tr = trgs == null ? new List<piket>() : trgs.FindAll(x => x != null && x.@base != null && x.@base.@base != null);
                bw.Write(tr.Count);
                foreach (piket t in tr)
                {
                    psm_IO.WritePnt(bw, t, false, t.ID_trg ?? "", false);
                    psm_IO.WritePnt(bw, t.@base, false, "-1", true);
                    psm_IO.WritePnt(bw, t.@base.@base, false, "-1", true);
                }
            }
        }

        /// <summary>
        /// Reads the points into Pikets and appends the triangles to trg. Returns false when the
        /// file is missing or is no surface file.
        /// </summary>
        public bool load(string fileName, ref arrPikets trg)
        {
            if (!File.Exists(fileName)) return false;
            using (BinaryReader br = new BinaryReader(File.OpenRead(fileName)))
            {
                try
                {
                    if (br.ReadString() != SIGN) return false;
                    Name = br.ReadString();
                    Author = br.ReadString();
                    IsProject = br.ReadBoolean();
                    Created = new DateTime(br.ReadInt64());
                    Pikets = new arrPikets();
                    int n = br.ReadInt32();
                    for (int i = 0; i < n; i++)
                    {
                        piket p = psm_IO.LoadPnt(br, true, true, 0);
                        if (p == null) return false;
                        Pikets.Add(p);
                    }
                    int m = br.ReadInt32();
                    for (int i = 0; i < m; i++)
                    {
                        piket p1 = psm_IO.LoadPnt(br, false, true, 0);
                        piket p2 = psm_IO.LoadPnt(br, false, false, 0);
                        piket p3 = psm_IO.LoadPnt(br, false, false, 0);
                        if (p1 == null || p2 == null || p3 == null) return false;
                        piket t = p1.CreateTreang(p1, p2, p3);
                        t.ID_trg = p1.ID;
                        trg.Add(t);
                    }
                }
                catch (EndOfStreamException) { return false; }
            }
            return true;
        }
    }
}
