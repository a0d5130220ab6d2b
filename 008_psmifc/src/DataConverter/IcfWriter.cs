/*
 * Builds an IFC4 model of a utility network in memory with the xBIM toolkit and writes it to an
 * IFC file. Init creates the store, a project and a default building. CraeteBuilding then adds one
 * building per well with its property sets, and CraeteWell stacks ring solids into that building
 * through CraeteRing. CreatePipe places pipe segments into the default building, and
 * CreatePipeProperties attaches property sets to them. Finish saves the file and releases the
 * store. Init, CraeteBuilding, CraeteRing, CreatePipe and the two property methods each open and
 * commit their own transaction, while the small property helpers run inside the caller's
 * transaction.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

using Xbim.Common;
using Xbim.Common.Step21;
using Xbim.Ifc;
using Xbim.Ifc4.GeometricModelResource;
using Xbim.Ifc4.GeometricConstraintResource;
using Xbim.Ifc4.Kernel;
using Xbim.Ifc4.GeometryResource;
using Xbim.Ifc4.Interfaces;
using Xbim.Ifc4.MaterialResource;
using Xbim.Ifc4.MeasureResource;
using Xbim.Ifc4.ProductExtension;
using Xbim.Ifc4.ProfileResource;
using Xbim.Ifc4.PropertyResource;
using Xbim.Ifc4.RepresentationResource;
using Xbim.Ifc4.StructuralElementsDomain;
using Xbim.Ifc4.HvacDomain;
using Xbim.IO;


using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;
using psm_cfunc;

namespace DataConverter
{
  /// <summary>
  /// Holds one model at a time. Init must run before any builder method, and after Finish the store
  /// is null until Init runs again.
  /// </summary>
  internal class IcfWriter
  {
    /// <summary>
    /// Set by Init and used as the save path by Finish.
    /// </summary>
    string _fileName;
    IfcStore _model;
    /// <summary>
    /// Root of the model; Init creates it, and every building, the default one and each well's, is
    /// added to it.
    /// </summary>
    IfcProject _project;
    /// <summary>
    /// Default building from Init that CreatePipe puts every pipe into; the per-well buildings
    /// returned by CraeteBuilding are not kept in a field.
    /// </summary>
    IfcBuilding _building;
    /// <summary>
    /// Running pipe number for names; Init does not reset it, so numbering continues across models
    /// made by the same writer.
    /// </summary>
    int _pipeNo = 0;

    public IcfWriter()
    {
    }

    /// <summary>
    /// Nulling after Dispose makes a repeated call a no-op, so Init after Finish, or Init twice,
    /// disposes a store only once.
    /// </summary>
    void DisposeIfNeeded()
    {
      if (_model != null)
      {
        _model.Dispose();
        _model = null;
      }
    }

    /// <summary>
    /// Releases any previous store, then builds a fresh model in two committed transactions:
    /// project first, then the default building that needs the project to attach to.
    /// </summary>
    public void Init(string fileName, string projectName = "Default project", string buildingName = "Default Building")
    {
      DisposeIfNeeded();
      _fileName = fileName;

      // Creating the file with DeleteOnClose and closing it at once leaves nothing on disk, but a
      // path that cannot be created throws here, before any model work.
      using (File.Create(fileName, 1024, FileOptions.DeleteOnClose))
      {
      }


      // Editor credentials handed to IfcStore.Create for the new model.
      var credentials = new XbimEditorCredentials
      {
        ApplicationDevelopersName = "john q. developer",
        ApplicationFullName = "PLSN -> IFC converter",
        ApplicationIdentifier = "PLSN2IFC",
        ApplicationVersion = "3.25.407",
        EditorsFamilyName = "",
        EditorsGivenName = "",
        EditorsOrganisationName = "Quatarex software"
      }; 

      // The model lives only in memory until Finish saves it.
      _model = IfcStore.Create(credentials, XbimSchemaVersion.Ifc4, XbimStoreType.InMemoryModel);

      using (var txn = _model.BeginTransaction("Init Model"))
      {
        _project = _model.Instances.New<IfcProject>();
        // Later shape code takes the first geometric representation context found in the model, so
        // this project setup has to run before any ring or pipe is built.
        _project.Initialize(ProjectUnits.SIUnitsUK);
        _project.Name = projectName;
        
        txn.Commit();
      }

      using (var txn = _model.BeginTransaction("Create Building"))
      {
        _building = _model.Instances.New<IfcBuilding>();
        _building.Name = buildingName;
        _building.CompositionType = IfcElementCompositionEnum.ELEMENT;

        var localPlacement = _model.Instances.New<IfcLocalPlacement>();
        _building.ObjectPlacement = localPlacement;
        var ax3d = _model.Instances.New<IfcAxis2Placement3D>();
        localPlacement.RelativePlacement = ax3d;
        // The building sits at the origin with default axes, so element coordinates stay as given.
        ax3d.Location = _model.Instances.New<IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0));

        _project.AddBuilding(_building);
        txn.Commit();

      }
    }

    /// <summary>
    /// Tries the left pipe first, then the right one, and returns the network type of the route of
    /// the first pipe present.
    /// </summary>
    public string getTypeNetWork(DataColdec col)
    {
      try
      {
        if (col._LeftTrb != null) return col._LeftTrb.MyTrassa.TypeComm;
        if (col._RightTrb != null) return col._RightTrb.MyTrassa.TypeComm;
      }
      catch
      { }
      // Reached when both pipes are null or when reading either route throws, because the empty
      // catch swallows any exception.
      return "нет данных";

    }


    /// <summary>
    /// Makes a separate building for one well, named after the well number and placed at the
    /// origin, then attaches its property sets.
    /// </summary>
    public IfcBuilding CraeteBuilding(DataColdec col, string devOrg)
    {
      IfcBuilding building;
      using (var txn = _model.BeginTransaction("Create Building well"))
      {

        building = _model.Instances.New<IfcBuilding>();
        building.Name = col.Col_Number;
        building.CompositionType = IfcElementCompositionEnum.ELEMENT;

        var localPlacement = _model.Instances.New<IfcLocalPlacement>();
        building.ObjectPlacement = localPlacement;
        var ax3d = _model.Instances.New<IfcAxis2Placement3D>();
        localPlacement.RelativePlacement = ax3d;
        ax3d.Location = _model.Instances.New<IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0));


        _project.AddBuilding(building);
        txn.Commit();
      }
      // Project card values come from the devOrg argument plus global current-project variables.
      CardProject dc = new CardProject(devOrg, psm_Vars.CURR_CUSTUMER, psm_Vars.CURR_PLAN_ZAKAZ, psm_Vars.CURR_CODE_PROJ, psm_Vars.CURR_NAME_PROJ, psm_Vars.CURR_STATIA);
      // CreateColProperties opens its own transaction, so it is called only after the building's
      // transaction above has been committed.
      CreateColProperties(col, building, getTypeNetWork(col), dc);

      return building;
    }

    /// <summary>
    /// Sizes are in millimetres and are divided by 1000 for the model. Builds one hollow cylinder
    /// whose bottom face is at pos, links it to parent, and returns it after commit.
    /// </summary>
    public IfcCivilElement CraeteRing(IfcBuilding parent,string name, int H, int dia, // dia - это диаметр по внутренней поверхности кольца
      int w,   // толщина кольца
      int offset, // это смещение в center-form снизу вверх НЕ ИСПОЛЬЗУЕТСЯ!!!!!!
      piket pos            // конструктивные данные
      )
    {

      using (var txn = _model.BeginTransaction("Create elem ring well"))
      {
        var well = _model.Instances.New<IfcCivilElement>();
        well.Name = name;

        //  --------------------------ФОРМА КОЛЬЦА В PLAN-ВИЗИРОВАНИИ----------------------
        var profile = _model.Instances.New<IfcCircleHollowProfileDef>();
        // IfcCircleHollowProfileDef measures the wall inward from Radius. For example, dia 1500
        // and w 80 give radius 0.75 and wall 0.08, so the hole has radius 0.67; w equal to half of
        // dia fills the disc.
        profile.Radius = (dia / 2.0) / 1000.0;
        profile.WallThickness = (w) / 1000.0;

        // -----------------EXTRUDE в высоту-------------------------------------------------
        double h= ((double)H) / 1000.0;
        var body = _model.Instances.New<IfcExtrudedAreaSolid>();
        body.Depth = h;
        body.SweptArea = profile;
        body.ExtrudedDirection = _model.Instances.New<IfcDirection>();
        body.ExtrudedDirection.SetXYZ(0, 0, 1);


        // - ------------------ POSTION ON WALL in model -----------------
        var center0 = _model.Instances.New<IfcCartesianPoint>();
        // The ring's bottom face sits at pos.x, pos.y and the current elevation pos.H1.H, and the
        // solid grows upward by h from there.
        center0.SetXYZ(pos.x, pos.y, pos.H1.H); // призневоздушном шве кольца
        body.Position = _model.Instances.New<IfcAxis2Placement3D>();
        body.Position.Location = center0;

        //-------------------- MODEL ----------------------------------------
        var shape = _model.Instances.New<IfcShapeRepresentation>();
        // FirstOrDefault yields null if the model has no geometric representation context.
        var model_cnt = _model.Instances.OfType<IfcGeometricRepresentationContext>().FirstOrDefault();
        shape.ContextOfItems = model_cnt;
        shape.RepresentationType = "SweptSolid";
        shape.RepresentationIdentifier = "Body";
        shape.Items.Add(body);

        var pds = _model.Instances.New<IfcProductDefinitionShape>();
        pds.Representations.Add(shape);
        well.Representation = pds;

        // The element belongs to the given building, not to the default one.
        parent.AddElement(well);

        txn.Commit();
        // Returning inside the using block still runs Commit first, so the caller gets a committed
        // element.
        return well;
      }
    }

    /// <summary>
    /// Stacks the parts of a well from the bottom up. After each ring, pos.H1.H is raised by that
    /// ring's height, so the next ring starts on top of it.
    /// </summary>
    public void CraeteWell(IfcBuilding parent, DataColdec col, piket pos)
    {
      // Дно
      pos.H1.H -= 0.120; // высота дна стандартная = 120 и презвоздушный шов кольца на +-0
      // The base is placed 120 mm below the starting elevation and the elevation is then restored,
      // so the body rings begin at the original level. Its wall is half its diameter, so it is a
      // solid disc; with cDia 1500, dia is 1550 and w is 775 (integer division).
      CraeteRing(parent, "Дно " + (col.cDia + 100).ToString(), 120, col.cDia + 50, (col.cDia + 50) / 2, 0, pos);
      pos.H1.H += 0.120; // высота дна стандартная = 120 и презвоздушный шов кольца на +-0

      // Кольца-----------------------------------------------------------------
      CraeteRing(parent, "Колодец " + col.Col_Number+"(Д"+col.cDia.ToString()+")", col.cH, col.cDia, 80, 0, pos);
      pos.H1.H += ((double)(col.cH))/ 1000.0; // смещим по высоте

      // Кольцо с люком - из 9 квартета------------------------------------------
      CraeteRing(parent, "Крышка колодца h = 160 мм", 160, col.cDia, (col.cDia-820) / 2, 0, pos);
      pos.H1.H += 0.160; // ; 

      // --------Кольца горловины, дюз. 820 из 9 квартета------------------
      int hr = ((int)((col.TopZem() - pos.H1.H) * 1000.0)) - 220 - 100; // вычитаем и опорную плиту
      CraeteRing(parent, "Кольца горловины 700 мм",hr , 820, 60, 0, pos);
      pos.H1.H += ((double)(hr))/1000.0;

      // ---- опорная плита----------------------------
      CraeteRing(parent, "Опрная плита", 220, 900, 450, 0, pos);
      pos.H1.H += 0.22;
      // ---- крыкшка люка-------------------
      CraeteRing(parent, "Люк", 100, 600, 300, 0, pos);

    }

    /// <summary>
    /// Radii are in model units (metres); the solid's profile radius is rOut with the wall inward so the
    /// hollow spans rIn to rOut, e.g. rIn 0.1 and rOut 0.11 give radius 0.11, wall 0.01.
    /// Coincident end points give zero length and NaN in the axis.
    /// </summary>
    public IfcPipeSegment CreatePipe(double x0, double y0, double z0, double x1, double y1, double z1, double rIn, double rOut, string materialDesc, Color col, string NameObj)
    {
      // The solid is built along local Z from a local origin. The object placement then moves that
      // origin to the start point and turns local Z toward the end point.
      using (var txn = _model.BeginTransaction("Create Pipe"))
      {
        
        var pipe = _model.Instances.New<IfcPipeSegment>();
        // The counter is incremented before formatting, so the first pipe made by a writer is
        // "#1".
        pipe.Name = NameObj + String.Format(" #{0}", ++_pipeNo);

        var profile = _model.Instances.New<IfcCircleHollowProfileDef>();
        profile.Radius = rOut;
        profile.WallThickness = (rOut - rIn);

        // This value is both the extrusion depth and the divisor that normalises the axis below.
        double pipeHeight = Utils.Module( x0,  y0,  z0,  x1,  y1,  z1);
        var body = _model.Instances.New<IfcExtrudedAreaSolid>();
        body.Depth = pipeHeight;
        body.SweptArea = profile;
        body.ExtrudedDirection = _model.Instances.New<IfcDirection>();
        body.ExtrudedDirection.SetXYZ(0, 0, 1);

        var center0 = _model.Instances.New<IfcCartesianPoint>();
        // The body stays at the local origin; all positioning comes from the object placement.
        center0.SetXYZ(0, 0, 0);

        body.Position = _model.Instances.New<IfcAxis2Placement3D>();
        body.Position.Location = center0;

        var shape = _model.Instances.New<IfcShapeRepresentation>();
        var model_cnt = _model.Instances.OfType<IfcGeometricRepresentationContext>().FirstOrDefault();
        shape.ContextOfItems = model_cnt;
        shape.RepresentationType = "SweptSolid";
        shape.RepresentationIdentifier = "Body";
        shape.Items.Add(body);

        var pds = _model.Instances.New<IfcProductDefinitionShape>();
        pds.Representations.Add(shape);
        pipe.Representation = pds;

        IfcCartesianPoint center1 = _model.Instances.New<IfcCartesianPoint>();
        // The placement origin is the pipe's start point.
        center1.SetXYZ(x0, y0, z0);
        var placementRel = _model.Instances.New<IfcLocalPlacement>();
        var ax2plCenter1 = _model.Instances.New<IfcAxis2Placement3D>();
        ax2plCenter1.Location = center1;

        ax2plCenter1.RefDirection = _model.Instances.New<IfcDirection>();
        // The ref direction is (0,1,0), or (1,0,0) for a pipe running along Y; only rotation about
        // the pipe axis depends on it, which a circular profile hides.
        if (x1 == x0 && z1 == z0)
          ax2plCenter1.RefDirection.SetXYZ(1, 0, 0);
        else
          ax2plCenter1.RefDirection.SetXYZ(0, 1, 0);
        ax2plCenter1.Axis = _model.Instances.New<IfcDirection>();
        // The axis is the unit vector from start to end. For example, from (0,0,0) to (3,4,0),
        // where Module returns 5, it is (0.6, 0.8, 0).
        ax2plCenter1.Axis.SetXYZ((x1 - x0 ) / pipeHeight, (y1 - y0 ) / pipeHeight, (z1 - z0 )/ pipeHeight);
        placementRel.RelativePlacement = ax2plCenter1;

        pipe.ObjectPlacement = placementRel;

        // Every pipe goes into the default building from Init, whichever well it connects to.
        _building.AddElement(pipe);
        txn.Commit();

        return pipe;
      }
    }

    /// <summary>
    /// Shortcut for a length value labelled in metres.
    /// </summary>
    IfcPropertySingleValue CreateLengthProperty(string name, string desc, double l)
    {
      return CreateSingleValueProperty(name, desc, l, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
    }

    /// <summary>
    /// Always stores the value as IfcPositiveLengthMeasure, whatever unit type is passed, and
    /// creates a new IfcSIUnit instance for each property instead of sharing one.
    /// </summary>
    IfcPropertySingleValue CreateSingleValueProperty(string name, string desc, double l, IfcUnitEnum uintType, IfcSIUnitName uintName)
    {
      return _model.Instances.New<IfcPropertySingleValue>(psv =>
      {
        psv.Name = name;
        psv.Description = desc;
        psv.NominalValue = new IfcPositiveLengthMeasure(l);
        psv.Unit = _model.Instances.New<IfcSIUnit>(siu =>
        {
          siu.UnitType = uintType;
          siu.Name = uintName;
        });
      });
    }
    /// <summary>
    /// These helpers create model instances, so callers invoke them inside an open transaction, as
    /// CreateColProperties and CreatePipeProperties do.
    /// </summary>
    IfcPropertySingleValue CreateStringProperty(string name, string desc, string text)
    {
      return _model.Instances.New<IfcPropertySingleValue>(psv =>
      {
        psv.Name = name;
        psv.Description = desc;
        psv.NominalValue = new IfcText(text);
      });
    }

    /// <summary>
    /// Like CreateLengthProperty's value but without a unit; callers pass millimetre numbers.
    /// </summary>
    IfcPropertySingleValue CreateDoubleProperty(string name, string desc, double val)
    {
      return _model.Instances.New<IfcPropertySingleValue>(psv =>
      {
        psv.Name = name;
        psv.Description = desc;
        psv.NominalValue = new IfcPositiveLengthMeasure(val);
      });
    }


    /// <summary>
    /// Attaches two property sets to the well's building inside one transaction, each through its
    /// own IfcRelDefinesByProperties.
    /// </summary>
    public void CreateColProperties(DataColdec col, IfcBuilding elem, string networkType, CardProject dc)
    {
      const string HeitghOverSea = "Отметка дна кололдца, м";
      const string NetworkType = "Тип сети";

      using (var txn = _model.BeginTransaction("Add col Properties"))
      {
        // The well bottom elevation is rounded to two decimals, e.g. 148.456 becomes 148.46.
        var propH = CreateLengthProperty("MGE_HeightOverSea", HeitghOverSea, Math.Round(col.cDno, 2));
        var propNetworkType = CreateStringProperty("MGE_NetworkType", NetworkType, networkType);

        var propertySetTechNorms = _model.Instances.New<IfcPropertySet>(ps =>
        {
          ps.Name = "ExpCheck_TechNorms";
          ps.Description = "Property Set";
          ps.HasProperties.Add(propH);
          ps.HasProperties.Add(propNetworkType);
        });

        _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
        {
          rdbp.Name = "Property Association";
          rdbp.Description = "";
          rdbp.RelatedObjects.Add(elem);
          rdbp.RelatingPropertyDefinition = propertySetTechNorms;
        });


        // The second set carries the six project-card strings from dc unchanged.
        var prop_projOrg = CreateStringProperty("Designer", "Проектировщик(разработчик проектных решений)", dc.ProjOrg);
        var prop_ProjCust = CreateStringProperty("Customer", "Заказчик", dc.ProjCust); 
        var prop_ObjName = CreateStringProperty("ObjectName", "Наименование объекта строительства",dc.ObjName);
        var prop_ProjName = CreateStringProperty("ProjectName", "Наименоване проекта", dc.ProjName);
        var prop_ProjCode = CreateStringProperty("ProjectCode", "Шифр проекта", dc.ProjCode);
        var prop_ProjCycle = CreateStringProperty("LifeCycle", "Стадия жизненного цикла проекта", dc.ProjCycle);

        var propertySetExpCheck = _model.Instances.New<IfcPropertySet>(ps =>
        {
          ps.Name = "Pset_ExpCheck";
          ps.Description = "Property Set";

          // add single value properties to declaration
          ps.HasProperties.Add(prop_projOrg);
          ps.HasProperties.Add(prop_ProjCust);
          ps.HasProperties.Add(prop_ObjName);
          ps.HasProperties.Add(prop_ProjName);
          ps.HasProperties.Add(prop_ProjCode);
          ps.HasProperties.Add(prop_ProjCycle);
        });
        _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
        {
          rdbp.Name = "Property Association";
          rdbp.Description = "";
          rdbp.RelatedObjects.Add(elem);
          rdbp.RelatingPropertyDefinition = propertySetExpCheck;
        });


        txn.Commit();
      }
    }

    /// <summary>
    /// Attaches three property sets to the pipe segment, plus a fourth casing set when AsFut is
    /// true, all in one transaction. Radii are in metres and are reported both in metres and,
    /// multiplied by 1000 or 2000, in millimetres.
    /// </summary>
    public void CreatePipeProperties(Communic trb, IfcPipeSegment wall, string materialDesc, double innerR, double outerR, string routingMethod, string networkType,bool AsFut)
    {
      // Both levels are read from H1.H of the same call with the same flag, and their midpoint is
      // used below.
      double curr_grunt_level = trb.Present_Otmetka_Axis_Value(AsFut).H1.H;
      double curr_otmetka_level = trb.Present_Otmetka_Axis_Value(AsFut).H1.H;

      using (var txn = _model.BeginTransaction("Add Pipe Properties"))
      {

        // The casing set is added before the pipe sets and to the same segment.
        if (AsFut == true)
        {

          // ------------------------ ФУТЛЯРЫ --------------
          double oss_level_z_ut = (curr_grunt_level + curr_otmetka_level) / 2.0;
          var futType = CreateStringProperty("MGE_ElementType", "Тип элемента", "Футляр");
          // outerR is in metres, as in the pipe properties below; bottom and top are mid-level
          // minus and plus outerR.
          var futButt = CreateLengthProperty("MGE_ElementHeightBottom", "Нижняя отметка, м", Math.Round((oss_level_z_ut - outerR), 2));
          // For example, a mid-level of 120.40 and outerR 0.21 give a bottom of 120.19 and a top
          // of 120.61.
          var futTop = CreateLengthProperty("MGE_ElementHeightTop", "Верхняя отметка, м", Math.Round((oss_level_z_ut + outerR), 2));
          var futMater = CreateStringProperty("Material", "Материал", trb.prFut.futMater);

          // LY is inserted as text and labelled in millimetres.
          var futDesign = CreateStringProperty("MGE_DesignFeatures", "Конструктивные особенности",   "установить со смещ. по верт. относит. оси трубы на "+trb.prFut.LY.ToString()+" мм");

          var propertySetTechNormsFut = _model.Instances.New<IfcPropertySet>(ps =>
          {
            ps.Name = "ExpCheck_HeatSupplyNetworkElements";
            ps.Description = "Property Set";
            ps.HasProperties.Add(futType);
            ps.HasProperties.Add(futButt);
            ps.HasProperties.Add(futTop);
            ps.HasProperties.Add(futMater);
            ps.HasProperties.Add(futDesign);
          });

          _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
          {
            rdbp.Name = "Property Association";
            rdbp.Description = "Набор параметров для футляров камер, колодцев и пр.";
            rdbp.RelatedObjects.Add(wall);
            rdbp.RelatingPropertyDefinition = propertySetTechNormsFut;
          });

        }

        // --------------------- ТРУБЫ ------------------
        var propH = CreateLengthProperty("MGE_HeightOverSea", "Отметка над уровнем моря, в метрах середины участка", (curr_grunt_level + curr_otmetka_level)/2.0);

        // The material is carried as a reference property pointing to an IfcMaterial, not through
        // a material association.
        var ifcMaterial = _model.Instances.New<IfcMaterial>(m =>
        {
          m.Name = materialDesc;
          m.Description = "Материал трубы";
        });

        var ifcPrValueMaterial = _model.Instances.New<IfcPropertyReferenceValue>(prv =>
        {
          prv.Name = "IfcMaterial";
          prv.PropertyReference = ifcMaterial;
        });

        string typeComm = psm_sys.MarkTypeComm(trb.MyTrassa);

        // Wall thickness in millimetres, e.g. outerR 0.11 and innerR 0.10 give 10.
        var propThickness = CreateDoubleProperty("MGE_PipeThickness", "Толщина стенки трубы", (outerR - innerR) * 1000.0);

        var propFunction = CreateStringProperty("MGE_PipeFunction", "Условное обозначение сети", typeComm);
        var propRoutingMethod = CreateStringProperty("MGE_RoutingMethod", "Тип прокладки сети", routingMethod);
        var propNetworkType = CreateStringProperty("MGE_NetworkType", "Тип сети", networkType);

        // The same property instances are added to both this set and the water-supply set below;
        // only this set carries the network type.
        var propertySetTechNorms = _model.Instances.New<IfcPropertySet>(ps =>
        {
          ps.Name = "ExpCheck_TechNorms";
          ps.Description = "Property Set";

          // add single value properties to declaration
          ps.HasProperties.Add(propH);
          ps.HasProperties.Add(ifcPrValueMaterial);
          ps.HasProperties.Add(propThickness);
          ps.HasProperties.Add(propFunction);
          ps.HasProperties.Add(propRoutingMethod);
          ps.HasProperties.Add(propNetworkType);
        });

        // now assign declared properties to the pipe segment
        _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
        {
          rdbp.Name = "Property Association";
          rdbp.Description = "";
          rdbp.RelatedObjects.Add(wall);
          rdbp.RelatingPropertyDefinition = propertySetTechNorms;
        });

        var propSetWaterSupply = _model.Instances.New<IfcPropertySet>(ps =>
        {
          ps.Name = "ExpCheck_WaterSupplyPipelineCommon";
          ps.Description = "Property Set";

          ps.HasProperties.Add(propH);
          ps.HasProperties.Add(ifcPrValueMaterial);
          ps.HasProperties.Add(propThickness);
          ps.HasProperties.Add(propFunction);
          ps.HasProperties.Add(propRoutingMethod);
        });

        _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
        {
          rdbp.Name = "Property Association";
          rdbp.Description = "";
          rdbp.RelatedObjects.Add(wall);
          rdbp.RelatingPropertyDefinition = propSetWaterSupply;
        });

        // Diameters are the radius in metres times 2000, e.g. outerR 0.11 gives 220 mm; nominal
        // and outer both use outerR.
        var propInnerD = CreateDoubleProperty("InnerDiameter", "Внутренний диаметр, мм", innerR * 2000.0);
        var propNominalD = CreateDoubleProperty("NominalDiameter", "Условный диаметр, мм", outerR * 2000.0);
        var propOuterD = CreateDoubleProperty("OuterDiameter", "Наружный диаметр, мм", outerR * 2000.0);

        // Casings report the axis elevations; plain pipes use Present_Otmetka_Value. Start and end
        // come from H1 and H2, and the elevation type text from H1.
        piket ax = AsFut ? trb.Present_Otmetka_Axis_Value(AsFut) : trb.Present_Otmetka_Value();

        var propH1 = CreateLengthProperty("HeightOverSea_Start", "Отметка начала трубы, м", ax.H1.H);
        var propH2 = CreateLengthProperty("HeightOverSea_End", "Отметка конца трубы, м", ax.H2.H);
        var propTpOtm = CreateStringProperty("TypeHeightOverSea", "Тип отметки", ax.H1.type);

        var propSetCommon = _model.Instances.New<IfcPropertySet>(ps =>
        {
          ps.Name = "Pset_PipeSegmentTypeCommon";
          ps.Description = "Property Set";

          ps.HasProperties.Add(propInnerD);
          ps.HasProperties.Add(propNominalD);
          ps.HasProperties.Add(propOuterD);
          ps.HasProperties.Add(propH1);
          ps.HasProperties.Add(propH2);
          ps.HasProperties.Add(propTpOtm);
        });

        _model.Instances.New<IfcRelDefinesByProperties>(rdbp =>
        {
          rdbp.Name = "Property Association";
          rdbp.Description = "";
          rdbp.RelatedObjects.Add(wall);
          rdbp.RelatingPropertyDefinition = propSetCommon;
        });

        txn.Commit();
      }
    }

    /// <summary>
    /// Needs Init first. After this call the store is disposed and set to null, so the next model
    /// must begin with Init.
    /// </summary>
    public void Finish()
    {
      // The whole in-memory model is written in IFC format to the path given to Init.
      _model.SaveAs(_fileName, StorageType.Ifc);
      DisposeIfNeeded();
    }

  }
}
