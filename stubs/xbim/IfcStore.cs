// Stand-in for the Xbim library (Xbim.Ifc, Xbim.IO: the in-memory model store), written from the calls of the IFC exporter (008 psm_ifc); not the real library.
using System;
using System.Linq;
using System.Text;
using Xbim.Common;
using Xbim.Common.Metadata;
using Xbim.Common.Step21;
using Xbim.IO;
using Xbim.Ifc4.ActorResource;
using Xbim.Ifc4.Kernel;
using Xbim.Ifc4.UtilityResource;

namespace Xbim.IO
{
    public enum XbimStoreType { InMemoryModel }
    /// <summary>
    /// Only Ifc is defined here, while the real StorageType also names other formats such as IfcXml
    /// and IfcZip.
    /// </summary>
    public enum StorageType { Ifc }
}

namespace Xbim.Ifc
{
    /// <summary>Who and what writes the model: goes into the owner history and the file header.</summary>
    public class XbimEditorCredentials
    {
        public string ApplicationDevelopersName { get; set; }
        public string ApplicationFullName { get; set; }
        public string ApplicationIdentifier { get; set; }
        public string ApplicationVersion { get; set; }
        public string EditorsFamilyName { get; set; }
        public string EditorsGivenName { get; set; }
        public string EditorsOrganisationName { get; set; }
    }

    /// <summary>
    /// An IFC4 model held in memory. Every rooted entity created in it gets a new GlobalId and
    /// the model's one owner history, made from the credentials.
    /// </summary>
    public class IfcStore : IDisposable
    {
        const string GuidChars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$";
        int _nextLabel = 1;
        IfcOwnerHistory _ownerHistory;

        internal XbimEditorCredentials Credentials { get; private set; }
        public EntityCollection Instances { get; }

        IfcStore() { Instances = new EntityCollection(this); }

        /// <summary>
        /// The schema and storeType arguments are ignored, so the model is always IFC4 and in
        /// memory, whereas the real Create builds the kind of store they name.
        /// </summary>
        public static IfcStore Create(XbimEditorCredentials credentials, XbimSchemaVersion schema, XbimStoreType storeType)
        {
            var m = new IfcStore { Credentials = credentials };
            var c = credentials ?? new XbimEditorCredentials();
            var user = m.Instances.New<IfcPersonAndOrganization>(po =>
            {
                po.ThePerson = m.Instances.New<IfcPerson>(p => { p.FamilyName = c.EditorsFamilyName; p.GivenName = c.EditorsGivenName; });
                po.TheOrganization = m.Instances.New<IfcOrganization>(o => o.Name = c.EditorsOrganisationName);
            });
            var app = m.Instances.New<IfcApplication>(a =>
            {
                a.ApplicationDeveloper = m.Instances.New<IfcOrganization>(o => o.Name = c.ApplicationDevelopersName);
                a.Version = c.ApplicationVersion;
                a.ApplicationFullName = c.ApplicationFullName;
                a.ApplicationIdentifier = c.ApplicationIdentifier;
            });
            m._ownerHistory = m.Instances.New<IfcOwnerHistory>(h =>
            {
                h.OwningUser = user;
                h.OwningApplication = app;
                h.CreationDate = (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds;
            });
            return m;
        }

        internal PersistEntity CreateEntity(Type t)
        {
            var e = (PersistEntity)Activator.CreateInstance(t);
            e.Model = this;
            e.EntityLabel = _nextLabel++;
            if (e is IfcRoot r)
            {
                r.GlobalId = NewGlobalId();
                r.OwnerHistory = _ownerHistory;
            }
            Instances.Items.Add(e);
            return e;
        }

        /// <summary>A new GUID in the 22-character IFC form (base 64, first character 2 bits).</summary>
        static string NewGlobalId()
        {
            var hex = Guid.NewGuid().ToString("N");
            var b = new byte[16];
            for (int i = 0; i < 16; i++) b[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            var sb = new StringBuilder(22);
            sb.Append(GuidChars[b[0] >> 6]).Append(GuidChars[b[0] & 63]);
            for (int i = 1; i < 16; i += 3)
            {
                int n = b[i] << 16 | b[i + 1] << 8 | b[i + 2];
                for (int s = 18; s >= 0; s -= 6) sb.Append(GuidChars[(n >> s) & 63]);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The name is unused here, and rollback works by deleting every entity whose label is at
        /// or past the label counter's value at this call.
        /// </summary>
        public XbimTransaction BeginTransaction(string name) => new XbimTransaction(this, _nextLabel);

        /// <summary>Removes the entity and every reference to it from the other entities.</summary>
        public void Delete(PersistEntity entity)
        {
            if (entity == null || !Instances.Items.Remove(entity)) return;
            foreach (var other in Instances.Items)
                foreach (var a in ExpressMetaData.AttributesOf(other.GetType()))
                {
                    if (a.Property == null) continue;
                    var v = a.Property.GetValue(other);
                    if (v == entity && a.Property.CanWrite) a.Property.SetValue(other, null);
                    else if (v is System.Collections.IList list) while (list.Contains(entity)) list.Remove(entity);
                }
        }

        /// <summary>
        /// The storageType argument is ignored and the output is always STEP text, whereas the real
        /// SaveAs writes the format it is given.
        /// </summary>
        public void SaveAs(string path, StorageType storageType) => Part21Writer.Write(this, path);

        internal void RollBack(int firstLabel)
        {
            foreach (var e in Instances.Items.Where(x => x.EntityLabel >= firstLabel).ToList()) Delete(e);
        }

        public void Dispose() => Instances.Items.Clear();
    }

    /// <summary>A transaction left without Commit removes the entities created in it.</summary>
    public class XbimTransaction : IDisposable
    {
        readonly IfcStore _model;
        readonly int _firstLabel;
        bool _done;
        internal XbimTransaction(IfcStore model, int firstLabel) { _model = model; _firstLabel = firstLabel; }
        public void Commit() => _done = true;
        public void Dispose()
        {
            if (!_done) _model.RollBack(_firstLabel);
            _done = true;
        }
    }
}
