// Stand-in for the CAD host API (Autodesk.AutoCAD.DatabaseServices: database, ids, tables, dictionaries, transactions, XData) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1 }
    public enum DwgVersion { AC1027 = 29 }
    public enum FileOpenMode { OpenForReadAndAllShare = 3 }
    public enum DuplicateRecordCloning { Replace = 2 }
    public enum DxfCode { Text = 1 }

    public struct Handle
    {
        internal readonly long Value;
        public Handle(long value) { Value = value; }
        public override string ToString() { return Value.ToString("X"); }
    }

    /// <summary>Refers to the object itself; the null id refers to nothing.</summary>
    public struct ObjectId
    {
        internal readonly DBObject obj;
        internal ObjectId(DBObject o) { obj = o; }
        public static bool operator ==(ObjectId a, ObjectId b) { return ReferenceEquals(a.obj, b.obj); }
        public static bool operator !=(ObjectId a, ObjectId b) { return !ReferenceEquals(a.obj, b.obj); }
        public override bool Equals(object o) { return o is ObjectId && ((ObjectId)o).obj == obj; }
        public override int GetHashCode() { return obj == null ? 0 : obj.GetHashCode(); }
        public override string ToString() { return obj == null ? "(0)" : "(" + obj.handle + ")"; }
        public bool IsValid { get { return obj != null; } }
        /// <summary>A number unique to the object in this process (0 for the null id).</summary>
        public long OldId { get { return obj == null ? 0 : obj.serial; } }
        public bool IsErased { get { return obj != null && obj.erased; } }
        public bool IsEffectivelyErased
        {
            get { for (DBObject o = obj; o != null; o = o.owner) if (o.erased) return true; return false; }
        }
        public Database Database { get { return obj == null ? null : obj.db; } }
        public RXClass ObjectClass { get { return obj == null ? null : obj.GetRXClass(); } }
        public DBObject GetObject(OpenMode mode) { return Open(mode, false); }
        public DBObject Open(OpenMode mode) { return Open(mode, false); }
        public DBObject Open(OpenMode mode, bool openErased) { return Transaction.OpenObject(this, mode, openErased); }
    }

    public class ObjectIdCollection : IEnumerable
    {
        internal readonly List<ObjectId> items = new List<ObjectId>();
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) { items.AddRange(ids); }
        public int Count { get { return items.Count; } }
        public int Add(ObjectId id) { items.Add(id); return items.Count - 1; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class DBObjectCollection : DisposableWrapper, IEnumerable
    {
        internal readonly List<DBObject> items = new List<DBObject>();
        public DBObjectCollection() { }
        public int Count { get { return items.Count; } }
        public DBObject this[int i] { get { return items[i]; } }
        public int Add(DBObject o) { items.Add(o); return items.Count - 1; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public sealed class IdMapping : DisposableWrapper { public IdMapping() { } }

    public abstract class DBObject : Drawable
    {
        static long lastSerial;
        internal long serial = System.Threading.Interlocked.Increment(ref lastSerial);
        internal Database db;
        internal long handle;
        internal DBObject owner;
        internal bool erased;
        internal bool writeEnabled = true;
        internal List<TypedValue> xdata;

        public ObjectId ObjectId { get { return db == null ? new ObjectId() : new ObjectId(this); } }
        public ObjectId Id { get { return ObjectId; } }
        public Handle Handle { get { return new Handle(handle); } }
        public bool IsWriteEnabled { get { return writeEnabled; } }
        public bool IsErased { get { return erased; } }
        public void UpgradeOpen() { writeEnabled = true; }
        /// <summary>
        /// Sets the flag without checking that the object is open for write. AutoCAD throws when
        /// Erase is called on an object that is not open for write.
        /// </summary>
        public void Erase() { erased = true; }

        /// <summary>Extended data, one group per application (1001 name first). Setting replaces the groups of the
        /// applications given; a group holding only its 1001 name removes that application's data.</summary>
        public ResultBuffer XData
        {
            get { return xdata == null || xdata.Count == 0 ? null : new ResultBuffer(xdata.ToArray()); }
            set
            {
                if (value == null) return;
                var groups = Groups(xdata ?? new List<TypedValue>());
                foreach (var g in Groups(value.items))
                {
                    int at = groups.FindIndex(x => x.Key == g.Key);
                    if (at >= 0) groups.RemoveAt(at);
                    if (g.Value.Count > 1 || g.Key == "") groups.Insert(at >= 0 ? at : groups.Count, g);
                }
                xdata = groups.SelectMany(x => x.Value).ToList();
            }
        }
        static List<KeyValuePair<string, List<TypedValue>>> Groups(List<TypedValue> vals)
        {
            var r = new List<KeyValuePair<string, List<TypedValue>>>();
            foreach (var tv in vals)
            {
                if (tv.TypeCode == 1001 || r.Count == 0)
                    r.Add(new KeyValuePair<string, List<TypedValue>>(tv.TypeCode == 1001 ? Convert.ToString(tv.Value) : "", new List<TypedValue>()));
                r[r.Count - 1].Value.Add(tv);
            }
            return r;
        }

        /// <summary>A copy outside any database (no id, no handle, no owner).</summary>
        public override object Clone()
        {
            var c = (DBObject)MemberwiseClone();
            c.serial = System.Threading.Interlocked.Increment(ref lastSerial);
            c.db = null; c.handle = 0; c.owner = null; c.erased = false; c.writeEnabled = true;
            if (xdata != null) c.xdata = new List<TypedValue>(xdata);
            c.CopyDeep();
            return c;
        }
        /// <summary>Called on a fresh clone to copy what the shallow copy shares.</summary>
        internal virtual void CopyDeep() { }
        /// <summary>Objects this one owns, registered with it in a database.</summary>
        internal virtual IEnumerable<DBObject> Owned() { return Enumerable.Empty<DBObject>(); }
    }

    public struct TypedValue
    {
        internal readonly int TypeCode;
        readonly object value;
        // a text group given null holds "", as the drawing file gives it back
        public TypedValue(int typeCode, object value) { TypeCode = typeCode; this.value = value ?? (typeCode >= 1000 && typeCode <= 1009 ? "" : null); }
        public object Value { get { return value; } }
        public override string ToString() { return "(" + TypeCode + "," + value + ")"; }
    }

    public sealed class ResultBuffer : DisposableWrapper, IEnumerable
    {
        internal readonly List<TypedValue> items = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { items.AddRange(values); }
        public void Add(TypedValue value) { items.Add(value); }
        public TypedValue[] AsArray() { return items.ToArray(); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Xrecord : DBObject
    {
        internal List<TypedValue> data = new List<TypedValue>();
        public Xrecord() { }
        public ResultBuffer Data
        {
            get { return new ResultBuffer(data.ToArray()); }
            set { data = value == null ? new List<TypedValue>() : new List<TypedValue>(value.items); }
        }
        internal override void CopyDeep() { data = new List<TypedValue>(data); }
    }

    public struct DBDictionaryEntry
    {
        readonly string key; readonly ObjectId value;
        internal DBDictionaryEntry(string k, ObjectId v) { key = k; value = v; }
        public string Key { get { return key; } }
        internal ObjectId Value { get { return value; } }
    }

    /// <summary>Named entries, sorted by key, keys compared without case.</summary>
    public class DBDictionary : DBObject, IEnumerable
    {
        internal SortedDictionary<string, DBObject> entries = new SortedDictionary<string, DBObject>(StringComparer.OrdinalIgnoreCase);
        public DBDictionary() { }
        public bool Contains(string key) { DBObject o; return entries.TryGetValue(key, out o) && !o.erased; }
        public ObjectId GetAt(string key)
        {
            DBObject o;
            if (!entries.TryGetValue(key, out o) || o.erased) throw new AcException(ErrorStatus.KeyNotFound);
            return new ObjectId(o);
        }
        public ObjectId SetAt(string key, DBObject value)
        {
            entries[key] = value;
            value.owner = this;
            if (db != null) db.Register(value);
            return new ObjectId(value);
        }
        public ObjectId Remove(string key)
        {
            DBObject o;
            if (!entries.TryGetValue(key, out o)) throw new AcException(ErrorStatus.KeyNotFound);
            entries.Remove(key);
            return new ObjectId(o);
        }
        public IEnumerator<DBDictionaryEntry> GetEnumerator()
        {
            foreach (var kv in entries.ToList()) if (!kv.Value.erased) yield return new DBDictionaryEntry(kv.Key, new ObjectId(kv.Value));
        }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        internal override void CopyDeep() { entries = new SortedDictionary<string, DBObject>(StringComparer.OrdinalIgnoreCase); }
        internal override IEnumerable<DBObject> Owned() { return entries.Values; }
    }

    /// <summary>The multileader style record the MLeader style dictionary holds.</summary>
    internal sealed class MLeaderStyleRecord : DBObject { internal string Name; }

    // ---------------------------------------------------------------- symbol tables

    public abstract class SymbolTableRecord : DBObject
    {
        internal string name = "";
        public string Name { get { return name; } set { name = value; } }
    }

    public abstract class SymbolTable : DBObject, IEnumerable
    {
        internal List<SymbolTableRecord> records = new List<SymbolTableRecord>();
        internal SymbolTableRecord Find(string name)
        {
            return records.FirstOrDefault(r => !r.erased && string.Equals(r.name, name, StringComparison.OrdinalIgnoreCase));
        }
        public bool Has(string name) { return Find(name) != null; }
        public ObjectId this[string name]
        {
            get
            {
                var r = Find(name);
                if (r == null) throw new AcException(ErrorStatus.KeyNotFound);
                return new ObjectId(r);
            }
        }
        public ObjectId Add(SymbolTableRecord record)
        {
            if (Has(record.name)) throw new AcException(ErrorStatus.DuplicateRecordName);
            records.Add(record);
            record.owner = this;
            if (db != null) db.Register(record);
            return new ObjectId(record);
        }
        public IEnumerator GetEnumerator()
        {
            foreach (var r in records.ToList()) if (!r.erased) yield return new ObjectId(r);
        }
        internal override IEnumerable<DBObject> Owned() { return records; }
        internal override void CopyDeep() { records = new List<SymbolTableRecord>(); }
    }

    public sealed class BlockTable : SymbolTable { internal BlockTable() { } }
    public sealed class LayerTable : SymbolTable { internal LayerTable() { } }
    public sealed class TextStyleTable : SymbolTable { internal TextStyleTable() { } }
    public sealed class RegAppTable : SymbolTable { internal RegAppTable() { } }
    public sealed class DimStyleTable : SymbolTable { internal DimStyleTable() { } }

    public class LayerTableRecord : SymbolTableRecord
    {
        internal bool off;
        internal short colorIndex = 7;
        public LayerTableRecord() { }
        public bool IsOff { get { return off; } set { off = value; } }
    }
    public class TextStyleTableRecord : SymbolTableRecord { public TextStyleTableRecord() { } }
    public class RegAppTableRecord : SymbolTableRecord { public RegAppTableRecord() { } }
    public class DimStyleTableRecord : SymbolTableRecord { public DimStyleTableRecord() { } }

    public class BlockTableRecordEnumerator : IEnumerator
    {
        readonly BlockTableRecord btr;
        List<ObjectId> ids;
        int pos = -1;
        internal BlockTableRecordEnumerator(BlockTableRecord b) { btr = b; Reset(); }
        public void Reset() { ids = btr.entities.Where(e => !e.erased).Select(e => new ObjectId(e)).ToList(); pos = -1; }
        public bool MoveNext() { return ++pos < ids.Count; }
        public ObjectId Current { get { return ids[pos]; } }
        object IEnumerator.Current { get { return Current; } }
    }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public static string ModelSpace { get { return "*Model_Space"; } }
        internal static string PaperSpace { get { return "*Paper_Space"; } }
        internal List<Entity> entities = new List<Entity>();
        internal Geometry.Point3d origin;
        public BlockTableRecord() { }
        public ObjectId AppendEntity(Entity entity)
        {
            entities.Add(entity);
            entity.owner = this;
            if (db != null) db.Register(entity);
            return new ObjectId(entity);
        }
        public bool IsLayout { get { return name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) || name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase); } }
        public bool IsAnonymous { get { return name.StartsWith("*") && !IsLayout; } }
        public string PathName { get { return ""; } }
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity)
        {
            var r = new ObjectIdCollection();
            if (db != null)
                foreach (var b in db.AllBlocks())
                    foreach (var e in b.entities)
                        if (!e.erased && e is BlockReference && ((BlockReference)e).btr == this) r.Add(new ObjectId(e));
            return r;
        }
        public BlockTableRecordEnumerator GetEnumerator() { return new BlockTableRecordEnumerator(this); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        internal override IEnumerable<DBObject> Owned() { return entities; }
        internal override void CopyDeep()
        {
            var old = entities;
            entities = new List<Entity>();
            foreach (var e in old) if (!e.erased) { var c = (Entity)e.Clone(); c.owner = this; entities.Add(c); }
        }
    }

    public static class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) { return db.BlockTableObj[BlockTableRecord.ModelSpace]; }
    }

    // ---------------------------------------------------------------- transactions

    public class Transaction : DisposableWrapper
    {
        internal Transaction() { }
        internal static DBObject OpenObject(ObjectId id, OpenMode mode, bool openErased)
        {
            if (id.obj == null) throw new AcException(ErrorStatus.NullObjectId);
            if (id.obj.erased && !openErased) throw new AcException(ErrorStatus.WasErased);
            // Opening only records the mode in writeEnabled and returns the same object each time,
            // so nothing is locked or tracked per transaction as in AutoCAD.
            id.obj.writeEnabled = mode == OpenMode.ForWrite;
            return id.obj;
        }
        public DBObject GetObject(ObjectId id, OpenMode mode) { return OpenObject(id, mode, false); }
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) { return OpenObject(id, mode, openErased); }
        /// <summary>
        /// forceOpenOnLockedLayer is ignored here. In AutoCAD, opening an entity on a locked layer
        /// for write fails unless this argument is true.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) { return OpenObject(id, mode, openErased); }
        /// <summary>The object is already in the database (appended or set); nothing more to do.</summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { }
        /// <summary>Changes are made in place, so a commit (or its absence) changes nothing.</summary>
        public void Commit() { }
    }

    public sealed class OpenCloseTransaction : Transaction { internal OpenCloseTransaction() { } }

    public class TransactionManager
    {
        internal TransactionManager() { }
        public Transaction StartTransaction() { return new Transaction(); }
        public OpenCloseTransaction StartOpenCloseTransaction() { return new OpenCloseTransaction(); }
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) { return Transaction.OpenObject(id, mode, openErased); }
    }

    public static class HostApplicationServices
    {
        static Database working;
        /// <summary>
        /// Starts as null and stays null until something sets it. In AutoCAD it holds the active
        /// drawing's database.
        /// </summary>
        public static Database WorkingDatabase { get { return working; } set { working = value; } }
    }

    // ---------------------------------------------------------------- database

    public sealed class Database : RXObject
    {
        internal readonly Dictionary<long, DBObject> byHandle = new Dictionary<long, DBObject>();
        internal long nextHandle = 1;
        internal BlockTable BlockTableObj;
        internal LayerTable Layers;
        internal TextStyleTable TextStyles;
        internal RegAppTable RegApps;
        internal DimStyleTable DimStyles;
        internal DBDictionary Nod;
        internal DBDictionary MLeaderStyles;
        internal string FileName;
        readonly TransactionManager tm = new TransactionManager();

        public Database() : this(true, false) { }
        /// <summary>
        /// Both arguments are ignored, so every new database gets the default tables, records and
        /// dictionaries. In AutoCAD, passing buildDefaultDrawing false gives an empty database
        /// meant to be filled by ReadDwgFile.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            BuildDefaults();
        }

        internal void BuildDefaults()
        {
            byHandle.Clear();
            nextHandle = 1;
            BlockTableObj = new BlockTable(); Register(BlockTableObj);
            Layers = new LayerTable(); Register(Layers);
            TextStyles = new TextStyleTable(); Register(TextStyles);
            RegApps = new RegAppTable(); Register(RegApps);
            DimStyles = new DimStyleTable(); Register(DimStyles);
            nextHandle = 0xC;
            Nod = new DBDictionary(); Register(Nod);
            BlockTableObj.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
            BlockTableObj.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            Layers.Add(new LayerTableRecord { Name = "0" });
            TextStyles.Add(new TextStyleTableRecord { Name = "Standard" });
            RegApps.Add(new RegAppTableRecord { Name = "ACAD" });
            DimStyles.Add(new DimStyleTableRecord { Name = "Standard" });
            MLeaderStyles = new DBDictionary();
            Nod.SetAt("ACAD_MLEADERSTYLE", MLeaderStyles);
            MLeaderStyles.SetAt("Standard", new MLeaderStyleRecord { Name = "Standard" });
            nextHandle = 0x20;
        }

        /// <summary>Puts an object and all it owns into this database, giving each a handle.</summary>
        internal void Register(DBObject o)
        {
            if (o.db != this)
            {
                o.db = this;
                if (o.handle == 0 || byHandle.ContainsKey(o.handle)) o.handle = nextHandle++;
                else if (o.handle >= nextHandle) nextHandle = o.handle + 1;
                byHandle[o.handle] = o;
            }
            foreach (var c in o.Owned().ToList()) { if (c.owner == null) c.owner = o; Register(c); }
        }

        internal IEnumerable<BlockTableRecord> AllBlocks() { return BlockTableObj.records.OfType<BlockTableRecord>().Where(b => !b.erased); }
        internal BlockTableRecord ModelSpaceRecord { get { return (BlockTableRecord)BlockTableObj.Find(BlockTableRecord.ModelSpace); } }

        public TransactionManager TransactionManager { get { return tm; } }
        public ObjectId BlockTableId { get { return new ObjectId(BlockTableObj); } }
        public ObjectId LayerTableId { get { return new ObjectId(Layers); } }
        public ObjectId TextStyleTableId { get { return new ObjectId(TextStyles); } }
        public ObjectId RegAppTableId { get { return new ObjectId(RegApps); } }
        public ObjectId DimStyleTableId { get { return new ObjectId(DimStyles); } }
        public ObjectId NamedObjectsDictionaryId { get { return new ObjectId(Nod); } }
        public ObjectId MLeaderStyleDictionaryId { get { return new ObjectId(MLeaderStyles); } }
        public ObjectId CurrentSpaceId { get { return new ObjectId(ModelSpaceRecord); } }

        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            DBObject o;
            if (!byHandle.TryGetValue(objHandle.Value, out o)) throw new AcException(ErrorStatus.UnknownHandle);
            return new ObjectId(o);
        }

        /// <summary>Reads a drawing in the stand-in's text format (see CadStandIn.DwgText).</summary>
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password) { Read(fileName); }
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) { Read(fileName); }
        void Read(string fileName)
        {
            if (!File.Exists(fileName)) throw new AcException(ErrorStatus.FileNotFound);
            BuildDefaults();
            CadStandIn.DwgText.Read(this, File.ReadAllLines(fileName));
            FileName = fileName;
        }
        /// <summary>The whole file was read at once: nothing to close.</summary>
        public void CloseInput(bool closeFile) { }
        public void Save()
        {
            if (FileName == null) throw new AcException(ErrorStatus.FileNotFound);
            SaveAs(FileName, DwgVersion.AC1027);
        }
        public void SaveAs(string fileName, DwgVersion version)
        {
            File.WriteAllText(fileName, CadStandIn.DwgText.Write(this), new System.Text.UTF8Encoding(false));
            FileName = fileName;
        }

        /// <summary>Copies block definitions (and what they refer to) into another database's block table.</summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
        {
            Database dest = id.Database;
            if (dest == null) throw new AcException(ErrorStatus.NullObjectId);
            var done = new Dictionary<BlockTableRecord, BlockTableRecord>();
            foreach (ObjectId i in identifiers)
            {
                if (i.obj is BlockTableRecord) CloneBlockInto(dest, (BlockTableRecord)i.obj, done, true);
                else if (i.obj is Entity && id.obj is BlockTableRecord)
                    ((BlockTableRecord)id.obj).AppendEntity(CloneEntityInto(dest, (Entity)i.obj, done));
            }
        }
        static BlockTableRecord CloneBlockInto(Database dest, BlockTableRecord src, Dictionary<BlockTableRecord, BlockTableRecord> done, bool replace)
        {
            BlockTableRecord d;
            if (done.TryGetValue(src, out d)) return d;
            d = (BlockTableRecord)dest.BlockTableObj.Find(src.name);
            if (d != null && !replace) { done[src] = d; return d; }
            if (d == null) { d = new BlockTableRecord { Name = src.name }; dest.BlockTableObj.Add(d); }
            else foreach (var e in d.entities) e.Erase();
            d.origin = src.origin;
            done[src] = d;
            foreach (var e in src.entities) if (!e.erased) d.AppendEntity(CloneEntityInto(dest, e, done));
            return d;
        }
        static Entity CloneEntityInto(Database dest, Entity e, Dictionary<BlockTableRecord, BlockTableRecord> done)
        {
            var c = (Entity)e.Clone();
            if (!dest.Layers.Has(c.layer))
            {
                var srcLayer = e.db == null ? null : e.db.Layers.Find(c.layer) as LayerTableRecord;
                dest.Layers.Add(new LayerTableRecord { Name = c.layer, colorIndex = srcLayer == null ? (short)7 : srcLayer.colorIndex });
            }
            var br = c as BlockReference;
            if (br != null && br.btr != null) br.btr = CloneBlockInto(dest, br.btr, done, false);
            return c;
        }
    }
}
