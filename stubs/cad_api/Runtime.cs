// Stand-in for the CAD host API (Autodesk.AutoCAD.Runtime, .Colors, .GraphicsInterface, .BoundaryRepresentation and the namespaces only imported) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("cad_runner")]
[assembly: InternalsVisibleTo("civil_api")]

namespace Autodesk.AutoCAD.Runtime
{
    public abstract class DisposableWrapper : IDisposable
    {
        bool disposed;
        /// <summary>Marks the wrapper disposed; the in-memory object itself stays usable.</summary>
        public void Dispose() { disposed = true; }
        public bool IsDisposed { get { return disposed; } }
    }

    public abstract class RXObject : DisposableWrapper, ICloneable
    {
        public virtual object Clone() { return MemberwiseClone(); }
        public RXClass GetRXClass() { return GetClass(GetType()); }
        public static RXClass GetClass(Type t) { return RXClass.For(t); }
    }

    public sealed class RXClass : RXObject
    {
        static readonly Dictionary<Type, RXClass> cache = new Dictionary<Type, RXClass>();
        /// <summary>DXF names by type; a plug-in assembly's own types (Civil stand-in) may add theirs.</summary>
        internal static readonly Dictionary<Type, string> Names = new Dictionary<Type, string>();
        readonly Type type;
        RXClass(Type t) { type = t; }
        static RXClass()
        {
            string[] pairs = {
                "Line:LINE", "Circle:CIRCLE", "Arc:ARC", "Ellipse:ELLIPSE", "Spline:SPLINE", "Polyline:LWPOLYLINE",
                "Polyline2d:POLYLINE", "Polyline3d:POLYLINE", "PolyFaceMesh:POLYLINE", "PolylineVertex3d:VERTEX",
                "DBText:TEXT", "AttributeDefinition:ATTDEF", "AttributeReference:ATTRIB", "MText:MTEXT", "MLeader:MULTILEADER",
                "BlockReference:INSERT", "Table:ACAD_TABLE", "Hatch:HATCH", "Region:REGION", "Solid3d:3DSOLID", "Face:3DFACE",
                "AlignedDimension:DIMENSION", "DBPoint:POINT", "Group:GROUP", "DBDictionary:DICTIONARY", "Xrecord:XRECORD",
                "BlockTableRecord:BLOCK_RECORD", "LayerTableRecord:LAYER", "TextStyleTableRecord:STYLE",
                "RegAppTableRecord:APPID", "DimStyleTableRecord:DIMSTYLE" };
            foreach (var p in pairs)
            {
                var kv = p.Split(':');
                Names[typeof(Autodesk.AutoCAD.DatabaseServices.Entity).Assembly.GetType("Autodesk.AutoCAD.DatabaseServices." + kv[0], true)] = kv[1];
            }
        }
        internal static RXClass For(Type t)
        {
            lock (cache)
            {
                RXClass c;
                if (!cache.TryGetValue(t, out c)) cache[t] = c = new RXClass(t);
                return c;
            }
        }
        public string DxfName
        {
            get
            {
                for (Type t = type; t != null; t = t.BaseType)
                {
                    string n;
                    if (Names.TryGetValue(t, out n)) return n;
                }
                return type.Name.ToUpperInvariant();
            }
        }
        public override object Clone() { return this; }
    }

    public enum ErrorStatus
    {
        WrongObjectType = 5,
        // Codes the stand-in itself reports when a call can't be done.
        InvalidInput = 3,
        NotApplicable = 4,
        InvalidIndex = 6,
        KeyNotFound = 28,
        DuplicateKey = 29,
        NullObjectId = 51,
        WasErased = 91,
        DuplicateRecordName = 144,
        InvalidExtents = 186,
        UnknownHandle = 225,
        FileNotFound = 303,
        NotImplementedYet = 9,
    }

    public class Exception : System.Exception
    {
        /// <summary>
        /// The status is internal here, while the real exception exposes it through a public
        /// ErrorStatus property, so plug-in code can't read the code from this stub.
        /// </summary>
        internal readonly ErrorStatus Status;
        public Exception(ErrorStatus status) : base("e" + status) { Status = status; }
    }

    /// <summary>
    /// Only Modal and UsePickSet exist here; the real enum has many more flags, such as Transparent
    /// and Session.
    /// </summary>
    [Flags]
    public enum CommandFlags { Modal = 0, UsePickSet = 2 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        /// <summary>
        /// Only the global-name constructors exist here; the real attribute also has overloads
        /// taking a group name, a localized name id, flags and more.
        /// </summary>
        internal readonly string GlobalName;
        internal readonly CommandFlags Flags;
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) { GlobalName = globalName; Flags = flags; }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class ExtensionApplicationAttribute : Attribute
    {
        internal readonly Type Type;
        public ExtensionApplicationAttribute(Type type) { Type = type; }
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByBlock = 193, ByLayer = 192, ByColor = 194, ByAci = 195 }

    public sealed class Color
    {
        /// <summary>
        /// Method, index and RGB are internal here, while the real Color exposes them as public
        /// ColorMethod, ColorIndex, Red, Green and Blue.
        /// </summary>
        internal readonly ColorMethod Method;
        internal readonly short Index;
        internal readonly byte R, G, B;
        Color(ColorMethod m, short i, byte r, byte g, byte b) { Method = m; Index = i; R = r; G = g; B = b; }
        public static Color FromColorIndex(ColorMethod method, short index)
        {
            if (method == ColorMethod.ByLayer) index = 256;
            if (method == ColorMethod.ByBlock) index = 0;
            return new Color(method, index, 0, 0, 0);
        }
        public static Color FromRgb(byte r, byte g, byte b) { return new Color(ColorMethod.ByColor, 256, r, g, b); }
        public override string ToString() { return Method == ColorMethod.ByColor ? R + "," + G + "," + B : Index.ToString(); }
    }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public abstract class Drawable : Autodesk.AutoCAD.Runtime.RXObject { }
    public abstract class WorldDraw : Autodesk.AutoCAD.Runtime.RXObject { }
    /// <summary>Nothing is drawn here: the stand-in has no display, so no overrule is ever called.</summary>
    public abstract class DrawableOverrule : Autodesk.AutoCAD.Runtime.RXObject
    {
        public virtual bool WorldDraw(Drawable drawable, WorldDraw wd) { return true; }
    }
}

namespace Autodesk.AutoCAD.BoundaryRepresentation
{
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.Geometry;

    /// <summary>Faces, loops and vertices of a region (each loop as its polygon's vertices).</summary>
    public class Brep : IDisposable
    {
        readonly List<Face> faces = new List<Face>();
        /// <summary>
        /// Only a Region yields faces here: any other entity, a Solid3d included, gives a Brep with
        /// no faces, whereas the real Brep also walks solids and surfaces.
        /// </summary>
        public Brep(Entity entity)
        {
            Region r = entity as Region;
            if (r != null)
                foreach (var f in r.faces)
                {
                    var face = new Face();
                    foreach (var loop in f)
                    {
                        var bl = new BoundaryLoop();
                        foreach (var p in loop.Pts) bl.vertices.Add(new Vertex(new Point3d(p.X, p.Y, r.elevation)));
                        face.loops.Add(bl);
                    }
                    faces.Add(face);
                }
        }
        public IEnumerable<Face> Faces { get { return faces; } }
        public void Dispose() { }
    }
    public class Face
    {
        internal readonly List<BoundaryLoop> loops = new List<BoundaryLoop>();
        public IEnumerable<BoundaryLoop> Loops { get { return loops; } }
    }
    public class BoundaryLoop
    {
        internal readonly List<Vertex> vertices = new List<Vertex>();
        public IEnumerable<Vertex> Vertices { get { return vertices; } }
    }
    public class Vertex
    {
        readonly Point3d p;
        internal Vertex(Point3d p) { this.p = p; }
        public Point3d Point { get { return p; } }
    }
}

// Namespaces the plug-ins only import: a marker type each, so the using lines resolve.
namespace Autodesk { public static class StandInMarker { } }
namespace Autodesk.AutoCAD { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.Windows { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.Internal { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.PlottingServices { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.GraphicsSystem { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.LayerManager { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.DatabaseServices.Filters { public static class StandInMarker { } }
namespace Autodesk.AutoCAD.EditorInput.AcadCustom { public static class StandInMarker { } }
namespace Autodesk.Aec { public static class StandInMarker { } }
namespace Autodesk.Aec.Stamping { public static class StandInMarker { } }
