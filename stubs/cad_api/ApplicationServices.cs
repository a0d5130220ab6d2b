// Stand-in for the CAD host API (Autodesk.AutoCAD.ApplicationServices, .Core and .EditorInput) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using CadStandIn;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        static readonly Dictionary<string, object> vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            { "TRUSTEDPATHS", "" },
            { "VIEWDIR", new Point3d(0, 0, 1) },
            { "CLAYER", "0" },
            { "DWGNAME", "Drawing1.dwg" },
            { "DWGPREFIX", "" },
        };
        public static DocumentCollection DocumentManager { get { return DocumentCollection.Instance; } }
        public static object GetSystemVariable(string name)
        {
            object v;
            // Only the five names set up above are known, and any other name throws InvalidInput;
            // AutoCAD knows its full set of system variables.
            if (!vars.TryGetValue(name, out v)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput);
            return v;
        }
        /// <summary>
        /// Any value is stored for any of the five names, with no type check. AutoCAD rejects
        /// values of the wrong type and refuses to set read-only variables such as DWGNAME and
        /// DWGPREFIX.
        /// </summary>
        public static void SetSystemVariable(string name, object value)
        {
            if (!vars.ContainsKey(name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput);
            vars[name] = value;
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager { get { return Core.Application.DocumentManager; } }
        /// <summary>Raised when the host has nothing to do; the stand-in never raises it.</summary>
        public static event EventHandler Idle { add { } remove { } }
    }

    public sealed class DocumentCollection
    {
        internal static readonly DocumentCollection Instance = new DocumentCollection();
        DocumentCollection() { }
        internal Document active;
        public Document MdiActiveDocument { get { return active; } }
    }

    public sealed class DocumentLock : IDisposable
    {
        internal DocumentLock() { }
        /// <summary>
        /// Disposing does nothing, because LockDocument takes no lock here. In AutoCAD,
        /// LockDocument locks the document and disposing the lock releases it.
        /// </summary>
        public void Dispose() { }
    }

    public sealed class Document
    {
        readonly Database db;
        readonly Editor editor;
        readonly string name;
        internal Document(Database db, string name) { this.db = db; this.name = name; editor = new Editor(this); }
        public Database Database { get { return db; } }
        public Editor Editor { get { return editor; } }
        public string Name { get { return name; } }
        public TransactionManager TransactionManager { get { return db.TransactionManager; } }
        public DocumentLock LockDocument() { return new DocumentLock(); }
        /// <summary>The string is run after the current command, as if typed (a space or newline is Enter).</summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            // The activate, wrapUpInactiveDoc and echoCommand arguments are ignored here and only
            // the string is queued. AutoCAD uses them to decide activation, wrap-up of an inactive
            // document and echoing of the command.
            Host.Queue(command);
        }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    using Autodesk.AutoCAD.ApplicationServices;

    public enum PromptStatus { None = 5000, OK = 5100, Error = -5001, Cancel = -5002, Keyword = -5005 }

    public sealed class KeywordCollection
    {
        internal readonly List<string> items = new List<string>();
        internal KeywordCollection() { }
        public void Add(string globalName) { items.Add(globalName); }
        public string Default { get; set; }
    }

    public abstract class PromptOptions
    {
        internal readonly string message;
        readonly KeywordCollection keywords = new KeywordCollection();
        internal PromptOptions(string message) { this.message = message; }
        public KeywordCollection Keywords { get { return keywords; } }
    }
    public sealed class PromptPointOptions : PromptOptions { public PromptPointOptions(string message) : base(message) { } }
    public sealed class PromptDistanceOptions : PromptOptions { public PromptDistanceOptions(string message) : base(message) { } }
    public sealed class PromptStringOptions : PromptOptions { public PromptStringOptions(string message) : base(message) { } }
    public sealed class PromptEntityOptions : PromptOptions { public PromptEntityOptions(string message) : base(message) { } }
    public sealed class PromptKeywordOptions : PromptOptions
    {
        public PromptKeywordOptions(string message) : base(message) { }
        public bool AllowNone { get; set; }
    }

    public class PromptResult
    {
        internal PromptStatus status;
        internal string text = "";
        internal PromptResult() { }
        public PromptStatus Status { get { return status; } }
        public string StringResult { get { return text; } }
    }
    public sealed class PromptPointResult : PromptResult { internal PromptPointResult() { } internal Point3d value; public Point3d Value { get { return value; } } }
    public sealed class PromptDoubleResult : PromptResult { internal PromptDoubleResult() { } internal double value; public double Value { get { return value; } } }
    public sealed class PromptEntityResult : PromptResult { internal PromptEntityResult() { } internal ObjectId id; public ObjectId ObjectId { get { return id; } } }
    public sealed class PromptSelectionResult : PromptResult { internal PromptSelectionResult() { } internal SelectionSet value; public SelectionSet Value { get { return value; } } }

    public sealed class SelectionSet
    {
        readonly ObjectId[] ids;
        internal SelectionSet(ObjectId[] ids) { this.ids = ids; }
        public ObjectId[] GetObjectIds() { return (ObjectId[])ids.Clone(); }
    }

    /// <summary>Prompts are answered by the host's input (see CadStandIn.Host): one line per prompt.</summary>
    public sealed class Editor
    {
        readonly Document doc;
        internal Editor(Document d) { doc = d; }
        public Matrix3d CurrentUserCoordinateSystem { get; set; }

        /// <summary>Asks and sorts out the generic answers; returns null when the kind's parser must look at the text.</summary>
        static T Ask<T>(PromptOptions o, string hint, out string answer, T r) where T : PromptResult
        {
            string msg = o.message.Trim('\n', '\r', ' ');
            if (o.Keywords.items.Count > 0)
                msg += " [" + string.Join("/", o.Keywords.items) + "]" + (o.Keywords.Default != null ? " <" + o.Keywords.Default + ">" : "");
            answer = Host.Ask(msg, hint);
            if (answer == null || answer.Trim().Equals("*cancel*", StringComparison.OrdinalIgnoreCase)) { r.status = PromptStatus.Cancel; return r; }
            answer = answer.Trim();
            if (answer.Length == 0)
            {
                if (o.Keywords.Default != null) { r.status = o is PromptKeywordOptions ? PromptStatus.OK : PromptStatus.Keyword; r.text = o.Keywords.Default; }
                else r.status = PromptStatus.None;
                return r;
            }
            string a = answer;
            var kw = o.Keywords.items.Where(k => k.Equals(a, StringComparison.OrdinalIgnoreCase)).ToList();
            if (kw.Count == 0) kw = o.Keywords.items.Where(k => k.StartsWith(a, StringComparison.OrdinalIgnoreCase)).ToList();
            if (kw.Count == 1) { r.status = o is PromptKeywordOptions ? PromptStatus.OK : PromptStatus.Keyword; r.text = kw[0]; return r; }
            return null;
        }
        static bool Num(string s, out double d) { return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d); }

        // An answer that doesn't fit is refused with the host's message and the prompt is asked again.
        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            while (true)
            {
                string a;
                var r = Ask(options, "point x,y[,z]", out a, new PromptPointResult());
                if (r != null) return r;
                var p = a.Split(',');
                double x, y, z = 0;
                if ((p.Length == 2 || p.Length == 3) && Num(p[0], out x) && Num(p[1], out y) && (p.Length == 2 || Num(p[2], out z)))
                    return new PromptPointResult { status = PromptStatus.OK, value = new Point3d(x, y, z) };
                Host.Say("Point or option keyword required.");
            }
        }
        public PromptDoubleResult GetDistance(PromptDistanceOptions options)
        {
            while (true)
            {
                string a;
                var r = Ask(options, "distance", out a, new PromptDoubleResult());
                if (r != null) return r;
                double d;
                if (Num(a, out d)) return new PromptDoubleResult { status = PromptStatus.OK, value = d };
                Host.Say("Requires numeric distance or two points.");
            }
        }
        public PromptResult GetString(PromptStringOptions options)
        {
            string a;
            var r = Ask(options, "string", out a, new PromptResult());
            if (r != null)
            {
                if (r.status == PromptStatus.None) r.status = PromptStatus.OK;
                return r;
            }
            return new PromptResult { status = PromptStatus.OK, text = a };
        }
        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            while (true)
            {
                string a;
                var r = Ask(options, "keyword", out a, new PromptResult());
                if (r != null && (r.status != PromptStatus.None || options.AllowNone)) return r;
                Host.Say("Invalid option keyword.");
            }
        }
        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            while (true)
            {
                string a;
                var r = Ask(options, "entity #handle", out a, new PromptEntityResult());
                if (r != null) return r;
                var ids = Pick(a.Split(' ')[0]);
                if (ids.Count == 1) return new PromptEntityResult { status = PromptStatus.OK, id = ids[0] };
                Host.Say("*Invalid selection*");
            }
        }
        public PromptSelectionResult GetSelection()
        {
            string answer = Host.Ask("Select objects:", "#handle ... | all");
            var r = new PromptSelectionResult();
            if (answer == null || answer.Trim().Equals("*cancel*", StringComparison.OrdinalIgnoreCase)) { r.status = PromptStatus.Cancel; return r; }
            var ids = new List<ObjectId>();
            foreach (var w in answer.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (w.Equals("all", StringComparison.OrdinalIgnoreCase)) ids.AddRange(AllIds());
                else ids.AddRange(Pick(w));
            }
            ids = ids.Distinct().ToList();
            r.status = ids.Count > 0 ? PromptStatus.OK : PromptStatus.Error;
            r.value = ids.Count > 0 ? new SelectionSet(ids.ToArray()) : null;
            return r;
        }
        public PromptSelectionResult SelectAll()
        {
            var ids = AllIds();
            return new PromptSelectionResult { status = ids.Count > 0 ? PromptStatus.OK : PromptStatus.Error, value = ids.Count > 0 ? new SelectionSet(ids.ToArray()) : null };
        }
        List<ObjectId> AllIds()
        {
            return doc.Database.ModelSpaceRecord.entities.Where(e => !e.erased).Select(e => e.ObjectId).ToList();
        }
        /// <summary>An entity of the current drawing by its handle, written #2A (or 2A).</summary>
        List<ObjectId> Pick(string w)
        {
            var r = new List<ObjectId>();
            long h;
            if (long.TryParse(w.TrimStart('#'), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out h))
                try
                {
                    var id = doc.Database.GetObjectId(false, new Handle(h), 0);
                    if (id.obj is Entity && !id.obj.erased) r.Add(id);
                }
                catch (Autodesk.AutoCAD.Runtime.Exception) { }
            return r;
        }
    }
}
