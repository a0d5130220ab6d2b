// Stand-in for the Xbim library (Xbim.Ifc4: kernel, spatial structure, elements, properties, owner history), written from the calls of the IFC exporter (008 psm_ifc); not the real library.
using System.Collections.Generic;
using System.Linq;
using Xbim.Common;
using Xbim.Common.Metadata;
using Xbim.Ifc4.ActorResource;
using Xbim.Ifc4.GeometricConstraintResource;
using Xbim.Ifc4.GeometryResource;
using Xbim.Ifc4.Interfaces;
using Xbim.Ifc4.MeasureResource;
using Xbim.Ifc4.ProductExtension;
using Xbim.Ifc4.PropertyResource;
using Xbim.Ifc4.RepresentationResource;
using Xbim.Ifc4.UtilityResource;

namespace Xbim.Ifc4.Kernel
{
    [Express("GlobalId", "OwnerHistory", "Name", "Description")]
    public abstract class IfcRoot : PersistEntity
    {
        public string GlobalId { get; set; }
        public IfcOwnerHistory OwnerHistory { get; set; }
        public IfcLabel? Name { get; set; }
        public IfcText? Description { get; set; }
    }

    public abstract class IfcObjectDefinition : IfcRoot
    {
        /// <summary>Adds a part to this object's one IfcRelAggregates, made on first use.</summary>
        internal void AddDecomposingObject(IfcObjectDefinition part)
        {
            var rel = Model.Instances.OfType<IfcRelAggregates>().FirstOrDefault(r => r.RelatingObject == this)
                ?? Model.Instances.New<IfcRelAggregates>(r => r.RelatingObject = this);
            rel.RelatedObjects.Add(part);
        }
    }

    /// <summary>
    /// IfcObject here has no ObjectType property, unlike the real class, so an object type cannot
    /// be set on any object.
    /// </summary>
    [Express("ObjectType")]
    public abstract class IfcObject : IfcObjectDefinition { }

    [Express("ObjectPlacement", "Representation")]
    public abstract class IfcProduct : IfcObject
    {
        public IfcObjectPlacement ObjectPlacement { get; set; }
        public IfcProductRepresentation Representation { get; set; }
    }

    [Express("ObjectType", "LongName", "Phase", "RepresentationContexts", "UnitsInContext")]
    public abstract class IfcContext : IfcObjectDefinition
    {
        public List<IfcRepresentationContext> RepresentationContexts { get; } = new List<IfcRepresentationContext>();
        public IfcUnitAssignment UnitsInContext { get; set; }
    }

    public class IfcProject : IfcContext
    {
        /// <summary>
        /// Gives the project its units (SI: metre, square and cubic metre, radian, kilogram,
        /// second) and its 3D "Model" representation context at the origin.
        /// </summary>
        public void Initialize(ProjectUnits units)
        {
            var inst = Model.Instances;
            var wcs = inst.New<IfcAxis2Placement3D>(a => a.Location = inst.New<IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0)));
            RepresentationContexts.Add(inst.New<IfcGeometricRepresentationContext>(c =>
            {
                c.ContextType = "Model";
                c.CoordinateSpaceDimension = 3;
                c.Precision = 1e-5;
                c.WorldCoordinateSystem = wcs;
            }));
            UnitsInContext = inst.New<IfcUnitAssignment>();
            void Add(IfcUnitEnum type, IfcSIUnitName name, IfcSIPrefix? prefix = null) =>
                UnitsInContext.Units.Add(inst.New<IfcSIUnit>(u => { u.UnitType = type; u.Name = name; u.Prefix = prefix; }));
            Add(IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
            Add(IfcUnitEnum.AREAUNIT, IfcSIUnitName.SQUARE_METRE);
            Add(IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.CUBIC_METRE);
            Add(IfcUnitEnum.PLANEANGLEUNIT, IfcSIUnitName.RADIAN);
            Add(IfcUnitEnum.MASSUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO);
            Add(IfcUnitEnum.TIMEUNIT, IfcSIUnitName.SECOND);
        }

        public void AddSite(IfcSite site) => AddDecomposingObject(site);
    }

    public abstract class IfcPropertyDefinition : IfcRoot { }
    public abstract class IfcPropertySetDefinition : IfcPropertyDefinition { }

    [Express("HasProperties")]
    public class IfcPropertySet : IfcPropertySetDefinition
    {
        public List<IfcProperty> HasProperties { get; } = new List<IfcProperty>();
    }

    public abstract class IfcRelationship : IfcRoot { }
    public abstract class IfcRelDefines : IfcRelationship { }
    public abstract class IfcRelDecomposes : IfcRelationship { }
    public abstract class IfcRelConnects : IfcRelationship { }

    [Express("RelatedObjects", "RelatingPropertyDefinition")]
    public class IfcRelDefinesByProperties : IfcRelDefines
    {
        public List<IfcObjectDefinition> RelatedObjects { get; } = new List<IfcObjectDefinition>();
        public IfcPropertySetDefinition RelatingPropertyDefinition { get; set; }
    }

    [Express("RelatingObject", "RelatedObjects")]
    public class IfcRelAggregates : IfcRelDecomposes
    {
        public IfcObjectDefinition RelatingObject { get; set; }
        public List<IfcObjectDefinition> RelatedObjects { get; } = new List<IfcObjectDefinition>();
    }
}

namespace Xbim.Ifc4.ProductExtension
{
    using Xbim.Ifc4.Kernel;

    /// <summary>
    /// IfcElement here has no Tag property, unlike the real class, so no element can be given a
    /// tag.
    /// </summary>
    [Express("Tag")]
    public abstract class IfcElement : IfcProduct { }

    [Express("LongName")]
    public abstract class IfcSpatialElement : IfcProduct
    {
        /// <summary>Adds an element to this structure's one IfcRelContainedInSpatialStructure.</summary>
        public void AddElement(IfcProduct element)
        {
            var rel = Model.Instances.OfType<IfcRelContainedInSpatialStructure>().FirstOrDefault(r => r.RelatingStructure == this)
                ?? Model.Instances.New<IfcRelContainedInSpatialStructure>(r => r.RelatingStructure = this);
            rel.RelatedElements.Add(element);
        }
    }

    [Express("CompositionType")]
    public abstract class IfcSpatialStructureElement : IfcSpatialElement
    {
        public IfcElementCompositionEnum? CompositionType { get; set; }
    }

    [Express("RefLatitude", "RefLongitude", "RefElevation", "LandTitleNumber", "SiteAddress")]
    public class IfcSite : IfcSpatialStructureElement
    {
        public void AddBuilding(IfcBuilding building) => AddDecomposingObject(building);
    }

    [Express("ElevationOfRefHeight", "ElevationOfTerrain", "BuildingAddress")]
    public class IfcBuilding : IfcSpatialStructureElement
    {
        public void AddBuildingStorey(IfcBuildingStorey storey) => AddDecomposingObject(storey);
    }

    [Express("Elevation")]
    public class IfcBuildingStorey : IfcSpatialStructureElement { }

    public class IfcCivilElement : IfcElement { }
    public abstract class IfcBuildingElement : IfcElement { }

    [Express("RelatedElements", "RelatingStructure")]
    public class IfcRelContainedInSpatialStructure : IfcRelConnects
    {
        public List<IfcProduct> RelatedElements { get; } = new List<IfcProduct>();
        public IfcSpatialElement RelatingStructure { get; set; }
    }
}

namespace Xbim.Ifc4.SharedBldgServiceElements
{
    using Xbim.Ifc4.ProductExtension;
    public abstract class IfcDistributionElement : IfcElement { }
    public abstract class IfcDistributionFlowElement : IfcDistributionElement { }
    public abstract class IfcFlowSegment : IfcDistributionFlowElement { }
}

namespace Xbim.Ifc4.HvacDomain
{
    [Express("PredefinedType")]
    public class IfcPipeSegment : SharedBldgServiceElements.IfcFlowSegment { }
}

namespace Xbim.Ifc4.ElectricalDomain
{
    [Express("PredefinedType")]
    public class IfcCableSegment : SharedBldgServiceElements.IfcFlowSegment { }
}

namespace Xbim.Ifc4.SharedBldgElements
{
    using Xbim.Ifc4.ProductExtension;
    /// <summary>
    /// None of these element classes has the PredefinedType property that the real ones carry, so a
    /// predefined type cannot be set on them.
    /// </summary>
    [Express("PredefinedType")] public class IfcWall : IfcBuildingElement { }
    [Express("PredefinedType")] public class IfcSlab : IfcBuildingElement { }
    [Express("PredefinedType")] public class IfcBeam : IfcBuildingElement { }
    [Express("PredefinedType")] public class IfcBuildingElementProxy : IfcBuildingElement { }
}

namespace Xbim.Ifc4.StructuralElementsDomain
{
    [Express("PredefinedType")]
    public class IfcFooting : ProductExtension.IfcBuildingElement { }
}

namespace Xbim.Ifc4.PropertyResource
{
    public abstract class IfcPropertyAbstraction : PersistEntity { }

    [Express("Name", "Description")]
    public abstract class IfcProperty : IfcPropertyAbstraction
    {
        public string Name { get; set; }
        public IfcText? Description { get; set; }
    }

    public abstract class IfcSimpleProperty : IfcProperty { }

    [Express("NominalValue", "Unit")]
    public class IfcPropertySingleValue : IfcSimpleProperty
    {
        public IfcValue NominalValue { get; set; }
        public IfcUnit Unit { get; set; }
    }
}

namespace Xbim.Ifc4.ActorResource
{
    [Express("Identification", "FamilyName", "GivenName", "MiddleNames", "PrefixTitles", "SuffixTitles", "Roles", "Addresses")]
    public class IfcPerson : PersistEntity
    {
        public IfcLabel? FamilyName { get; set; }
        public IfcLabel? GivenName { get; set; }
    }

    [Express("Identification", "Name", "Description", "Roles", "Addresses")]
    public class IfcOrganization : PersistEntity
    {
        public IfcLabel Name { get; set; }
    }

    [Express("ThePerson", "TheOrganization", "Roles")]
    public class IfcPersonAndOrganization : PersistEntity
    {
        public IfcPerson ThePerson { get; set; }
        public IfcOrganization TheOrganization { get; set; }
    }
}

namespace Xbim.Ifc4.UtilityResource
{
    [Express("ApplicationDeveloper", "Version", "ApplicationFullName", "ApplicationIdentifier")]
    public class IfcApplication : PersistEntity
    {
        public IfcOrganization ApplicationDeveloper { get; set; }
        public IfcLabel Version { get; set; }
        public IfcLabel ApplicationFullName { get; set; }
        public string ApplicationIdentifier { get; set; }
    }

    [Express("OwningUser", "OwningApplication", "State", "ChangeAction", "LastModifiedDate", "LastModifyingUser", "LastModifyingApplication", "CreationDate")]
    public class IfcOwnerHistory : PersistEntity
    {
        public IfcPersonAndOrganization OwningUser { get; set; }
        public IfcApplication OwningApplication { get; set; }
        /// <summary>IfcTimeStamp: seconds since 1970-01-01 UTC.</summary>
        public long CreationDate { get; set; }
    }
}
