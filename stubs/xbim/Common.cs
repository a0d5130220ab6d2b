// Stand-in for the Xbim library (Xbim.Common), written from the calls of the IFC exporter (008 psm_ifc); not the real library.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Xbim.Ifc;

namespace Xbim.Common
{
    /// <summary>An entity of a model: its number in the file (#label) and the model holding it.</summary>
    public abstract class PersistEntity
    {
        public int EntityLabel { get; internal set; }
        public IfcStore Model { get; internal set; }
    }

    /// <summary>A defined type (measure, label, ...) wrapping one plain value.</summary>
    public interface IExpressValueType
    {
        object Value { get; }
    }

    /// <summary>The instances of one model in the order they were created.</summary>
    public class EntityCollection
    {
        readonly IfcStore _model;
        internal readonly List<PersistEntity> Items = new List<PersistEntity>();
        internal EntityCollection(IfcStore model) { _model = model; }

        public T New<T>() where T : PersistEntity, new() => (T)New(typeof(T));
        public T New<T>(Action<T> init) where T : PersistEntity, new()
        {
            var e = New<T>();
            init?.Invoke(e);
            return e;
        }
        public PersistEntity New(Type t) => _model.CreateEntity(t);
        public IEnumerable<T> OfType<T>() => Items.OfType<T>();
    }

    public enum ProjectUnits { SIUnitsUK }
}

namespace Xbim.Common.Metadata
{
    /// <summary>
    /// The explicit attributes a class adds to its supertype, in schema order; Derived names an
    /// inherited attribute the class redeclares as DERIVE (written as *). An attribute with no
    /// property of that name is one nobody sets and is written as $.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public sealed class ExpressAttribute : Attribute
    {
        public ExpressAttribute(params string[] names) { Names = names; }
        public string[] Names { get; }
        public string Derived { get; set; }
    }

    internal sealed class ExpressAttributeInfo
    {
        public string Name;
        public PropertyInfo Property;
        public bool Derived;
    }

    internal static class ExpressMetaData
    {
        static readonly Dictionary<Type, List<ExpressAttributeInfo>> _cache = new Dictionary<Type, List<ExpressAttributeInfo>>();

        /// <summary>All explicit attributes of an entity class, from the root supertype down.</summary>
        public static List<ExpressAttributeInfo> AttributesOf(Type type)
        {
            lock (_cache)
            {
                if (_cache.TryGetValue(type, out var res)) return res;
                var chain = new List<Type>();
                for (var t = type; t != null && t != typeof(PersistEntity); t = t.BaseType) chain.Insert(0, t);
                var derived = new HashSet<string>(chain.Select(t => t.GetCustomAttribute<ExpressAttribute>()?.Derived).Where(d => d != null));
                res = chain.SelectMany(t => t.GetCustomAttribute<ExpressAttribute>()?.Names ?? new string[0])
                    .Select(n => new ExpressAttributeInfo { Name = n, Property = type.GetProperty(n), Derived = derived.Contains(n) })
                    .ToList();
                _cache[type] = res;
                return res;
            }
        }
    }
}
