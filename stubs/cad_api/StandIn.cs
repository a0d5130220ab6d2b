// Stand-in for the CAD host API (the host's side: prompt input, command queue, drawing text format) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace CadStandIn
{
    /// <summary>What the host (the runner) plugs in: where prompt answers come from and where messages go.</summary>
    internal static class Host
    {
        /// <summary>Next input line, null at the end of the input.</summary>
        internal static Func<string> ReadLine;
        internal static TextWriter Out = Console.Out;
        /// <summary>Strings sent by SendStringToExecute, run after the current command.</summary>
        internal static readonly List<string> Queued = new List<string>();

        internal static string Ask(string message, string hint)
        {
            string a = ReadLine == null ? null : ReadLine();
            Out.WriteLine(message + " " + (a == null ? "*end of input: cancel*" : a));
            return a;
        }
        internal static void Say(string s) { Out.WriteLine(s); }
        internal static void Queue(string s) { Queued.Add(s); }
        internal static Document OpenDocument(Database db, string name)
        {
            var d = new Document(db, name);
            DocumentCollection.Instance.active = d;
            HostApplicationServices.WorkingDatabase = db;
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("DWGNAME", Path.GetFileName(name));
            string dir = Path.GetDirectoryName(name);
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("DWGPREFIX", string.IsNullOrEmpty(dir) ? "" : dir + Path.DirectorySeparatorChar);
            return d;
        }
    }

    /// <summary>
    /// The drawing as plain text, one record a line: a type word, then key=value pairs (a value with
    /// spaces is "quoted", with \" \\ \n escapes). Lines starting with a space add to the record above
    /// (XDATA, ATTRIB, CELL, SOLID, SLICE, DATA); lines starting with # are comments. Points are x,y[,z],
    /// angles in degrees, handles hexadecimal (given or assigned). Entities between BLOCK and ENDBLOCK
    /// define a block; all others are in model space.
    /// </summary>
    internal static class DwgText
    {
        /// <summary>An entity type of another stand-in (Civil) that writes its own fields.</summary>
        internal interface ITextRecord { void WriteFields(StringBuilder s, List<string> more); }
        /// <summary>Readers of the records of other stand-ins' entity types, by type word.</summary>
        internal static readonly Dictionary<string, Func<Rec, Entity>> Readers = new Dictionary<string, Func<Rec, Entity>>();
        static bool readersLoaded;

        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static string N(double d) { return Fmt.N(d); }
        /// <summary>
        /// Angles are stored in degrees rounded to ten decimals, so an angle read back can differ
        /// slightly from the radians saved, unlike a real drawing file, which keeps the double as
        /// it is.
        /// </summary>
        static string Deg(double r) { return N(Math.Round(r * 180 / Math.PI, 10)); }
        static string P3(Point3d p) { return N(p.X) + "," + N(p.Y) + "," + N(p.Z); }
        static string P2(Point2d p) { return N(p.X) + "," + N(p.Y); }
        static string V3(Vector3d v) { return N(v.x) + "," + N(v.y) + "," + N(v.z); }
        internal static string Q(string s)
        {
            var b = new StringBuilder("\"");
            foreach (char c in s ?? "")
                b.Append(c == '"' ? "\\\"" : c == '\\' ? "\\\\" : c == '\n' ? "\\n" : c == '\r' ? "\\r" : c == '\t' ? "\\t" : c.ToString());
            return b.Append('"').ToString();
        }
        static string Val(string s) { return s.Length > 0 && s.All(c => c > ' ' && c != '"' && c != '\\' && c != '=') ? s : Q(s); }

        // ------------------------------------------------------------ writing

        internal static string Write(Database db)
        {
            // The text keeps far less than a real drawing file. Layers carry only name, handle,
            // colour index and the off state. Text, regapp and dimension styles carry only name
            // and handle. Entities carry only the fields written below. Any other property of
            // these records is lost on a save and reload.
            var w = new StringBuilder();
            w.AppendLine("# cad_api drawing (stand-in text format)");
            foreach (LayerTableRecord l in db.Layers.records.Where(r => !r.erased))
                w.AppendLine("LAYER name=" + Val(l.name) + " handle=" + l.handle.ToString("X") + (l.colorIndex != 7 ? " color=" + l.colorIndex : "") + (l.off ? " off=1" : ""));
            foreach (var t in new Tuple<string, SymbolTable>[] { Tuple.Create("STYLE", (SymbolTable)db.TextStyles), Tuple.Create("REGAPP", (SymbolTable)db.RegApps), Tuple.Create("DIMSTYLE", (SymbolTable)db.DimStyles) })
                foreach (var r in t.Item2.records.Where(r => !r.erased))
                    w.AppendLine(t.Item1 + " name=" + Val(r.name) + " handle=" + r.handle.ToString("X"));
            foreach (var b in db.AllBlocks().Where(b => !b.name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)))
            {
                if (b.name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase) && b.entities.All(e => e.erased)) continue;
                w.AppendLine("BLOCK name=" + Val(b.name) + " handle=" + b.handle.ToString("X") + " base=" + P3(b.origin));
                foreach (var e in b.entities.Where(e => !e.erased)) w.AppendLine(Record(e));
                w.AppendLine("ENDBLOCK");
            }
            foreach (var e in db.ModelSpaceRecord.entities.Where(e => !e.erased)) w.AppendLine(Record(e));
            WriteDict(w, db.Nod, db);
            return w.ToString();
        }

        static void WriteDict(StringBuilder w, DBDictionary d, Database db)
        {
            foreach (var kv in d.entries)
            {
                if (kv.Value.erased || kv.Value == db.MLeaderStyles) continue;
                string head = " key=" + Val(kv.Key) + " owner=" + d.handle.ToString("X") + " handle=" + kv.Value.handle.ToString("X");
                if (kv.Value is DBDictionary) { w.AppendLine("DICTIONARY" + head); WriteDict(w, (DBDictionary)kv.Value, db); }
                else if (kv.Value is Xrecord)
                {
                    w.AppendLine("XRECORD" + head);
                    if (((Xrecord)kv.Value).data.Count > 0) w.AppendLine("  DATA" + Values(((Xrecord)kv.Value).data));
                }
            }
        }

        static string Values(IEnumerable<TypedValue> vals)
        {
            var b = new StringBuilder();
            foreach (var tv in vals)
            {
                object v = tv.Value;
                string s = v is string ? Q((string)v) : v is Point3d ? P3((Point3d)v) : v is double ? N((double)v)
                    : v is IFormattable ? ((IFormattable)v).ToString(null, Inv) : Q(Convert.ToString(v, Inv));
                b.Append(' ').Append(tv.TypeCode).Append('=').Append(s);
            }
            return b.ToString();
        }

        static readonly Dictionary<Type, string> Words = new Dictionary<Type, string>
        {
            { typeof(Line), "LINE" }, { typeof(Circle), "CIRCLE" }, { typeof(Arc), "ARC" }, { typeof(Ellipse), "ELLIPSE" },
            { typeof(Polyline), "LWPOLYLINE" }, { typeof(Polyline3d), "3DPOLYLINE" }, { typeof(DBText), "TEXT" },
            { typeof(AttributeDefinition), "ATTDEF" }, { typeof(MText), "MTEXT" }, { typeof(MLeader), "MLEADER" },
            { typeof(Face), "3DFACE" }, { typeof(Hatch), "HATCH" }, { typeof(Region), "REGION" }, { typeof(BlockReference), "INSERT" },
            { typeof(Table), "TABLE" }, { typeof(AlignedDimension), "DIMENSION" }, { typeof(Solid3d), "3DSOLID" },
            { typeof(Spline), "SPLINE" }, { typeof(DBPoint), "POINT" }, { typeof(Polyline2d), "POLYLINE2D" }, { typeof(PolyFaceMesh), "POLYFACEMESH" },
        };

        /// <summary>The entity's record: its line and the lines added to it.</summary>
        internal static string Record(Entity e)
        {
            // Among the common entity properties, only layer, handle, colour (index or RGB),
            // lineweight and visibility are written; no other common property is kept, unlike a
            // real drawing.
            string word;
            if (!Words.TryGetValue(e.GetType(), out word)) word = e.GetRXClass().DxfName;
            var s = new StringBuilder(word);
            s.Append(" handle=").Append(e.handle.ToString("X")).Append(" layer=").Append(Val(e.layer));
            if (e.rgb != null) s.Append(" color=").Append(e.rgb.R).Append(',').Append(e.rgb.G).Append(',').Append(e.rgb.B);
            else if (e.colorIndex != 256) s.Append(" color=").Append(e.colorIndex);
            if (e.lineWeight != LineWeight.ByLayer) s.Append(" lw=").Append((int)e.lineWeight);
            if (!e.visible) s.Append(" hidden=1");
            var more = new List<string>();
            Specific(e, s, more);
            if (e.xdata != null && e.xdata.Count > 0) more.Insert(0, "  XDATA" + Values(e.xdata));
            foreach (var m in more) s.Append(Environment.NewLine).Append(m);
            return s.ToString();
        }

        static void Text(DBText t, StringBuilder s)
        {
            s.Append(" pos=").Append(P3(t.position)).Append(" h=").Append(N(t.height));
            if (t.rotation != 0) s.Append(" rot=").Append(Deg(t.rotation));
            if (t.hmode != TextHorizontalMode.TextLeft) s.Append(" halign=").Append(t.hmode);
            if (t.vmode != TextVerticalMode.TextBase) s.Append(" valign=").Append(t.vmode);
            if (t.hmode != TextHorizontalMode.TextLeft || t.vmode != TextVerticalMode.TextBase) s.Append(" align=").Append(P3(t.alignment));
            s.Append(" text=").Append(Q(t.text));
        }

        static void Specific(Entity e, StringBuilder s, List<string> more)
        {
            if (e is ITextRecord) ((ITextRecord)e).WriteFields(s, more);
            else if (e is Line) { var l = (Line)e; s.Append(" from=").Append(P3(l.a)).Append(" to=").Append(P3(l.b)); }
            else if (e is Circle || e is Arc)
            {
                Circ c = e is Circle ? ((Circle)e).c : ((Arc)e).c;
                s.Append(" center=").Append(P3(c.center)).Append(" r=").Append(N(c.radius));
                if (e is Arc) s.Append(" a0=").Append(Deg(c.a0)).Append(" a1=").Append(Deg(c.a1));
                if (!c.Flat) s.Append(" normal=").Append(V3(c.normal));
            }
            else if (e is Ellipse)
            {
                var l = (Ellipse)e;
                s.Append(" center=").Append(P3(l.center)).Append(" major=").Append(V3(l.major)).Append(" ratio=").Append(N(l.ratio))
                 .Append(" p0=").Append(Deg(l.p0)).Append(" p1=").Append(Deg(l.p1)).Append(" normal=").Append(V3(l.normal));
            }
            else if (e is Polyline)
            {
                var p = (Polyline)e;
                s.Append(" closed=").Append(p.closed ? 1 : 0);
                if (p.elevation != 0) s.Append(" elev=").Append(N(p.elevation));
                s.Append(" pts=").Append(string.Join(";", p.verts.Select(v => N(v.X) + "," + N(v.Y))));
                if (p.verts.Any(v => v.Bulge != 0)) s.Append(" bulges=").Append(string.Join(";", p.verts.Select(v => N(v.Bulge))));
                if (p.verts.Any(v => v.Sw != 0 || v.Ew != 0)) s.Append(" widths=").Append(string.Join(";", p.verts.Select(v => N(v.Sw) + "," + N(v.Ew))));
                if (!p.ecs.IsIdentity) s.Append(" ecs=").Append(string.Join(",", p.ecs.ToArray12().Select(N)));
            }
            else if (e is Polyline3d)
            {
                var p = (Polyline3d)e;
                s.Append(" closed=").Append(p.closed ? 1 : 0).Append(" pts=").Append(string.Join(";", p.vertices.Where(v => !v.erased).Select(v => P3(v.position))));
            }
            else if (e is AttributeDefinition) { s.Append(" tag=").Append(Val(((AttributeDefinition)e).tag)); Text((DBText)e, s); }
            else if (e is DBText) Text((DBText)e, s);
            else if (e is MText)
            {
                var t = (MText)e;
                s.Append(" pos=").Append(P3(t.location)).Append(" h=").Append(N(t.height));
                if (t.width != 0) s.Append(" w=").Append(N(t.width));
                if (t.rotation != 0) s.Append(" rot=").Append(Deg(t.rotation));
                s.Append(" text=").Append(Q(t.contents));
            }
            else if (e is MLeader)
            {
                var m = (MLeader)e;
                if (m.mtext != null) s.Append(" textpos=").Append(P3(m.mtext.location)).Append(" h=").Append(N(m.mtext.height)).Append(" text=").Append(Q(m.mtext.contents));
                s.Append(" leaders=").Append(string.Join("|", m.leaders.Select(l => string.Join(";", l.Select(P3)))));
            }
            else if (e is Face) s.Append(" pts=").Append(string.Join(";", ((Face)e).pts.Select(P3)));
            else if (e is Hatch)
            {
                var h = (Hatch)e;
                if (h.elevation != 0) s.Append(" elev=").Append(N(h.elevation));
                if (h.pattern != "") s.Append(" pattern=").Append(Val(h.pattern));
                s.Append(" loops=").Append(string.Join("|", h.loops.Select(LoopText)));
            }
            else if (e is Region)
            {
                var r = (Region)e;
                if (r.elevation != 0) s.Append(" elev=").Append(N(r.elevation));
                s.Append(" loops=").Append(string.Join("|", r.faces.SelectMany(f => f.Select((l, i) => (i == 0 ? "+" : "-") + LoopText(l)))));
            }
            else if (e is Table)
            {
                var t = (Table)e;
                s.Append(" pos=").Append(P3(t.Position));
                if (t.rotation != 0) s.Append(" rot=").Append(Deg(t.rotation));
                s.Append(" rows=").Append(string.Join(";", t.rows.Select(r => N(r.height)))).Append(" cols=").Append(string.Join(";", t.cols.Select(c => N(c.width))));
                foreach (var kv in t.cells.OrderBy(k => k.Key))
                    if (kv.Value.Text != "") more.Add("  CELL r=" + kv.Value.r1 + " c=" + kv.Value.c1 + " text=" + Q(kv.Value.Text));
                foreach (var m in t.merged) more.Add("  MERGE r1=" + m.r1 + " c1=" + m.c1 + " r2=" + m.r2 + " c2=" + m.c2);
            }
            else if (e is BlockReference)
            {
                var b = (BlockReference)e;
                s.Append(" name=").Append(Val(b.Name)).Append(" pos=").Append(P3(b.position));
                if (b.rotation != 0) s.Append(" rot=").Append(Deg(b.rotation));
                if (b.scale.x != 1 || b.scale.y != 1 || b.scale.z != 1) s.Append(" scale=").Append(N(b.scale.x) + "," + N(b.scale.y) + "," + N(b.scale.z));
                if (!b.extra.IsIdentity) s.Append(" ecs=").Append(string.Join(",", b.extra.ToArray12().Select(N)));
                foreach (var a in b.attributes.Where(a => !a.erased))
                {
                    var t = new StringBuilder("  ATTRIB tag=" + Val(a.tag) + " handle=" + a.handle.ToString("X"));
                    Text(a, t);
                    more.Add(t.ToString());
                }
            }
            else if (e is AlignedDimension)
            {
                var d = (AlignedDimension)e;
                s.Append(" p1=").Append(P3(d.p1)).Append(" p2=").Append(P3(d.p2)).Append(" dimpos=").Append(P3(d.dimLine)).Append(" text=").Append(Q(d.text ?? ""));
            }
            else if (e is Solid3d)
            {
                // A solid is saved as its tree of primitive shapes, boolean operations and slices
                // rather than as the boundary-representation body a real drawing stores. A solid
                // with no tree is written as shape=none and read back with none.
                var n = ((Solid3d)e).node;
                if (n == null) { s.Append(" shape=none"); return; }
                s.Append(Node(n));
                SolidMore(n, 0, more);
            }
            else if (e is DBPoint) s.Append(" pos=").Append(P3(((DBPoint)e).position));
            else
            {
                var b = e.Bounds();
                if (!b.Empty) s.Append(" ext=").Append(P3(b.Min)).Append(";").Append(P3(b.Max));
            }
        }
        static string LoopText(Loop l)
        {
            string t = string.Join(";", l.Pts.Select(P2));
            if (l.Bulges.Any(b => b != 0)) t += "/" + string.Join(";", l.Bulges.Select(N));
            return t;
        }
        static string Node(SolidNode n)
        {
            return " shape=" + n.Kind + ":" + string.Join(",", n.P.Select(N)) + (n.M.IsIdentity ? "" : " m=" + string.Join(",", n.M.ToArray12().Select(N)));
        }
        static void SolidMore(SolidNode n, int depth, List<string> more)
        {
            foreach (var sl in n.Slices) more.Add("  SLICE depth=" + depth + " origin=" + P3(sl.Item1) + " normal=" + V3(sl.Item2));
            foreach (var o in n.Ops)
            {
                more.Add("  SOLID depth=" + (depth + 1) + " op=" + o.Item1 + Node(o.Item2));
                SolidMore(o.Item2, depth + 1, more);
            }
        }

        // ------------------------------------------------------------ reading

        internal sealed class Rec
        {
            internal string Word;
            internal readonly List<KeyValuePair<string, string>> Pairs = new List<KeyValuePair<string, string>>();
            internal string this[string key] { get { foreach (var p in Pairs) if (p.Key == key) return p.Value; return null; } }
            internal bool Has(string key) { return this[key] != null; }
        }

        internal static Rec Parse(string line)
        {
            var r = new Rec();
            int i = 0, n = line.Length;
            Func<string> token = () =>
            {
                var b = new StringBuilder();
                if (i < n && line[i] == '"')
                {
                    i++;
                    while (i < n && line[i] != '"')
                    {
                        char c = line[i++];
                        if (c == '\\' && i < n) { char k = line[i++]; b.Append(k == 'n' ? '\n' : k == 'r' ? '\r' : k == 't' ? '\t' : k); }
                        else b.Append(c);
                    }
                    i++;
                }
                else while (i < n && !char.IsWhiteSpace(line[i])) b.Append(line[i++]);
                return b.ToString();
            };
            while (i < n && char.IsWhiteSpace(line[i])) i++;
            while (i < n && !char.IsWhiteSpace(line[i])) r.Word += line[i++];
            while (true)
            {
                while (i < n && char.IsWhiteSpace(line[i])) i++;
                if (i >= n) break;
                int eq = line.IndexOf('=', i);
                int sp = i; while (sp < n && !char.IsWhiteSpace(line[sp])) sp++;
                if (eq < 0 || eq > sp) { r.Pairs.Add(new KeyValuePair<string, string>(line.Substring(i, sp - i), "")); i = sp; continue; }
                string key = line.Substring(i, eq - i);
                i = eq + 1;
                r.Pairs.Add(new KeyValuePair<string, string>(key, token()));
            }
            return r;
        }

        static double D(string s) { return double.Parse(s, NumberStyles.Float, Inv); }
        static double Rad(string s) { return s == null ? 0 : D(s) * Math.PI / 180; }
        static double[] Ns(string s) { return s.Split(',').Select(D).ToArray(); }
        internal static Point3d ToP3(string s) { var a = Ns(s); return new Point3d(a[0], a[1], a.Length > 2 ? a[2] : 0); }
        static Point2d ToP2(string s) { var a = Ns(s); return new Point2d(a[0], a[1]); }
        static Vector3d ToV3(string s) { var a = Ns(s); return new Vector3d(a[0], a[1], a[2]); }
        static IEnumerable<string> List(string s) { return string.IsNullOrEmpty(s) ? new string[0] : s.Split(';'); }

        internal static void Read(Database db, string[] lines)
        {
            var handles = new Dictionary<string, DBObject>(StringComparer.OrdinalIgnoreCase);
            BlockTableRecord space = db.ModelSpaceRecord;
            DBObject last = null;
            int no = 0;
            Func<string, DBObject> byHandle = h =>
            {
                DBObject o;
                if (h == null) return null;
                if (handles.TryGetValue(h, out o)) return o;
                long v;
                return long.TryParse(h, NumberStyles.HexNumber, Inv, out v) && db.byHandle.TryGetValue(v, out o) ? o : null;
            };
            Action<Rec, DBObject> handle = (r, o) =>
            {
                string h = r["handle"];
                long v;
                if (h != null && long.TryParse(h, NumberStyles.HexNumber, Inv, out v)) { o.handle = v; handles[h] = o; }
            };
            foreach (string raw in lines)
            {
                no++;
                if (raw.Trim().Length == 0 || raw.TrimStart().StartsWith("#")) continue;
                try
                {
                    Rec r = Parse(raw);
                    if (char.IsWhiteSpace(raw[0])) { More(r, last, handle); continue; }
                    switch (r.Word)
                    {
                        case "LAYER":
                            {
                                var l = db.Layers.Find(r["name"]) as LayerTableRecord;
                                if (l == null) { l = new LayerTableRecord { Name = r["name"] }; handle(r, l); db.Layers.Add(l); }
                                else handles[r["handle"] ?? ""] = l;
                                if (r.Has("color")) l.colorIndex = short.Parse(r["color"], Inv);
                                l.off = r["off"] == "1";
                                break;
                            }
                        case "STYLE": Symbol(db.TextStyles, r, () => new TextStyleTableRecord(), handle, handles); break;
                        case "REGAPP": Symbol(db.RegApps, r, () => new RegAppTableRecord(), handle, handles); break;
                        case "DIMSTYLE": Symbol(db.DimStyles, r, () => new DimStyleTableRecord(), handle, handles); break;
                        case "BLOCK":
                            {
                                var b = db.BlockTableObj.Find(r["name"]) as BlockTableRecord;
                                if (b == null) { b = new BlockTableRecord { Name = r["name"] }; handle(r, b); db.BlockTableObj.Add(b); }
                                else handles[r["handle"] ?? ""] = b;
                                if (r.Has("base")) b.origin = ToP3(r["base"]);
                                space = b;
                                break;
                            }
                        case "ENDBLOCK": space = db.ModelSpaceRecord; break;
                        case "DICTIONARY":
                        case "XRECORD":
                            {
                                var owner = (byHandle(r["owner"]) as DBDictionary) ?? db.Nod;
                                DBObject o = r.Word == "DICTIONARY" ? (DBObject)new DBDictionary() : new Xrecord();
                                handle(r, o);
                                owner.SetAt(r["key"], o);
                                last = o;
                                break;
                            }
                        default:
                            {
                                Entity e = Make(r, db);
                                // A record whose type word has no reader is dropped with a
                                // message. Any indented lines after it are dropped too, because
                                // last is cleared. A real drawing instead keeps objects of unknown
                                // classes as proxies.
                                if (e == null) { Host.Say("drawing line " + no + ": unknown record " + r.Word + " (skipped)"); last = null; break; }
                                handle(r, e);
                                space.AppendEntity(e);
                                if (!db.Layers.Has(e.layer)) db.Layers.Add(new LayerTableRecord { Name = e.layer });
                                last = e;
                                break;
                            }
                    }
                }
                catch (System.Exception ex)
                {
                    throw new InvalidDataException("drawing line " + no + ": " + ex.Message + ": " + raw, ex);
                }
            }
        }

        static void Symbol(SymbolTable t, Rec r, Func<SymbolTableRecord> make, Action<Rec, DBObject> handle, Dictionary<string, DBObject> handles)
        {
            var s = t.Find(r["name"]);
            if (s != null) { handles[r["handle"] ?? ""] = s; return; }
            s = make(); s.Name = r["name"]; handle(r, s); t.Add(s);
        }

        static List<TypedValue> ReadValues(Rec r)
        {
            var l = new List<TypedValue>();
            foreach (var p in r.Pairs)
            {
                int code = int.Parse(p.Key, Inv);
                string v = p.Value;
                object o;
                if ((code >= 10 && code <= 18) || (code >= 110 && code <= 112) || code == 210 || (code >= 1010 && code <= 1013)) o = ToP3(v);
                else if ((code >= 38 && code <= 59) || (code >= 140 && code <= 149) || (code >= 1040 && code <= 1042)) o = D(v);
                else if ((code >= 60 && code <= 79) || (code >= 170 && code <= 179) || (code >= 270 && code <= 289) || code == 1070) o = short.Parse(v, Inv);
                else if ((code >= 90 && code <= 99) || code == 1071) o = int.Parse(v, Inv);
                else if (code >= 160 && code <= 169) o = long.Parse(v, Inv);
                else o = v;
                l.Add(new TypedValue(code, o));
            }
            return l;
        }

        static void More(Rec r, DBObject last, Action<Rec, DBObject> handle)
        {
            if (last == null) return;
            switch (r.Word)
            {
                case "XDATA": last.xdata = ReadValues(r); break;
                case "DATA": ((Xrecord)last).data = ReadValues(r); break;
                case "ATTRIB":
                    {
                        var a = new AttributeReference { tag = r["tag"] ?? "" };
                        ReadText(a, r);
                        handle(r, a);
                        ((BlockReference)last).AttributeCollection.AppendAttribute(a);
                        break;
                    }
                case "CELL":
                    ((Table)last).CellAt(int.Parse(r["r"], Inv), int.Parse(r["c"], Inv)).contents[0].text = r["text"] ?? "";
                    break;
                case "MERGE":
                    {
                        var t = (Table)last;
                        t.merged.Add(new CellRange(t, int.Parse(r["r1"], Inv), int.Parse(r["c1"], Inv), int.Parse(r["r2"], Inv), int.Parse(r["c2"], Inv)));
                        break;
                    }
                case "SOLID":
                case "SLICE":
                    {
                        var s = (Solid3d)last;
                        int depth = int.Parse(r["depth"], Inv);
                        SolidNode n = s.node;
                        int target = r.Word == "SOLID" ? depth - 1 : depth;
                        for (int d = 0; d < target; d++) n = n.Ops[n.Ops.Count - 1].Item2;
                        if (r.Word == "SLICE") n.Slices.Add(Tuple.Create(ToP3(r["origin"]), ToV3(r["normal"])));
                        else n.Ops.Add(Tuple.Create((BooleanOperationType)Enum.Parse(typeof(BooleanOperationType), r["op"]), ReadNode(r)));
                        break;
                    }
            }
        }

        static SolidNode ReadNode(Rec r)
        {
            string[] sh = r["shape"].Split(':');
            if (sh[0] == "none") return null;
            return new SolidNode { Kind = sh[0], P = Ns(sh[1]), M = r.Has("m") ? Matrix3d.From12(Ns(r["m"])) : Matrix3d.Identity };
        }

        static void ReadText(DBText t, Rec r)
        {
            t.position = ToP3(r["pos"] ?? "0,0");
            if (r.Has("h")) t.height = D(r["h"]);
            t.rotation = Rad(r["rot"]);
            if (r.Has("halign")) t.hmode = (TextHorizontalMode)Enum.Parse(typeof(TextHorizontalMode), r["halign"]);
            if (r.Has("valign")) t.vmode = (TextVerticalMode)Enum.Parse(typeof(TextVerticalMode), r["valign"]);
            t.alignment = r.Has("align") ? ToP3(r["align"]) : t.position;
            t.text = r["text"] ?? "";
        }

        static Loop ReadLoop(string s)
        {
            var parts = s.Split('/');
            var l = new Loop { Pts = List(parts[0]).Select(ToP2).ToList() };
            l.Bulges = parts.Length > 1 ? List(parts[1]).Select(D).ToList() : l.Pts.Select(p => 0.0).ToList();
            return l;
        }

        static Entity Make(Rec r, Database db)
        {
            Entity e;
            switch (r.Word)
            {
                case "LINE": e = new Line(ToP3(r["from"]), ToP3(r["to"])); break;
                case "CIRCLE":
                    {
                        var c = new Circle(ToP3(r["center"]), r.Has("normal") ? ToV3(r["normal"]) : Vector3d.ZAxis, D(r["r"]));
                        e = c; break;
                    }
                case "ARC":
                    {
                        var a = new Arc(ToP3(r["center"]), D(r["r"]), Rad(r["a0"]), Rad(r["a1"]));
                        if (r.Has("normal")) a.c.normal = ToV3(r["normal"]).Unit();
                        e = a; break;
                    }
                case "ELLIPSE":
                    {
                        var l = new Ellipse
                        {
                            center = ToP3(r["center"]), major = ToV3(r["major"]), ratio = D(r["ratio"]),
                            p0 = Rad(r["p0"] ?? "0"), p1 = Rad(r["p1"] ?? "360"), normal = r.Has("normal") ? ToV3(r["normal"]) : Vector3d.ZAxis
                        };
                        e = l; break;
                    }
                case "LWPOLYLINE":
                    {
                        var p = new Polyline { closed = r["closed"] == "1", elevation = r.Has("elev") ? D(r["elev"]) : 0 };
                        var pts = List(r["pts"]).ToList();
                        var bul = List(r["bulges"]).ToList();
                        var wid = List(r["widths"]).ToList();
                        for (int i = 0; i < pts.Count; i++)
                        {
                            var w = i < wid.Count ? Ns(wid[i]) : new double[] { 0, 0 };
                            var xy = ToP2(pts[i]);
                            p.verts.Add(new Polyline.V { X = xy.X, Y = xy.Y, Bulge = i < bul.Count ? D(bul[i]) : 0, Sw = w[0], Ew = w[1] });
                        }
                        if (r.Has("ecs")) p.ecs = Matrix3d.From12(Ns(r["ecs"]));
                        e = p; break;
                    }
                case "3DPOLYLINE":
                    {
                        var p = new Polyline3d { closed = r["closed"] == "1" };
                        foreach (var s in List(r["pts"])) p.AppendVertex(new PolylineVertex3d(ToP3(s)));
                        e = p; break;
                    }
                case "TEXT": { var t = new DBText(); ReadText(t, r); e = t; break; }
                case "ATTDEF": { var t = new AttributeDefinition { tag = r["tag"] ?? "" }; ReadText(t, r); e = t; break; }
                case "MTEXT":
                    {
                        var t = new MText { location = ToP3(r["pos"] ?? "0,0"), contents = r["text"] ?? "", rotation = Rad(r["rot"]) };
                        if (r.Has("h")) t.height = D(r["h"]);
                        if (r.Has("w")) t.width = D(r["w"]);
                        e = t; break;
                    }
                case "MLEADER":
                    {
                        var m = new MLeader();
                        if (r.Has("text"))
                        {
                            m.mtext = new MText { location = ToP3(r["textpos"] ?? "0,0"), contents = r["text"] };
                            if (r.Has("h")) m.mtext.height = D(r["h"]);
                        }
                        foreach (var l in (r["leaders"] ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
                            m.leaders.Add(List(l).Select(ToP3).ToList());
                        e = m; break;
                    }
                case "3DFACE":
                    {
                        var f = new Face();
                        var pts = List(r["pts"]).Select(ToP3).ToList();
                        for (int i = 0; i < 4; i++) f.pts[i] = pts[Math.Min(i, pts.Count - 1)];
                        e = f; break;
                    }
                case "HATCH":
                    {
                        var h = new Hatch { elevation = r.Has("elev") ? D(r["elev"]) : 0, pattern = r["pattern"] ?? "" };
                        foreach (var l in (r["loops"] ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries)) h.loops.Add(ReadLoop(l));
                        e = h; break;
                    }
                case "REGION":
                    {
                        var g = new Region { elevation = r.Has("elev") ? D(r["elev"]) : 0 };
                        foreach (var l in (r["loops"] ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            bool hole = l.StartsWith("-");
                            var loop = ReadLoop(l.TrimStart('+', '-'));
                            if (!hole || g.faces.Count == 0) g.faces.Add(new List<Loop>());
                            g.faces[g.faces.Count - 1].Add(loop);
                        }
                        e = g; break;
                    }
                case "INSERT":
                    {
                        var b = new BlockReference(ToP3(r["pos"] ?? "0,0"), new ObjectId(db.BlockTableObj.Find(r["name"])));
                        if (b.btr == null) throw new InvalidDataException("no block " + r["name"]);
                        b.rotation = Rad(r["rot"]);
                        if (r.Has("scale")) { var s = Ns(r["scale"]); b.scale = new Scale3d(s[0], s.Length > 1 ? s[1] : s[0], s.Length > 2 ? s[2] : s[0]); }
                        if (r.Has("ecs")) b.extra = Matrix3d.From12(Ns(r["ecs"]));
                        e = b; break;
                    }
                case "TABLE":
                    {
                        var t = new Table { position = ToP3(r["pos"] ?? "0,0"), rotation = Rad(r["rot"]) };
                        var rows = List(r["rows"]).ToList(); var cols = List(r["cols"]).ToList();
                        t.SetSize(rows.Count, cols.Count);
                        for (int i = 0; i < rows.Count; i++) t.rows[i].height = D(rows[i]);
                        for (int i = 0; i < cols.Count; i++) t.cols[i].width = D(cols[i]);
                        e = t; break;
                    }
                // Only the two measured points, the dimension-line point and the text come back;
                // the style argument is a new ObjectId, unlike a real drawing, where each
                // dimension keeps its own dimension style.
                case "DIMENSION": e = new AlignedDimension(ToP3(r["p1"]), ToP3(r["p2"]), ToP3(r["dimpos"]), r["text"] ?? "", new ObjectId()); break;
                case "3DSOLID": e = new Solid3d { node = ReadNode(r) }; break;
                case "POINT": e = new DBPoint { position = ToP3(r["pos"] ?? "0,0") }; break;
                // A spline, 2D polyline or polyface mesh is read back empty: no geometry is taken
                // from its record, so the curve or mesh a real drawing would restore is lost on
                // reload.
                case "SPLINE": e = new Spline(); break;
                case "POLYLINE2D": e = new Polyline2d(); break;
                case "POLYFACEMESH": e = new PolyFaceMesh(); break;
                default:
                    {
                        Func<Rec, Entity> read;
                        if (!Readers.TryGetValue(r.Word, out read) && !readersLoaded)
                        {
                            // Other stand-ins register their readers in their types' static constructors.
                            readersLoaded = true;
                            foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
                            {
                                Type[] ts;
                                try { ts = a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException ex) { ts = ex.Types.Where(t => t != null).ToArray(); }
                                foreach (var t in ts)
                                    if (typeof(ITextRecord).IsAssignableFrom(t) && !t.IsInterface)
                                        System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(t.TypeHandle);
                            }
                        }
                        if (read == null && !Readers.TryGetValue(r.Word, out read)) return null;
                        e = read(r);
                        if (e == null) return null;
                        break;
                    }
            }
            e.layer = r["layer"] ?? "0";
            string col = r["color"];
            if (col != null)
            {
                var c = Ns(col);
                if (c.Length == 3) e.Color = Color.FromRgb((byte)c[0], (byte)c[1], (byte)c[2]);
                else e.colorIndex = (short)c[0];
            }
            if (r.Has("lw")) e.lineWeight = (LineWeight)int.Parse(r["lw"], Inv);
            if (r["hidden"] == "1") e.visible = false;
            return e;
        }
    }
}
