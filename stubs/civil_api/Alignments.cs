// Stand-in for the Civil 3D API (Autodesk.Civil.DatabaseServices: alignments, profiles, profile views), written from the callers in 006 renrolia — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using CadStandIn;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;

namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentSubEntityType { Line = 1 }

    public class AlignmentSubEntity
    {
        internal AlignmentSubEntity() { }
        public AlignmentSubEntityType SubEntityType { get { return AlignmentSubEntityType.Line; } }
    }

    /// <summary>A straight piece of an alignment, with its stations.</summary>
    public class AlignmentSubEntityLine : AlignmentSubEntity
    {
        internal Point2d start, end;
        internal double startStation;
        internal AlignmentSubEntityLine() { }
        public Point2d StartPoint { get { return start; } }
        public Point2d EndPoint { get { return end; } }
        public double StartStation { get { return startStation; } }
        public double EndStation { get { return startStation + start.GetDistanceTo(end); } }
    }

    /// <summary>One element of an alignment: here always one line.</summary>
    public class AlignmentEntity
    {
        readonly AlignmentSubEntity[] subs;
        internal AlignmentEntity(params AlignmentSubEntity[] s) { subs = s; }
        public int SubEntityCount { get { return subs.Length; } }
        public AlignmentSubEntity this[int index]
        {
            get { if (index < 0 || index >= subs.Length) throw new AcException(ErrorStatus.InvalidIndex); return subs[index]; }
        }
    }

    public class AlignmentEntityCollection : IEnumerable
    {
        internal readonly List<AlignmentEntity> items = new List<AlignmentEntity>();
        internal AlignmentEntityCollection() { }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>A horizontal alignment made of straight lines through its points; stations run from the start station along it.</summary>
    public class Alignment : Feature
    {
        internal List<Point2d> pts = new List<Point2d>();
        internal double startStation;

        public Alignment() { }

        public AlignmentEntityCollection Entities
        {
            get
            {
                var c = new AlignmentEntityCollection();
                double st = startStation;
                for (int i = 0; i + 1 < pts.Count; i++)
                {
                    c.items.Add(new AlignmentEntity(new AlignmentSubEntityLine { start = pts[i], end = pts[i + 1], startStation = st }));
                    st += pts[i].GetDistanceTo(pts[i + 1]);
                }
                return c;
            }
        }
        public ObjectIdCollection GetProfileIds() { return Ids(InModelSpace<Profile>().Where(p => p.alignment == handle)); }
        public ObjectIdCollection GetProfileViewIds() { return Ids(InModelSpace<ProfileView>().Where(p => p.alignment == handle)); }

        /// <summary>Adds a polyline through the alignment's points to model space and gives its id.</summary>
        public ObjectId GetPolyline()
        {
            var pl = new Polyline();
            for (int i = 0; i < pts.Count; i++) pl.AddVertexAt(i, pts[i], 0, 0, 0);
            return AddToModelSpace(pl);
        }

        /// <summary>Station and offset (right of the direction positive) of the foot of the perpendicular from the point;
        /// a point whose foot falls before the start or past the end is not on the alignment and throws.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            double run = startStation, best = double.MaxValue;
            bool found = false;
            for (int i = 0; i + 1 < pts.Count; i++)
            {
                Point2d a = pts[i], b = pts[i + 1];
                double dx = b.X - a.X, dy = b.Y - a.Y, len = Math.Sqrt(dx * dx + dy * dy);
                if (len > 0)
                {
                    double t = ((easting - a.X) * dx + (northing - a.Y) * dy) / (len * len);
                    if (t >= -1e-9 && t <= 1 + 1e-9)
                    {
                        double side = ((easting - a.X) * dy - (northing - a.Y) * dx) / len;
                        if (Math.Abs(side) < best) { best = Math.Abs(side); station = run + t * len; offset = side; found = true; }
                    }
                }
                run += len;
            }
            if (!found) throw new AcException(ErrorStatus.InvalidInput);
        }

        internal double EndStation
        {
            get { double s = startStation; for (int i = 0; i + 1 < pts.Count; i++) s += pts[i].GetDistanceTo(pts[i + 1]); return s; }
        }
        internal override List<Seg> PlanSegs()
        {
            var r = new List<Seg>();
            for (int i = 0; i + 1 < pts.Count; i++) r.Add(Seg.Line(new Point3d(pts[i].X, pts[i].Y, 0), new Point3d(pts[i + 1].X, pts[i + 1].Y, 0)));
            return r;
        }
        internal override void Transform(Matrix3d m)
        {
            pts = pts.Select(p => { var q = m.Apply(new Point3d(p.X, p.Y, 0)); return new Point2d(q.X, q.Y); }).ToList();
        }
        internal override void CopyDeep() { pts = new List<Point2d>(pts); }
    }

    /// <summary>A profile of an alignment (known by its name).</summary>
    public class Profile : Feature
    {
        internal long alignment;
        public Profile() { }
        internal override void Transform(Matrix3d m) { }
    }

    /// <summary>A profile view: a grid at Location whose X runs with the station and Y with the elevation times the vertical scale.</summary>
    public class ProfileView : Feature
    {
        internal long alignment;
        internal Point3d location;
        internal double staStart = double.NaN, staEnd = double.NaN, elevMin, elevMax = 10, vscale = 1;
        public ProfileView() { }

        public Point3d Location { get { return location; } }
        public ObjectId AlignmentId { get { var a = ByHandle(alignment); return a == null ? new ObjectId() : a.ObjectId; } }

        /// <summary>Drawing point of a station and an elevation; a station outside the view throws.</summary>
        public void FindXYAtStationAndElevation(double station, double elevation, ref double x, ref double y)
        {
            if (station < From - 1e-9 || station > To + 1e-9) throw new AcException(ErrorStatus.InvalidInput);
            x = location.X + (station - From);
            y = location.Y + (elevation - elevMin) * vscale;
        }
        /// <summary>First and last station of the view: those given, else the alignment's.</summary>
        internal double From { get { var a = ByHandle(alignment) as Alignment; return !double.IsNaN(staStart) ? staStart : a == null ? 0 : a.startStation; } }
        internal double To { get { var a = ByHandle(alignment) as Alignment; return !double.IsNaN(staEnd) ? staEnd : a == null ? From : a.EndStation; } }
        /// <summary>The grid's outline.</summary>
        internal override List<Seg> PlanSegs()
        {
            double w = To - From, h = (elevMax - elevMin) * vscale;
            var c = new[] { location, new Point3d(location.X + w, location.Y, 0), new Point3d(location.X + w, location.Y + h, 0), new Point3d(location.X, location.Y + h, 0) };
            return Enumerable.Range(0, 4).Select(i => Seg.Line(c[i], c[(i + 1) % 4])).ToList();
        }
        internal override void Transform(Matrix3d m) { location = m.Apply(location); }
    }

    /// <summary>How a network part is drawn in a profile view.</summary>
    public class ProfileViewPart : Feature
    {
        internal ObjectId modelPart;
        internal ProfileViewPart() { }
        public ObjectId ModelPartId { get { return modelPart; } }
        internal override void Transform(Matrix3d m) { }
    }
}
