// Stand-in for the Xbim library (Xbim.Ifc4: measures, units and enumerations), written from the calls of the IFC exporter (008 psm_ifc); not the real library.
using System.Collections.Generic;
using Xbim.Common;
using Xbim.Common.Metadata;
using Xbim.Ifc4.Interfaces;

namespace Xbim.Ifc4.Interfaces
{
    public enum IfcElementCompositionEnum { COMPLEX, ELEMENT, PARTIAL }
    public enum IfcBooleanOperator { UNION, INTERSECTION, DIFFERENCE }
    public enum IfcProfileTypeEnum { CURVE, AREA }
    public enum IfcSurfaceSide { POSITIVE, NEGATIVE, BOTH }
    public enum IfcUnitEnum { ABSORBEDDOSEUNIT, AREAUNIT, LENGTHUNIT, MASSUNIT, PLANEANGLEUNIT, TIMEUNIT, VOLUMEUNIT, USERDEFINED }
    public enum IfcSIUnitName { CUBIC_METRE, GRAM, METRE, RADIAN, SECOND, SQUARE_METRE }
    public enum IfcSIPrefix { EXA, GIGA, MEGA, KILO, MILLI }
}

namespace Xbim.Ifc4.MeasureResource
{
    /// <summary>Select IfcValue: a measure or simple value standing where any value may.</summary>
    public interface IfcValue { }
    /// <summary>Select IfcUnit.</summary>
    public interface IfcUnit { }

    /// <summary>
    /// Unlike the real IfcLabel, this struct defines no == operator and no Equals override, so two
    /// labels cannot be compared with ==.
    /// </summary>
    public struct IfcLabel : IfcValue, IExpressValueType
    {
        readonly string _v;
        public IfcLabel(string v) { _v = v; }
        object IExpressValueType.Value => _v;
        public static implicit operator IfcLabel(string v) => new IfcLabel(v);
        public static explicit operator string(IfcLabel v) => v._v;
        public override string ToString() => _v;
    }

    public struct IfcText : IfcValue, IExpressValueType
    {
        readonly string _v;
        public IfcText(string v) { _v = v; }
        object IExpressValueType.Value => _v;
        public static implicit operator IfcText(string v) => new IfcText(v);
        public static explicit operator string(IfcText v) => v._v;
        public static bool operator ==(IfcText a, IfcText b) => a._v == b._v;
        public static bool operator !=(IfcText a, IfcText b) => a._v != b._v;
        public override bool Equals(object o) => o is IfcText t && t._v == _v;
        public override int GetHashCode() => _v?.GetHashCode() ?? 0;
        public override string ToString() => _v;
    }

    public struct IfcReal : IfcValue, IExpressValueType
    {
        readonly double _v;
        public IfcReal(double v) { _v = v; }
        object IExpressValueType.Value => _v;
        public static implicit operator IfcReal(double v) => new IfcReal(v);
        public static implicit operator double(IfcReal v) => v._v;
    }

    public struct IfcInteger : IfcValue, IExpressValueType
    {
        readonly long _v;
        public IfcInteger(long v) { _v = v; }
        object IExpressValueType.Value => _v;
    }

    public struct IfcBoolean : IfcValue, IExpressValueType
    {
        readonly bool _v;
        public IfcBoolean(bool v) { _v = v; }
        object IExpressValueType.Value => _v;
    }

    public struct IfcLogical : IfcValue, IExpressValueType
    {
        /// <summary>
        /// A plain bool is held here, so this IfcLogical cannot carry the unknown value that the
        /// real one can.
        /// </summary>
        readonly bool _v;
        public IfcLogical(bool v) { _v = v; }
        object IExpressValueType.Value => _v;
    }

    public struct IfcNormalisedRatioMeasure : IfcValue, IExpressValueType
    {
        readonly double _v;
        public IfcNormalisedRatioMeasure(double v) { _v = v; }
        object IExpressValueType.Value => _v;
        public static implicit operator IfcNormalisedRatioMeasure(double v) => new IfcNormalisedRatioMeasure(v);
    }

    [Express("Dimensions", "UnitType")]
    public abstract class IfcNamedUnit : PersistEntity, IfcUnit
    {
        public IfcUnitEnum UnitType { get; set; }
    }

    [Express("Prefix", "Name", Derived = "Dimensions")]
    public class IfcSIUnit : IfcNamedUnit
    {
        public IfcSIPrefix? Prefix { get; set; }
        public IfcSIUnitName? Name { get; set; }
    }

    [Express("Units")]
    public class IfcUnitAssignment : PersistEntity
    {
        public List<IfcUnit> Units { get; } = new List<IfcUnit>();
    }
}
