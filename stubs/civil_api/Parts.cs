// Stand-in for the Civil 3D API (Autodesk.Civil.DatabaseServices: features, pipe network parts), written from the callers in 006 renrolia — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using CadStandIn;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>A named Civil object. It is a curve of the host, so it lives in model space like any entity.</summary>
    public abstract class Feature : Curve, DwgText.ITextRecord
    {
        static Feature() { CivilStandIn.Records.Touch(); }

        void DwgText.ITextRecord.WriteFields(System.Text.StringBuilder s, List<string> more) { CivilStandIn.Records.Write(this, s); }

        internal string name = "";
        public string Name { get { return name; } set { name = value; } }

        /// <summary>The object of the same database with that handle, or null.</summary>
        internal DBObject ByHandle(long h)
        {
            DBObject o;
            return db != null && db.byHandle.TryGetValue(h, out o) && !o.erased ? o : null;
        }
        /// <summary>The objects of a type in this object's model space.</summary>
        internal IEnumerable<T> InModelSpace<T>() where T : Entity
        {
            if (db == null) return Enumerable.Empty<T>();
            return db.ModelSpaceRecord.entities.Where(e => !e.erased).OfType<T>();
        }
        internal static ObjectIdCollection Ids(IEnumerable<DBObject> objs)
        {
            var r = new ObjectIdCollection();
            foreach (var o in objs) r.Add(o.ObjectId);
            return r;
        }
        /// <summary>Adds a new entity to the model space of this object's database, on this object's layer.</summary>
        internal ObjectId AddToModelSpace(Entity e)
        {
            if (db == null) throw new AcException(ErrorStatus.NullObjectId);
            e.layer = layer;
            return db.ModelSpaceRecord.AppendEntity(e);
        }
    }

    /// <summary>A pipe network, known to the parts by its name.</summary>
    internal sealed class Network : DBObject { internal string Name; }

    /// <summary>A part of a pipe network (pipe or structure).</summary>
    public abstract class Part : Feature
    {
        static readonly System.Runtime.CompilerServices.ConditionalWeakTable<Database, Dictionary<string, Network>> networks =
            new System.Runtime.CompilerServices.ConditionalWeakTable<Database, Dictionary<string, Network>>();

        internal string networkName = "";
        internal List<long> views = new List<long>();

        public string NetworkName { get { return networkName; } }
        public ObjectId RefAlignmentId { get; set; }
        /// <summary>The network object of this part's database with the part's network name.</summary>
        public ObjectId NetworkId
        {
            get
            {
                if (db == null) return new ObjectId();
                var byName = networks.GetOrCreateValue(db);
                Network n;
                if (!byName.TryGetValue(networkName, out n)) { byName[networkName] = n = new Network { Name = networkName }; db.Register(n); }
                return n.ObjectId;
            }
        }
        public abstract Point3d Position { get; }
        /// <summary>The profile views this part is drawn in.</summary>
        public ObjectIdCollection GetProfileViewsDisplayingMe()
        {
            return Ids(views.Select(ByHandle).Where(o => o is ProfileView));
        }
        internal override void CopyDeep() { views = new List<long>(views); }
    }

    /// <summary>A straight pipe between two 3D points (its centre line), with an inner diameter.</summary>
    public class Pipe : Part
    {
        internal Point3d start, end;
        internal double innerDiameter;

        public Pipe() { }
        public override Point3d StartPoint { get { return start; } set { start = value; } }
        public override Point3d EndPoint { get { return end; } set { end = value; } }
        public double InnerDiameterOrWidth { get { return innerDiameter; } }
        public double Length2D { get { return Math.Sqrt((end.X - start.X) * (end.X - start.X) + (end.Y - start.Y) * (end.Y - start.Y)); } }
        /// <summary>The middle of the pipe.</summary>
        public override Point3d Position { get { return new Point3d((start.X + end.X) / 2, (start.Y + end.Y) / 2, (start.Z + end.Z) / 2); } }
        internal override List<Seg> PlanSegs() { return new List<Seg> { Seg.Line(start, end) }; }
        internal override void Transform(Matrix3d m) { start = m.Apply(start); end = m.Apply(end); }
    }

    /// <summary>A structure (well, manhole) at a point, with a diameter and the pipes connected to it.</summary>
    public class Structure : Part
    {
        internal Point3d position;
        internal double diameter;
        internal List<long> pipes = new List<long>();

        public Structure() { }
        public override Point3d Position { get { return position; } }
        public double DiameterOrWidth { get { return diameter; } }
        public int ConnectedPipesCount { get { return pipes.Count; } }
        /// <summary>The id of the i-th connected pipe (the null id if that pipe is gone).</summary>
        public ObjectId get_ConnectedPipe(int index)
        {
            if (index < 0 || index >= pipes.Count) throw new AcException(ErrorStatus.InvalidIndex);
            var p = ByHandle(pipes[index]);
            return p == null ? new ObjectId() : p.ObjectId;
        }
        /// <summary>Drawn as a circle of its diameter.</summary>
        internal override List<Seg> PlanSegs()
        {
            double r = diameter > 0 ? diameter / 2 : 0.5;
            return new List<Seg> { Seg.ArcOf(position.X, position.Y, position.Z, r, 0, 2 * Math.PI) };
        }
        internal override void Transform(Matrix3d m) { position = m.Apply(position); }
        internal override void CopyDeep() { base.CopyDeep(); pipes = new List<long>(pipes); }
    }

    /// <summary>A COGO point: a numbered point.</summary>
    public class CogoPoint : Feature
    {
        internal Point3d location;
        internal uint number;
        internal CogoPoint() { }
        internal override Box Bounds() { var b = new Box(); b.Add(location); return b; }
        internal override void Transform(Matrix3d m) { location = m.Apply(location); }
    }
}
