// Stand-in for the Civil 3D API (Autodesk.Civil.ApplicationServices: the Civil document of a drawing, COGO points), written from the callers in 006 renrolia — plain in-memory behaviour for running the plug-ins; not the real library.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    /// <summary>The Civil side of a drawing: what its model space holds.</summary>
    public sealed class CivilDocument
    {
        readonly Database db;
        CivilDocument(Database database) { db = database; }

        public static CivilDocument GetCivilDocument(Database db) { return new CivilDocument(db); }

        /// <summary>The alignments of the drawing's model space, in drawing order.</summary>
        public ObjectIdCollection GetAlignmentIds()
        {
            var r = new ObjectIdCollection();
            foreach (var a in db.ModelSpaceRecord.entities.Where(e => !e.erased).OfType<Alignment>()) r.Add(a.ObjectId);
            return r;
        }

        public CogoPointCollection CogoPoints { get { return new CogoPointCollection(db); } }
    }

    public static class CivilApplication
    {
        /// <summary>The Civil document of the working drawing.</summary>
        public static CivilDocument ActiveDocument { get { return CivilDocument.GetCivilDocument(HostApplicationServices.WorkingDatabase); } }
    }

    /// <summary>The COGO points of a drawing.</summary>
    public sealed class CogoPointCollection
    {
        readonly Database db;
        internal CogoPointCollection(Database database) { db = database; }

        /// <summary>Adds a point to model space, numbered one past the highest number in use.</summary>
        public ObjectId Add(Point3d location, bool useNextPointNumSetting)
        {
            var all = db.ModelSpaceRecord.entities.Where(e => !e.erased).OfType<CogoPoint>().ToList();
            var p = new CogoPoint { location = location, number = all.Count == 0 ? 1 : all.Max(c => c.number) + 1 };
            return db.ModelSpaceRecord.AppendEntity(p);
        }
    }
}
