// Stand-in for the Civil 3D API (how Civil objects are kept in the CAD stand-in's drawing text format), written from the callers in 006 renrolia — plain in-memory behaviour for running the plug-ins; not the real library.
//
// Records (besides layer=, color= ... that every entity has; handles in hex, points x,y[,z], lists split by ';'):
//   AECC_PIPE           name= network= from=x,y,z to=x,y,z d=<inner diameter> [views=<profile view handles>]
//   AECC_STRUCTURE      name= network= pos=x,y,z d=<diameter> pipes=<connected pipe handles> [views=...]
//   AECC_ALIGNMENT      name= pts=x,y;x,y;... [sta=<start station>]
//   AECC_PROFILE        name= alignment=<handle>
//   AECC_PROFILE_VIEW   name= alignment=<handle> pos=x,y sta=<from>,<to> elev=<min>,<max> [vscale=<vertical scale>]
//                       (sta defaults to the alignment's stations)
//   AECC_TIN_SURFACE    name= pts=x,y,z;... [tris=i,j,k;...]   (without tris the points are triangulated)
//   AECC_COGO_POINT     num= pos=x,y,z
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using CadStandIn;

namespace CivilStandIn
{
    internal static class Records
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static Records()
        {
            RXClass.Names[typeof(Pipe)] = "AECC_PIPE";
            RXClass.Names[typeof(Structure)] = "AECC_STRUCTURE";
            RXClass.Names[typeof(Alignment)] = "AECC_ALIGNMENT";
            RXClass.Names[typeof(Profile)] = "AECC_PROFILE";
            RXClass.Names[typeof(ProfileView)] = "AECC_PROFILE_VIEW";
            RXClass.Names[typeof(ProfileViewPart)] = "AECC_PROFILE_VIEW_PART";
            RXClass.Names[typeof(TinSurface)] = "AECC_TIN_SURFACE";
            RXClass.Names[typeof(CogoPoint)] = "AECC_COGO_POINT";
            DwgText.Readers["AECC_PIPE"] = r => Part(new Pipe { start = DwgText.ToP3(r["from"]), end = DwgText.ToP3(r["to"]), innerDiameter = D(r["d"] ?? "0") }, r);
            DwgText.Readers["AECC_STRUCTURE"] = r => Part(new Structure { position = DwgText.ToP3(r["pos"]), diameter = D(r["d"] ?? "0"), pipes = Handles(r["pipes"]) }, r);
            DwgText.Readers["AECC_ALIGNMENT"] = r => new Alignment
            {
                name = r["name"] ?? "", startStation = D(r["sta"] ?? "0"),
                pts = List(r["pts"]).Select(s => { var p = DwgText.ToP3(s); return new Point2d(p.X, p.Y); }).ToList()
            };
            DwgText.Readers["AECC_PROFILE"] = r => new Profile { name = r["name"] ?? "", alignment = Handles(r["alignment"]).FirstOrDefault() };
            DwgText.Readers["AECC_PROFILE_VIEW"] = r =>
            {
                var v = new ProfileView { name = r["name"] ?? "", alignment = Handles(r["alignment"]).FirstOrDefault(), location = DwgText.ToP3(r["pos"] ?? "0,0") };
                var st = Ns(r["sta"]); var el = Ns(r["elev"]);
                if (st.Length == 2) { v.staStart = st[0]; v.staEnd = st[1]; }
                if (el.Length == 2) { v.elevMin = el[0]; v.elevMax = el[1]; }
                if (r.Has("vscale")) v.vscale = D(r["vscale"]);
                return v;
            };
            DwgText.Readers["AECC_TIN_SURFACE"] = r =>
            {
                var s = new TinSurface { name = r["name"] ?? "", pts = List(r["pts"]).Select(DwgText.ToP3).ToList() };
                if (r.Has("tris")) s.tris = List(r["tris"]).Select(t => t.Split(',').Select(i => int.Parse(i, Inv)).ToArray()).ToList();
                else s.Triangulate();
                return s;
            };
            DwgText.Readers["AECC_COGO_POINT"] = r => new CogoPoint { number = uint.Parse(r["num"] ?? "0", Inv), location = DwgText.ToP3(r["pos"]) };
        }
        /// <summary>Makes sure the record words and DXF names are known (called when a Civil type is first used).</summary>
        internal static void Touch() { }

        static Entity Part(Part p, DwgText.Rec r)
        {
            p.name = r["name"] ?? "";
            p.networkName = r["network"] ?? "";
            p.views = Handles(r["views"]);
            return p;
        }

        static double D(string s) { return double.Parse(s, NumberStyles.Float, Inv); }
        static double[] Ns(string s) { return s == null ? new double[0] : s.Split(',').Select(D).ToArray(); }
        static IEnumerable<string> List(string s) { return string.IsNullOrEmpty(s) ? new string[0] : s.Split(';'); }
        static List<long> Handles(string s) { return List(s).Select(h => long.Parse(h, NumberStyles.HexNumber, Inv)).ToList(); }

        static string N(double d) { return Fmt.N(d); }
        static string P3(Point3d p) { return N(p.X) + "," + N(p.Y) + "," + N(p.Z); }
        static string H(IEnumerable<long> hs) { return string.Join(";", hs.Select(h => h.ToString("X"))); }

        /// <summary>The fields of a Civil object's record line.</summary>
        internal static void Write(Feature f, StringBuilder s)
        {
            s.Append(" name=").Append(DwgText.Q(f.Name));
            var part = f as Part;
            if (part != null)
            {
                s.Append(" network=").Append(DwgText.Q(part.networkName));
                var pipe = f as Pipe;
                var st = f as Structure;
                if (pipe != null) s.Append(" from=").Append(P3(pipe.start)).Append(" to=").Append(P3(pipe.end)).Append(" d=").Append(N(pipe.innerDiameter));
                if (st != null) s.Append(" pos=").Append(P3(st.position)).Append(" d=").Append(N(st.diameter)).Append(" pipes=").Append(H(st.pipes));
                if (part.views.Count > 0) s.Append(" views=").Append(H(part.views));
            }
            else if (f is Alignment)
            {
                var a = (Alignment)f;
                s.Append(" pts=").Append(string.Join(";", a.pts.Select(p => N(p.X) + "," + N(p.Y))));
                if (a.startStation != 0) s.Append(" sta=").Append(N(a.startStation));
            }
            else if (f is Profile) s.Append(" alignment=").Append(((Profile)f).alignment.ToString("X"));
            else if (f is ProfileView)
            {
                var v = (ProfileView)f;
                s.Append(" alignment=").Append(v.alignment.ToString("X")).Append(" pos=").Append(P3(v.location))
                 .Append(" sta=").Append(N(v.From) + "," + N(v.To)).Append(" elev=").Append(N(v.elevMin) + "," + N(v.elevMax));
                if (v.vscale != 1) s.Append(" vscale=").Append(N(v.vscale));
            }
            else if (f is TinSurface)
            {
                var t = (TinSurface)f;
                s.Append(" pts=").Append(string.Join(";", t.pts.Select(P3)));
                s.Append(" tris=").Append(string.Join(";", t.tris.Select(x => string.Join(",", x))));
            }
            else if (f is CogoPoint) s.Append(" num=").Append(((CogoPoint)f).number).Append(" pos=").Append(P3(((CogoPoint)f).location));
        }
    }
}
