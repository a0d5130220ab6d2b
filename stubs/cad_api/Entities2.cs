// Stand-in for the CAD host API (Autodesk.AutoCAD.DatabaseServices texts, blocks, leaders, tables, hatches, regions, solids) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using CadStandIn;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Imitates the host's texts, attributes, multileaders, faces, dimensions, hatches, regions,
    /// solids, block references and tables as plain objects in memory. Text extents are estimated
    /// at 0.8 of the height per character instead of being measured from font glyphs. Regions store
    /// their arcs as straight pieces. Solids store only a primitive with its booleans and slicing
    /// planes, from which nothing but a bounding box is worked out.
    /// </summary>
    public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextMid = 4 }
    public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }
    public enum TextAttachmentType { AttachmentBottomOfTopLine = 3, AttachmentBottomLine = 6 }
    public enum LeaderDirectionType { LeftLeader = 1, RightLeader = 2 }
    public enum ContentType { MTextContent = 2 }
    public enum MTextFragmentCallbackStatus { Continue = 1, Terminate = 0 }
    public enum CellAlignment { MiddleCenter = 5 }
    public enum HatchLoopTypes { Default = 0 }
    public enum HatchPatternType { UserDefined = 0, PreDefined = 1, CustomDefined = 2 }
    public enum BooleanOperationType { BoolUnite = 0, BoolIntersect = 1, BoolSubtract = 2 }
    public enum SweepOptionsAlignOption { AlignSweepEntityToPath = 1 }

    /// <summary>Shared helpers for texts placed by a point, a rotation and a height.</summary>
    internal static class TextGeo
    {
        /// <summary>New rotation and scale after a transform of a text whose X direction is at angle rot.</summary>
        internal static void Map(Matrix3d m, double rot, ref double newRot, ref double scale)
        {
            Vector3d x = m.Apply(new Vector3d(Math.Cos(rot), Math.Sin(rot), 0));
            newRot = Seg.Norm(Math.Atan2(x.y, x.x));
            scale = x.Length;
        }
        internal static void Rect(Box b, Point3d origin, double rot, double x0, double y0, double x1, double y1)
        {
            double c = Math.Cos(rot), s = Math.Sin(rot);
            foreach (var p in new[] { new[] { x0, y0 }, new[] { x1, y0 }, new[] { x1, y1 }, new[] { x0, y1 } })
                b.Add(new Point3d(origin.X + p[0] * c - p[1] * s, origin.Y + p[0] * s + p[1] * c, origin.Z));
        }
        /// <summary>Approximate width of a line of text (0.8 of the height per character).</summary>
        internal static double Width(string s, double h) { return 0.8 * h * (s ?? "").Length; }
    }

    public class DBText : Entity
    {
        internal Point3d position, alignment;
        internal double height = 2.5, rotation;
        internal string text = "";
        internal TextHorizontalMode hmode;
        internal TextVerticalMode vmode;
        internal ObjectId style;
        public DBText() { }
        public string TextString { get { return text; } set { text = value ?? ""; } }
        public Point3d Position { get { return position; } set { position = value; } }
        public Point3d AlignmentPoint { get { return alignment; } set { alignment = value; } }
        public double Height { get { return height; } set { height = value; } }
        public double Rotation { get { return rotation; } set { rotation = value; } }
        public TextHorizontalMode HorizontalMode { get { return hmode; } set { hmode = value; } }
        public TextVerticalMode VerticalMode { get { return vmode; } set { vmode = value; } }
        public ObjectId TextStyleId { get { return style; } set { style = value; } }
        internal override void Transform(Matrix3d m)
        {
            double r = 0, s = 1;
            TextGeo.Map(m, rotation, ref r, ref s);
            position = m.Apply(position); alignment = m.Apply(alignment);
            rotation = r; height *= s;
        }
        internal override Box Bounds()
        {
            var b = new Box();
            double w = TextGeo.Width(text, height);
            bool left = hmode == TextHorizontalMode.TextLeft && vmode == TextVerticalMode.TextBase;
            double dx = left ? 0 : hmode == TextHorizontalMode.TextRight ? -w : hmode == TextHorizontalMode.TextLeft ? 0 : -w / 2;
            double dy = left ? 0 : vmode == TextVerticalMode.TextTop ? -height : vmode == TextVerticalMode.TextVerticalMid || hmode == TextHorizontalMode.TextMid && vmode == TextVerticalMode.TextBase ? -height / 2 : 0;
            TextGeo.Rect(b, left ? position : alignment, rotation, dx, dy, dx + w, dy + height);
            return b;
        }
    }

    public class AttributeDefinition : DBText
    {
        internal string tag = "";
        internal AttributeDefinition() { }
        public string Tag { get { return tag; } set { tag = value; } }
    }

    public class AttributeReference : DBText
    {
        internal string tag = "";
        public AttributeReference() { }
        public string Tag { get { return tag; } set { tag = value; } }
        public void SetAttributeFromBlock(AttributeDefinition attDef, Matrix3d blkXform)
        {
            tag = attDef.tag; text = attDef.text; height = attDef.height; rotation = attDef.rotation;
            hmode = attDef.hmode; vmode = attDef.vmode; style = attDef.style;
            position = attDef.position; alignment = attDef.alignment;
            layer = attDef.layer; colorIndex = attDef.colorIndex;
            Transform(blkXform);
        }
    }

    public delegate MTextFragmentCallbackStatus MTextFragmentCallback(MTextFragment fragment, object userData);

    public class MTextFragment
    {
        internal Point3d location;
        internal string text;
        internal bool top, bottom;
        internal MTextFragment() { }
        public Point3d Location { get { return location; } }
        public string Text { get { return text; } }
        public bool StackTop { get { return top; } }
        public bool StackBottom { get { return bottom; } }
    }

    public class MText : Entity
    {
        internal Point3d location;
        internal string contents = "";
        internal double height = 2.5, width, rotation;
        public MText() { }
        public Point3d Location { get { return location; } set { location = value; } }
        public string Contents { get { return contents; } set { contents = value ?? ""; } }
        public double Height { get { return height; } set { height = value; } }
        public double TextHeight { get { return height; } set { height = value; } }
        public double Width { get { return width; } set { width = value; } }
        /// <summary>The contents without formatting codes; paragraph breaks become line breaks.</summary>
        public string Text { get { return string.Concat(Runs().Select(r => r.Item1 == 'P' ? "\r\n" : r.Item2)); } }
        /// <summary>
        /// Only RTF paragraph marks survive, as \P, and hex and Unicode escapes become characters.
        /// Every other control word and group is dropped, so fonts and colours are lost. The host
        /// instead turns RTF formatting into the matching MText format codes.
        /// </summary>
        public void SetContentsRtf(string rtfString)
        {
            string s = rtfString ?? "";
            if (s.StartsWith("{\\rtf"))
            {
                s = Regex.Replace(s, @"\\par[d]?\b ?", "\\P");
                s = Regex.Replace(s, @"\{\\\*[^{}]*\}|\{\\fonttbl[^}]*\}+|\{\\colortbl[^}]*\}", "");
                s = Regex.Replace(s, @"\\'([0-9a-fA-F]{2})", m => ((char)Convert.ToInt32(m.Groups[1].Value, 16)).ToString());
                s = Regex.Replace(s, @"\\u(-?\d+)\??", m => ((char)(ushort)short.Parse(m.Groups[1].Value)).ToString());
                s = Regex.Replace(s, @"\\(?!P)[a-zA-Z]+-?\d* ?", "");
                s = s.Replace("{", "").Replace("}", "").Trim();
                if (s.EndsWith("\\P")) s = s.Substring(0, s.Length - 2);
            }
            contents = s;
        }
        /// <summary>Text runs: ('T', text), ('P', paragraph break), ('U'/'D', stack top/bottom; the bottom starts with the stack's separator).</summary>
        internal List<Tuple<char, string>> Runs()
        {
            var r = new List<Tuple<char, string>>();
            var cur = new StringBuilder();
            Action flush = () => { if (cur.Length > 0) { r.Add(Tuple.Create('T', cur.ToString())); cur.Clear(); } };
            string s = contents;
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '{' || c == '}') continue;
                if (c != '\\' || i + 1 >= s.Length) { cur.Append(c); continue; }
                char k = s[++i];
                if (k == 'P' || k == 'n') { flush(); r.Add(Tuple.Create('P', "")); }
                else if (k == '\\' || k == '{' || k == '}') cur.Append(k);
                else if (k == '~') cur.Append(' ');
                else if ("LlOoKkNn".IndexOf(k) >= 0) { }
                else if (k == 'S')
                {
                    int e = s.IndexOf(';', i);
                    if (e < 0) e = s.Length;
                    string st = s.Substring(i + 1, e - i - 1);
                    int sep = st.IndexOfAny(new[] { '^', '/', '#' });
                    flush();
                    r.Add(Tuple.Create('U', sep < 0 ? st : st.Substring(0, sep)));
                    r.Add(Tuple.Create('D', sep < 0 ? "" : st.Substring(sep)));
                    i = e;
                }
                else { int e = s.IndexOf(';', i); i = e < 0 ? s.Length : e; }
            }
            flush();
            return r;
        }
        /// <summary>
        /// Fragments are laid on a fixed grid. Each run moves right by 0.8 height per character,
        /// and each paragraph break drops 1.6667 heights. Lines never wrap at Width, and userData
        /// reaches the callback as null. The host places fragments by the style's font metrics and
        /// wraps them at Width.
        /// </summary>
        public void ExplodeFragments(MTextFragmentCallback mTextFragmentCallback)
        {
            double x = 0, y = 0;
            foreach (var run in Runs())
            {
                if (run.Item1 == 'P') { x = 0; y -= height * 1.6667; continue; }
                var f = new MTextFragment
                {
                    text = run.Item1 == 'D' && run.Item2.Length > 0 ? run.Item2.Substring(1) : run.Item2, top = run.Item1 == 'U', bottom = run.Item1 == 'D',
                    location = new Point3d(location.X + x * Math.Cos(rotation) - (y - height) * Math.Sin(rotation),
                                           location.Y + x * Math.Sin(rotation) + (y - height) * Math.Cos(rotation), location.Z)
                };
                if (run.Item1 != 'U') x += TextGeo.Width(f.text, height);
                if (mTextFragmentCallback(f, null) != MTextFragmentCallbackStatus.Continue) return;
            }
        }
        internal override void Transform(Matrix3d m)
        {
            double r = 0, s = 1;
            TextGeo.Map(m, rotation, ref r, ref s);
            location = m.Apply(location); rotation = r; height *= s; width *= s;
        }
        internal override Box Bounds()
        {
            var lines = Text.Split(new[] { "\r\n" }, StringSplitOptions.None);
            double w = Math.Max(width, lines.Max(l => TextGeo.Width(l, height)));
            var b = new Box();
            TextGeo.Rect(b, location, rotation, 0, -lines.Length * height * 1.6667, w, 0);
            return b;
        }
    }

    public class MLeader : Entity
    {
        internal List<List<Point3d>> leaders = new List<List<Point3d>>();
        internal MText mtext;
        internal ObjectId style;
        internal TextAttachmentType attachment = TextAttachmentType.AttachmentBottomLine;
        internal LeaderDirectionType direction = LeaderDirectionType.LeftLeader;
        internal ContentType content = ContentType.MTextContent;
        internal double landingGap = 0.36;
        public MLeader() { }
        /// <summary>A copy of the text; set it back to change the leader's text.</summary>
        public MText MText
        {
            get { return mtext == null ? null : (MText)mtext.Clone(); }
            set { mtext = value == null ? null : (MText)value.Clone(); }
        }
        public ObjectId MLeaderStyle { get { return style; } set { style = value; } }
        public TextAttachmentType TextAttachmentType { get { return attachment; } set { attachment = value; } }
        public ContentType ContentType { get { return content; } set { content = value; } }
        public double LandingGap { get { return landingGap; } set { landingGap = value; } }
        public void SetTextAttachmentType(TextAttachmentType type, LeaderDirectionType leaderDirection) { attachment = type; direction = leaderDirection; }
        /// <summary>A leader line from the point (its arrow head, vertex 0) to the text.</summary>
        public int AddLeaderLine(Point3d point)
        {
            leaders.Add(new List<Point3d> { point, mtext == null ? point : mtext.location });
            return leaders.Count - 1;
        }
        public Point3d GetVertex(int leaderLineIndex, int index)
        {
            if (leaderLineIndex < 0 || leaderLineIndex >= leaders.Count || index < 0 || index >= leaders[leaderLineIndex].Count)
                throw new AcException(ErrorStatus.InvalidIndex);
            return leaders[leaderLineIndex][index];
        }
        internal override void Transform(Matrix3d m)
        {
            foreach (var l in leaders) for (int i = 0; i < l.Count; i++) l[i] = m.Apply(l[i]);
            if (mtext != null) mtext.Transform(m);
        }
        internal override Box Bounds()
        {
            var b = new Box();
            foreach (var l in leaders) foreach (var p in l) b.Add(p);
            if (mtext != null) b.Add(mtext.Bounds());
            return b;
        }
        internal override void CopyDeep()
        {
            leaders = leaders.Select(l => new List<Point3d>(l)).ToList();
            if (mtext != null) mtext = (MText)mtext.Clone();
        }
    }

    public class Face : Entity
    {
        internal Point3d[] pts = new Point3d[4];
        public Face() { }
        public void SetVertexAt(short index, Point3d point) { pts[index] = point; }
        public Point3d GetVertexAt(short index) { return pts[index]; }
        internal override void Transform(Matrix3d m) { for (int i = 0; i < 4; i++) pts[i] = m.Apply(pts[i]); }
        internal override Box Bounds() { var b = new Box(); foreach (var p in pts) b.Add(p); return b; }
        internal override void CopyDeep() { pts = (Point3d[])pts.Clone(); }
    }

    public class AlignedDimension : Entity
    {
        internal Point3d p1, p2, dimLine;
        internal string text;
        internal ObjectId style;
        public AlignedDimension(Point3d xLine1Point, Point3d xLine2Point, Point3d dimLinePoint, string dimText, ObjectId dimStyle)
        {
            p1 = xLine1Point; p2 = xLine2Point; dimLine = dimLinePoint; text = dimText; style = dimStyle;
        }
        internal override void Transform(Matrix3d m) { p1 = m.Apply(p1); p2 = m.Apply(p2); dimLine = m.Apply(dimLine); }
        internal override Box Bounds() { var b = new Box(); b.Add(p1); b.Add(p2); b.Add(dimLine); return b; }
    }

    // ---------------------------------------------------------------- hatches and regions

    /// <summary>A closed outline in plan: vertices with the bulge of the piece that follows each.</summary>
    internal sealed class Loop
    {
        internal List<Point2d> Pts = new List<Point2d>();
        internal List<double> Bulges = new List<double>();
        internal Loop Copy() { return new Loop { Pts = new List<Point2d>(Pts), Bulges = new List<double>(Bulges) }; }
        internal List<Seg> Segs(double z)
        {
            var r = new List<Seg>();
            for (int i = 0; i < Pts.Count; i++)
                r.Add(Seg.FromBulge(Pts[i].To3d(z), Pts[(i + 1) % Pts.Count].To3d(z), i < Bulges.Count ? Bulges[i] : 0));
            return r;
        }
        internal static Loop FromSegs(IEnumerable<Seg> segs)
        {
            var l = new Loop();
            foreach (var s in segs)
            {
                if (s.Arc && Math.Abs(s.Sw) > Math.PI)   // a full circle (or more than half) as two pieces
                {
                    var h = Seg.ArcOf(s.Cx, s.Cy, s.A.Z, s.R, s.A0, s.Sw / 2);
                    l.Pts.Add(s.A.To2d()); l.Bulges.Add(h.Bulge);
                    l.Pts.Add(h.B.To2d()); l.Bulges.Add(h.Bulge);
                }
                else { l.Pts.Add(s.A.To2d()); l.Bulges.Add(s.Bulge); }
            }
            return l;
        }
        /// <summary>Arcs replaced by straight pieces.</summary>
        internal Loop Flat()
        {
            var l = new Loop();
            foreach (var s in Segs(0)) foreach (var p in s.Sampled(72)) { l.Pts.Add(p.A.To2d()); l.Bulges.Add(0); }
            return l;
        }
        internal void Transform(Matrix3d m)
        {
            for (int i = 0; i < Pts.Count; i++) { var p = m.Apply(Pts[i].To3d(0)); Pts[i] = p.To2d(); }
            if (m.PlanDet < 0) for (int i = 0; i < Bulges.Count; i++) Bulges[i] = -Bulges[i];
        }
        internal double Area() { return Chain.Area(Segs(0)); }
    }

    public class Hatch : Entity
    {
        internal List<Loop> loops = new List<Loop>();
        internal bool associative;
        internal double elevation;
        internal string pattern = "";
        public Hatch() { }
        /// <summary>Only the name is kept (no pattern lines are made).</summary>
        public void SetHatchPattern(HatchPatternType patternType, string patternName) { pattern = patternName ?? ""; }
        public bool Associative { get { return associative; } set { associative = value; } }
        public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjIds)
        {
            var segs = new List<Seg>();
            foreach (ObjectId id in dbObjIds)
                if (id.obj is Entity) segs.AddRange(((Entity)id.obj).PlanSegs());
            if (segs.Count > 0) { loops.Add(Loop.FromSegs(segs)); elevation = segs[0].A.Z; }
        }
        public void AppendLoop(HatchLoopTypes loopType, Point2dCollection vertices, DoubleCollection bulges)
        {
            var l = new Loop { Pts = new List<Point2d>(vertices.items), Bulges = new List<double>(bulges.items) };
            if (l.Pts.Count > 1 && l.Pts[0].IsEqualTo(l.Pts[l.Pts.Count - 1])) { l.Pts.RemoveAt(l.Pts.Count - 1); }
            loops.Add(l);
        }
        public void RemoveLoopAt(int loopIndex)
        {
            if (loopIndex < 0 || loopIndex >= loops.Count) throw new AcException(ErrorStatus.InvalidIndex);
            loops.RemoveAt(loopIndex);
        }
        /// <summary>No pattern lines are made: the hatch is kept as its loops.</summary>
        public void EvaluateHatch(bool underEstimateNumLines) { }
        internal override List<Seg> PlanSegs() { return loops.SelectMany(l => l.Segs(elevation)).ToList(); }
        internal override void Transform(Matrix3d m)
        {
            foreach (var l in loops) l.Transform(m);
            elevation = m.Apply(new Point3d(0, 0, elevation)).Z;
        }
        internal override void CopyDeep() { loops = loops.Select(l => l.Copy()).ToList(); }
    }

    /// <summary>Faces in plan, each an outer loop followed by its holes (arcs kept as straight pieces).</summary>
    public class Region : Entity
    {
        internal List<List<Loop>> faces = new List<List<Loop>>();
        internal double elevation;
        internal Region() { }
        public bool IsNull { get { return faces.Count == 0; } }

        /// <summary>One region per closed curve, and one per chain of open curves that closes.</summary>
        public static DBObjectCollection CreateFromCurves(DBObjectCollection curveSegments)
        {
            var res = new DBObjectCollection();
            var open = new List<Seg>();
            foreach (DBObject o in curveSegments)
            {
                Curve c = o as Curve;
                if (c == null) continue;
                var segs = c.PlanSegs();
                if (segs.Count == 0) continue;
                if (c.Closed) res.Add(Make(c, segs));
                else open.AddRange(segs);
            }
            while (open.Count > 0)
            {
                var chain = new List<Seg> { open[0] };
                open.RemoveAt(0);
                bool grew = true;
                while (grew && !chain[chain.Count - 1].B.To2d().IsEqualTo(chain[0].A.To2d()))
                {
                    grew = false;
                    Point2d end = chain[chain.Count - 1].B.To2d();
                    for (int i = 0; i < open.Count; i++)
                    {
                        Seg s = open[i];
                        if (s.A.To2d().GetDistanceTo(end) < 1e-8) { chain.Add(s); }
                        else if (s.B.To2d().GetDistanceTo(end) < 1e-8) { chain.Add(s.Arc ? Seg.ArcOf(s.Cx, s.Cy, s.A.Z, s.R, s.A0 + s.Sw, -s.Sw) : Seg.Line(s.B, s.A)); }
                        else continue;
                        open.RemoveAt(i); grew = true; break;
                    }
                }
                if (chain.Count > 1 && chain[chain.Count - 1].B.To2d().GetDistanceTo(chain[0].A.To2d()) < 1e-8)
                    res.Add(Make(null, chain));
            }
            if (res.Count == 0) throw new AcException(ErrorStatus.InvalidInput);
            return res;
        }
        static Region Make(Entity from, List<Seg> segs)
        {
            var r = new Region();
            if (from != null) from.Props(r);
            var l = Loop.FromSegs(segs).Flat();
            if (l.Area() < 0) { l.Pts.Reverse(); }
            r.faces.Add(new List<Loop> { l });
            r.elevation = segs[0].A.Z;
            return r;
        }
        internal double Area { get { return faces.Sum(f => Math.Abs(f[0].Area()) - f.Skip(1).Sum(h => Math.Abs(h.Area()))); } }

        /// <summary>Plan booleans by clipping: intersection clips by the convex one of the two outlines
        /// (as a grid square is); subtraction keeps each face with the overlap as a hole (or drops it when
        /// covered); union keeps both sets of faces. The argument region is emptied, as the host does.</summary>
        public void BooleanOperation(BooleanOperationType operation, Region otherRegion)
        {
            var other = otherRegion.faces;
            otherRegion.faces = new List<List<Loop>>();
            if (operation == BooleanOperationType.BoolUnite) { faces.AddRange(other); return; }
            var res = new List<List<Loop>>();
            foreach (var f in faces)
                foreach (var g in other.Count == 0 ? new List<List<Loop>> { null } : other)
                {
                    if (g == null) { if (operation == BooleanOperationType.BoolSubtract) res.Add(f); continue; }
                    Loop inter = Clip(f[0], g[0]);
                    if (operation == BooleanOperationType.BoolIntersect)
                    {
                        if (inter == null) continue;
                        var face = new List<Loop> { inter };
                        foreach (var h in f.Skip(1).Concat(g.Skip(1))) { var hc = Clip(h, inter); if (hc != null) face.Add(hc); }
                        res.Add(face);
                    }
                    else
                    {
                        if (inter == null) { res.Add(f); continue; }
                        if (Math.Abs(inter.Area()) >= Math.Abs(f[0].Area()) * (1 - 1e-9)) continue;
                        var face = new List<Loop>(f) { inter };
                        res.Add(face);
                    }
                }
            faces = res;
        }
        static bool Convex(Loop l)
        {
            int n = l.Pts.Count, sign = 0;
            for (int i = 0; i < n; i++)
            {
                Point2d a = l.Pts[i], b = l.Pts[(i + 1) % n], c = l.Pts[(i + 2) % n];
                double cr = (b.X - a.X) * (c.Y - b.Y) - (b.Y - a.Y) * (c.X - b.X);
                if (Math.Abs(cr) < 1e-12) continue;
                int s = Math.Sign(cr);
                if (sign == 0) sign = s; else if (s != sign) return false;
            }
            return true;
        }
        /// <summary>Common part of two outlines (Sutherland–Hodgman against the convex one), null when none.</summary>
        static Loop Clip(Loop a, Loop b)
        {
            Loop subject = a, clip = b;
            if (!Convex(b) && Convex(a)) { subject = b; clip = a; }
            var pts = subject.Flat().Pts;
            var cp = clip.Flat().Pts;
            if (clip.Area() < 0) cp.Reverse();
            for (int i = 0; i < cp.Count && pts.Count > 0; i++)
            {
                Point2d c1 = cp[i], c2 = cp[(i + 1) % cp.Count];
                Func<Point2d, double> side = p => (c2.X - c1.X) * (p.Y - c1.Y) - (c2.Y - c1.Y) * (p.X - c1.X);
                var input = pts; pts = new List<Point2d>();
                for (int j = 0; j < input.Count; j++)
                {
                    Point2d p = input[j], q = input[(j + 1) % input.Count];
                    double sp = side(p), sq = side(q);
                    if (sp >= 0) pts.Add(p);
                    if ((sp >= 0) != (sq >= 0))
                    {
                        double t = sp / (sp - sq);
                        pts.Add(new Point2d(p.X + t * (q.X - p.X), p.Y + t * (q.Y - p.Y)));
                    }
                }
            }
            var r = new Loop();
            foreach (var p in pts) if (r.Pts.Count == 0 || !r.Pts[r.Pts.Count - 1].IsEqualTo(p)) { r.Pts.Add(p); r.Bulges.Add(0); }
            if (r.Pts.Count > 1 && r.Pts[0].IsEqualTo(r.Pts[r.Pts.Count - 1])) { r.Pts.RemoveAt(r.Pts.Count - 1); r.Bulges.RemoveAt(0); }
            return r.Pts.Count < 3 || Math.Abs(r.Area()) < 1e-12 ? null : r;
        }
        internal override List<Seg> PlanSegs() { return faces.SelectMany(f => f.SelectMany(l => l.Segs(elevation))).ToList(); }
        internal override void Transform(Matrix3d m)
        {
            foreach (var f in faces) foreach (var l in f) l.Transform(m);
            elevation = m.Apply(new Point3d(0, 0, elevation)).Z;
        }
        internal override void CopyDeep() { faces = faces.Select(f => f.Select(l => l.Copy()).ToList()).ToList(); }
    }

    // ---------------------------------------------------------------- solids

    public sealed class SweepOptions { internal SweepOptionsAlignOption align; internal SweepOptions() { } }
    public sealed class SweepOptionsBuilder
    {
        public SweepOptionsBuilder() { }
        public SweepOptionsAlignOption Align { get; set; }
        public SweepOptions ToSweepOptions() { return new SweepOptions { align = Align }; }
    }
    public sealed class LoftOptions { internal bool ruled; internal LoftOptions() { } }
    public sealed class LoftOptionsBuilder
    {
        public LoftOptionsBuilder() { }
        public bool Ruled { get; set; }
        public LoftOptions ToLoftOptions() { return new LoftOptions { ruled = Ruled }; }
    }

    /// <summary>A primitive (box, frustum, wedge, or the box of a swept/lofted shape) placed by a matrix,
    /// with the solids combined into it and the planes it was sliced by.</summary>
    internal sealed class SolidNode
    {
        internal string Kind;
        internal double[] P;
        internal Matrix3d M;
        internal List<Tuple<BooleanOperationType, SolidNode>> Ops = new List<Tuple<BooleanOperationType, SolidNode>>();
        internal List<Tuple<Point3d, Vector3d>> Slices = new List<Tuple<Point3d, Vector3d>>();
        internal SolidNode Copy()
        {
            return new SolidNode
            {
                Kind = Kind, P = (double[])P.Clone(), M = M,
                Ops = Ops.Select(o => Tuple.Create(o.Item1, o.Item2.Copy())).ToList(),
                Slices = new List<Tuple<Point3d, Vector3d>>(Slices)
            };
        }
        internal void Transform(Matrix3d m)
        {
            M = m.Mul(M);
            foreach (var o in Ops) o.Item2.Transform(m);
            Slices = Slices.Select(s => Tuple.Create(m.Apply(s.Item1), m.Apply(s.Item2))).ToList();
        }
        Box Local()
        {
            var b = new Box();
            switch (Kind)
            {
                case "box":
                case "wedge":
                    b.Add(new Point3d(-P[0] / 2, -P[1] / 2, -P[2] / 2)); b.Add(new Point3d(P[0] / 2, P[1] / 2, P[2] / 2)); break;
                case "frustum":
                    double rx = Math.Max(P[1], P[3]), ry = Math.Max(P[2], P[1] == 0 ? P[3] : P[3] * P[2] / P[1]);
                    b.Add(new Point3d(-rx, -ry, -P[0] / 2)); b.Add(new Point3d(rx, ry, P[0] / 2)); break;
                default:
                    b.Add(new Point3d(P[0], P[1], P[2])); b.Add(new Point3d(P[3], P[4], P[5])); break;
            }
            return b;
        }
        internal Box Bounds()
        {
            Box b = Local().Transformed(M);
            foreach (var o in Ops)
            {
                if (o.Item1 == BooleanOperationType.BoolUnite) b.Add(o.Item2.Bounds());
                else if (o.Item1 == BooleanOperationType.BoolIntersect) b = Box.Intersect(b, o.Item2.Bounds());
            }
            foreach (var s in Slices) b = b.Clip(s.Item1, s.Item2);
            return b;
        }
    }

    public class Solid3d : Entity
    {
        internal SolidNode node;
        public Solid3d() { }
        void Set(string kind, params double[] p) { node = new SolidNode { Kind = kind, P = p }; }
        public void CreateBox(double xLen, double yLen, double zLen) { Set("box", xLen, yLen, zLen); }
        public void CreateFrustum(double height, double xRadius, double yRadius, double topXRadius) { Set("frustum", height, xRadius, yRadius, topXRadius); }
        public void CreateWedge(double xLen, double yLen, double zLen) { Set("wedge", xLen, yLen, zLen); }
        /// <summary>Kept as the box of the path widened by the profile's half size.</summary>
        public void CreateSweptSolid(Entity sweepEntity, Entity pathEntity, SweepOptions sweepOptions)
        {
            Box prof = sweepEntity.Bounds(), path = pathEntity.Bounds();
            double r = prof.Empty ? 0 : Math.Max(prof.X1 - prof.X0, Math.Max(prof.Y1 - prof.Y0, prof.Z1 - prof.Z0)) / 2;
            if (path.Empty) throw new AcException(ErrorStatus.InvalidInput);
            Set("swept", path.X0 - r, path.Y0 - r, path.Z0 - r, path.X1 + r, path.Y1 + r, path.Z1 + r);
        }
        /// <summary>Kept as the box of the cross sections, guides and path.</summary>
        public void CreateLoftedSolid(Entity[] crossSectionCurves, Entity[] guideCurves, Entity pathCurve, LoftOptions options)
        {
            var b = new Box();
            foreach (var e in crossSectionCurves.Concat(guideCurves ?? new Entity[0])) b.Add(e.Bounds());
            if (pathCurve != null) b.Add(pathCurve.Bounds());
            if (b.Empty) throw new AcException(ErrorStatus.InvalidInput);
            Set("lofted", b.X0, b.Y0, b.Z0, b.X1, b.Y1, b.Z1);
        }
        /// <summary>The solid is combined with the other, which is left empty.</summary>
        public void BooleanOperation(BooleanOperationType operation, Solid3d solid)
        {
            var other = solid.node;
            solid.node = null;
            if (other == null) return;
            if (node == null) { if (operation == BooleanOperationType.BoolUnite) node = other; return; }
            node.Ops.Add(Tuple.Create(operation, other));
        }
        /// <summary>Keeps the part on the side the plane's normal points to.</summary>
        public void Slice(Plane plane)
        {
            if (node == null) throw new AcException(ErrorStatus.InvalidInput);
            node.Slices.Add(Tuple.Create(plane.origin, plane.Normal));
        }
        internal override void Transform(Matrix3d m) { if (node != null) node.Transform(m); }
        internal override Box Bounds() { return node == null ? new Box() : node.Bounds(); }
        internal override void CopyDeep() { if (node != null) node = node.Copy(); }
    }

    // ---------------------------------------------------------------- block references and tables

    public class AttributeCollection : IEnumerable
    {
        readonly BlockReference owner;
        internal AttributeCollection(BlockReference o) { owner = o; }
        public IEnumerator GetEnumerator()
        {
            foreach (var a in owner.attributes.ToList()) if (!a.erased) yield return new ObjectId(a);
        }
        public ObjectId AppendAttribute(AttributeReference attributeToAdd)
        {
            owner.attributes.Add(attributeToAdd);
            attributeToAdd.owner = owner;
            if (owner.db != null) owner.db.Register(attributeToAdd);
            return new ObjectId(attributeToAdd);
        }
    }

    public class BlockReference : Entity
    {
        internal BlockTableRecord btr;
        internal Point3d position;
        internal double rotation;
        internal Scale3d scale = new Scale3d(1, 1, 1);
        internal Vector3d normal = Vector3d.ZAxis;
        internal Matrix3d extra;                 // transforms out of plan, applied last
        internal List<AttributeReference> attributes = new List<AttributeReference>();

        internal BlockReference() { }
        public BlockReference(Point3d position, ObjectId blockTableRecord) { this.position = position; btr = blockTableRecord.obj as BlockTableRecord; }
        public Point3d Position { get { return extra.Apply(position); } set { position = value; } }
        public double Rotation { get { return rotation; } set { rotation = value; } }
        public Scale3d ScaleFactors { get { return scale; } set { if (value.x == 0 || value.y == 0 || value.z == 0) throw new AcException(ErrorStatus.InvalidInput); scale = value; } }
        public Vector3d Normal { get { return normal; } set { normal = value; } }
        public string Name { get { return btr == null ? "" : btr.name; } }
        /// <summary>
        /// Always false here, so DynamicBlockTableRecord always gives the reference's own record.
        /// The host reports true for a reference to a dynamic block and then gives the dynamic
        /// definition.
        /// </summary>
        public bool IsDynamicBlock { get { return false; } }
        public ObjectId BlockTableRecord { get { return btr == null ? new ObjectId() : new ObjectId(btr); } }
        public ObjectId DynamicBlockTableRecord { get { return BlockTableRecord; } }
        public AttributeCollection AttributeCollection { get { return new AttributeCollection(this); } }
        public Matrix3d BlockTransform
        {
            get
            {
                Point3d o = btr == null ? Point3d.Origin : btr.origin;
                return extra.Mul(Matrix3d.Displacement(position.GetAsVector()))
                    .Mul(Matrix3d.Rotation(rotation, Vector3d.ZAxis, Point3d.Origin))
                    .Mul(Matrix3d.Scaling3(scale.x, scale.y, scale.z))
                    .Mul(Matrix3d.Displacement(o.GetAsVector().Neg()));
            }
        }
        internal override void Transform(Matrix3d m)
        {
            if (extra.IsIdentity && m.IsPlan)
            {
                Vector3d a = m.Apply(new Vector3d(scale.x * Math.Cos(rotation), scale.x * Math.Sin(rotation), 0));
                Vector3d b = m.Apply(new Vector3d(-scale.y * Math.Sin(rotation), scale.y * Math.Cos(rotation), 0));
                double sx = Math.Sign(scale.x) * a.Length;
                double rot = scale.x >= 0 ? Math.Atan2(a.y, a.x) : Math.Atan2(-a.y, -a.x);
                double sy = b.DotProduct(new Vector3d(-Math.Sin(rot), Math.Cos(rot), 0));
                double sz = scale.z * m[2, 2];
                position = m.Apply(position);
                rotation = Seg.Norm(rot);
                scale = new Scale3d(sx, sy, sz);
            }
            else extra = m.Mul(extra);
            foreach (var at in attributes) at.Transform(m);
        }
        /// <summary>The block's entities, copied and placed as this reference places them.</summary>
        internal override IEnumerable<Entity> ExplodeParts()
        {
            if (btr == null) yield break;
            Matrix3d m = BlockTransform;
            foreach (var e in btr.entities.ToList())
            {
                if (e.erased) continue;
                var c = (Entity)e.Clone();
                c.Transform(m);
                yield return c;
            }
        }
        internal override Box Bounds()
        {
            var b = new Box();
            if (btr != null)
            {
                Matrix3d m = BlockTransform;
                foreach (var e in btr.entities) if (!e.erased && !(e is AttributeDefinition)) b.Add(e.Bounds().Transformed(m));
            }
            foreach (var a in attributes) if (!a.erased) b.Add(a.Bounds());
            return b;
        }
        internal override List<Seg> PlanSegs()
        {
            if (btr == null) return new List<Seg>();
            Matrix3d m = BlockTransform;
            return btr.entities.Where(e => !e.erased).SelectMany(e => e.PlanSegs())
                .SelectMany(s => m.IsPlan ? new[] { s } : s.Sampled(72)).Select(s => s.Transformed(m)).ToList();
        }
        internal override IEnumerable<DBObject> Owned() { return attributes; }
        internal override void CopyDeep() { attributes = new List<AttributeReference>(); }
    }

    public class CellContent
    {
        internal string text = "";
        internal Color color;
        internal double rotation, height;
        internal CellContent() { }
        public string TextString { get { return text; } set { text = value ?? ""; } }
        public Color ContentColor { get { return color; } set { color = value; } }
        public double Rotation { get { return rotation; } set { rotation = value; } }
        public double TextHeight { get { return height; } set { height = value; } }
    }

    public class CellContentsCollection
    {
        internal readonly List<CellContent> items = new List<CellContent>();
        internal CellContentsCollection() { }
        public CellContent this[int index] { get { while (items.Count <= index) items.Add(new CellContent()); return items[index]; } }
        public int Add() { items.Add(new CellContent()); return items.Count - 1; }
    }

    public class CellRange
    {
        internal readonly Table table;
        internal readonly int r1, c1, r2, c2;
        internal CellRange(Table t, int r1, int c1, int r2, int c2) { table = t; this.r1 = r1; this.c1 = c1; this.r2 = r2; this.c2 = c2; }
        public static CellRange Create(Table table, int topRow, int leftColumn, int bottomRow, int rightColumn)
        {
            return new CellRange(table, topRow, leftColumn, bottomRow, rightColumn);
        }
        public Cell this[int row, int column] { get { return table.CellAt(row, column); } }
    }

    public class Cell : CellRange
    {
        internal readonly CellContentsCollection contents = new CellContentsCollection();
        internal CellAlignment alignment = CellAlignment.MiddleCenter;
        internal Cell(Table t, int r, int c) : base(t, r, c, r, c) { }
        public CellContentsCollection Contents { get { return contents; } }
        public CellAlignment Alignment { get { return alignment; } set { alignment = value; } }
        /// <summary>
        /// Write-only here: it stores only the value's text, formatted in the current culture, in
        /// the first content. The host's Cell.Value can also be read back and keeps the value's own
        /// type.
        /// </summary>
        public object Value { set { contents[0].text = value == null ? "" : Convert.ToString(value, System.Globalization.CultureInfo.CurrentCulture); } }
        internal string Text { get { return contents.items.Count == 0 ? "" : contents.items[0].text; } }
    }

    public class Column { internal double width = 20; internal Column() { } public double Width { get { return width; } set { width = value; } } }
    public class Row { internal double height = 5; internal Row() { } public double Height { get { return height; } set { height = value; } } }

    public class ColumnsCollection
    {
        readonly Table t;
        internal ColumnsCollection(Table t) { this.t = t; }
        public Column this[int index] { get { return t.cols[index]; } }
        public int Count { get { return t.cols.Count; } }
    }
    public class RowsCollection
    {
        readonly Table t;
        internal RowsCollection(Table t) { this.t = t; }
        public Row this[int index] { get { return t.rows[index]; } }
        public int Count { get { return t.rows.Count; } }
    }

    /// <summary>Rows of cells growing downwards from Position (its top left corner).</summary>
    public class Table : BlockReference
    {
        internal List<Row> rows = new List<Row>();
        internal List<Column> cols = new List<Column>();
        internal Dictionary<long, Cell> cells = new Dictionary<long, Cell>();
        internal List<CellRange> merged = new List<CellRange>();
        internal bool headerSuppressed, titleSuppressed;
        public Table() { btr = new BlockTableRecord(); }   // its own (anonymous) block, holding no references
        internal Cell CellAt(int r, int c)
        {
            if (r < 0 || c < 0 || r >= rows.Count || c >= cols.Count) throw new AcException(ErrorStatus.InvalidIndex);
            Cell cell;
            long k = ((long)r << 32) | (uint)c;
            if (!cells.TryGetValue(k, out cell)) cells[k] = cell = new Cell(this, r, c);
            return cell;
        }
        public CellRange Cells { get { return new CellRange(this, 0, 0, rows.Count - 1, cols.Count - 1); } }
        public ColumnsCollection Columns { get { return new ColumnsCollection(this); } }
        public RowsCollection Rows { get { return new RowsCollection(this); } }
        public int NumRows { get { return rows.Count; } set { SetSize(value, cols.Count); } }
        public int NumColumns { get { return cols.Count; } set { SetSize(rows.Count, value); } }
        public void SetSize(int rows, int columns)
        {
            while (this.rows.Count < rows) this.rows.Add(new Row());
            if (this.rows.Count > rows) this.rows.RemoveRange(rows, this.rows.Count - rows);
            while (cols.Count < columns) cols.Add(new Column());
            if (cols.Count > columns) cols.RemoveRange(columns, cols.Count - columns);
            foreach (var k in cells.Keys.ToList()) if ((k >> 32) >= rows || (int)(k & 0xffffffff) >= columns) cells.Remove(k);
        }
        public void SetColumnWidth(int col, double width) { cols[col].width = width; }
        /// <summary>
        /// Only records the range: each cell keeps its own contents, and Bounds and ExplodeParts
        /// ignore the merge. The host joins the range into one cell.
        /// </summary>
        public void MergeCells(CellRange range) { merged.Add(range); }
        public bool IsHeaderSuppressed { get { return headerSuppressed; } set { headerSuppressed = value; } }
        public bool IsTitleSuppressed { get { return titleSuppressed; } set { titleSuppressed = value; } }
        internal override Box Bounds()
        {
            var b = new Box();
            if (rows.Count == 0 || cols.Count == 0) { b.Add(Position); return b; }
            TextGeo.Rect(b, Position, rotation, 0, -rows.Sum(r => r.height), cols.Sum(c => c.width), 0);
            return b;
        }
        internal override List<Seg> PlanSegs() { return new List<Seg>(); }
        /// <summary>A text for each filled cell, at the cell's lower left corner (rotation left out).</summary>
        internal override IEnumerable<Entity> ExplodeParts()
        {
            double y = 0;
            for (int r = 0; r < rows.Count; y -= rows[r++].height)
            {
                double x = 0;
                for (int c = 0; c < cols.Count; x += cols[c++].width)
                {
                    Cell cell;
                    if (cells.TryGetValue(((long)r << 32) | (uint)c, out cell) && cell.Text != "")
                        yield return Props(new DBText { Position = new Point3d(Position.X + x, Position.Y + y - rows[r].height, Position.Z), TextString = cell.Text });
                }
            }
        }
        internal override void CopyDeep()
        {
            base.CopyDeep();
            rows = rows.Select(r => new Row { height = r.height }).ToList();
            cols = cols.Select(c => new Column { width = c.width }).ToList();
            var old = cells; cells = new Dictionary<long, Cell>();
            foreach (var kv in old)
            {
                var c = new Cell(this, kv.Value.r1, kv.Value.c1) { alignment = kv.Value.alignment };
                foreach (var cc in kv.Value.contents.items) c.contents.items.Add(new CellContent { text = cc.text, color = cc.color, rotation = cc.rotation, height = cc.height });
                cells[kv.Key] = c;
            }
            merged = merged.Select(m => new CellRange(this, m.r1, m.c1, m.r2, m.c2)).ToList();
        }
    }
}
