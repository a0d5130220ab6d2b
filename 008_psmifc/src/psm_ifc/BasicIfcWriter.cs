/*
 * Builds an in-memory IFC4 model with the Xbim toolkit and fills it with swept solids for pipes,
 * columns, walls, beams and similar parts. CreateProject must run first: it creates the store and
 * the project, and every later builder writes into Model. The higher-level Create methods each
 * open and commit their own transaction. Inside it they make a 2D profile, such as a plain, hollow
 * or shifted circle, a rectangle, a polygon, or a grid of profiles or holes. LinearExtrude,
 * LinearExtrudeAxis or Revolve then sweeps that profile into a "Body" shape, and most callers wrap
 * it in an element from CreateObject and place it in a storey through PutIntoModel.
 * CreateLinearExtrudedObject*, CreateRevolvedObject and the _Axis/_02 variants open no
 * transaction, so the caller must hold one, and some of them return only the solid as a
 * representation item. Element names carry a running number per object type, kept in one
 * dictionary for the writer's lifetime.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xbim.Ifc;
using Xbim.Ifc4.Kernel;
using Xbim.Ifc4.MeasureResource;
using Xbim.Ifc4;
using Xbim.Ifc4.ProductExtension;
using obmevel.psm_knl;
using Xbim.IO;
using Xbim.Ifc4.GeometricConstraintResource;
using System.IO;
using Xbim.Ifc4.GeometricModelResource;
using Xbim.Ifc4.GeometryResource;
using Xbim.Ifc4.ProfileResource;
using Xbim.Ifc4.PresentationAppearanceResource;
using Xbim.Ifc4.RepresentationResource;
using Xbim.Ifc4.ElectricalDomain;
using Xbim.Ifc4.HvacDomain;
using Xbim.Ifc4.StructuralElementsDomain;
using Xbim.Ifc4.SharedBldgElements;
using System.Drawing;
using Xbim.Common;
using System.Xml.Linq;
using Xbim.Common.Step21;
using System.Windows;
using Xbim.Common.Metadata;
using va = Autodesk.AutoCAD.ApplicationServices;
using vd = Autodesk.AutoCAD.DatabaseServices;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace psm_ifc
{
    /// <summary>
    /// Holds three pieces of state: the open store, its project and the naming counters. None of
    /// the builders check that Model is set, so CreateProject, or an assigned Model, must come
    /// before any of them.
    /// </summary>
    internal class BasicIfcWriter
    {
        /// <summary>
        /// Maps an object type's text to the last number handed out for it. Entries appear on first
        /// use and are not cleared by DisposeIfNeeded or CreateProject, so numbering carries on
        /// across models made by the same writer.
        /// </summary>
        private Dictionary<string, int> _counts = new Dictionary<string, int>();
        /// <summary>
        /// The public setter lets a caller supply its own store. DisposeIfNeeded disposes whatever
        /// is held here and then sets it to null.
        /// </summary>
        public IfcStore Model { get; set; }
        public IfcProject Project { get; private set; }
        /// <summary>
        /// Returns 1 on a key's first call and one more on each later call. Three calls with "Pipe"
        /// give 1, 2 and 3, while "Beam" keeps its own count starting at 1.
        /// </summary>
        private int GenerateNumber(string key)
        {
            if (!_counts.ContainsKey(key))
            {
                _counts.Add(key, 1);
                return 1;
            }
            else
            {
                return ++_counts[key];
            }
        }
        /// <summary>
        /// Picks the IFC element class from the object type and names the element "name #n", with n
        /// from GenerateNumber keyed by the enum's text. Numbering is therefore per type, not per
        /// name: two Pipe elements named A and then B come out as "A #1" and "B #2". The element is
        /// created but not placed or given a shape here.
        /// </summary>
        private IfcElement CreateObject(ObjectTypeEnum t, string name)
        {
            var num = GenerateNumber(t.ToString());
            IfcElement eObj;
            // Column, ShiftedPipe, RectangularPipe, PipeSet and any other type not tested below
            // fall through to IfcCivilElement. Both PolygonalColumn and RectangularColumn become
            // IfcWall.
            if      (t == ObjectTypeEnum.Pipe) eObj = Model.Instances.New<IfcPipeSegment>();
            else if (t == ObjectTypeEnum.Ring || t == ObjectTypeEnum.ProxyElem) eObj = Model.Instances.New<IfcBuildingElementProxy>();
            else if (t == ObjectTypeEnum.PolygonalColumn || t == ObjectTypeEnum.RectangularColumn) eObj = Model.Instances.New<IfcWall>();
            else if (t == ObjectTypeEnum.SlabElement) eObj = Model.Instances.New<IfcSlab>();
            else if (t == ObjectTypeEnum.FootingElement) eObj = Model.Instances.New<IfcFooting>();
            else if (t == ObjectTypeEnum.CabelElement) eObj = Model.Instances.New<IfcCableSegment>();
            else if (t == ObjectTypeEnum.BeamElement) eObj = Model.Instances.New<IfcBeam>();
            else eObj = Model.Instances.New<IfcCivilElement>();
            eObj.Name = string.Format("{0} #{1}", name, num);
            return eObj;
        }
        /// <summary>
        /// A second call finds Model null and does nothing. Project is not cleared and keeps its
        /// reference.
        /// </summary>
        protected void DisposeIfNeeded()
        {
            if (this.Model != null)
            {
                this.Model.Dispose();
                this.Model = null;
            }
        }
        /// <summary>
        /// Any store already in Model is overwritten here, not disposed; DisposeIfNeeded is the
        /// method that releases it. The new store lives only in memory and is not written to a file
        /// here.
        /// </summary>
        protected void CreateProject(string projectName)
        {
            var empCrediantials = new Xbim.Ifc.XbimEditorCredentials
            {
                ApplicationDevelopersName = "Example Developer",
                ApplicationFullName = "Проектная система ПРОФИЛЬ",
                ApplicationIdentifier = "psm_ifc.dll",
                ApplicationVersion = "3.25.422",
                EditorsFamilyName = "САПР",
                EditorsGivenName = "Example User",
                EditorsOrganisationName = "Example Organisation"
            };
            this.Model = IfcStore.Create(empCrediantials, XbimSchemaVersion.Ifc4, XbimStoreType.InMemoryModel);
            // Xbim only allows entities to be created inside a transaction, so the project and its
            // units are made in one that is committed before any builder runs.
            using (var txn = Model.BeginTransaction("Init Model"))
            {
                this.Project = this.Model.Instances.New<IfcProject>();
                // The shape helpers below look up the first IfcGeometricRepresentationContext in
                // the model. That context must therefore exist before any shape is built, or their
                // ContextOfItems stays null.
                Project.Initialize(ProjectUnits.SIUnitsUK);
                Project.Name = projectName;
                txn.Commit();
            }
        }
        /// <summary>
        /// Maps each 0–255 channel of the System.Drawing colour to a 0–1 ratio; for example, R =
        /// 128 gives 128 / 255 ≈ 0.502. The alpha channel is not used. The chain runs from colour
        /// to surface shading to surface style to styled item, and the styled item points at the
        /// body itself, so nothing is returned. The caller must already hold a transaction.
        /// </summary>
        protected void SetColorForBody(IfcRepresentationItem body, Color color)
        {
            var colourRgb = Model.Instances.New<IfcColourRgb>();
            // Multiplying by 1.0 forces floating-point division; integer division would give 0 for
            // every channel below 255.
            colourRgb.Red = (IfcNormalisedRatioMeasure)(color.R * 1.0 / 255);
            colourRgb.Green = (IfcNormalisedRatioMeasure)(color.G * 1.0 / 255);
            colourRgb.Blue = (IfcNormalisedRatioMeasure)(color.B * 1.0 / 255);
            var ssShading = Model.Instances.New<IfcSurfaceStyleShading>();
            ssShading.SurfaceColour = colourRgb;
            var iEntityStyle = Model.Instances.New<IfcSurfaceStyle>();
            iEntityStyle.Styles.Add(ssShading);
            //Associate the colour with the Body of the representation via a Styled Item;
            var styledItem = Model.Instances.New<IfcStyledItem>();
            styledItem.Styles.Add(iEntityStyle);
            styledItem.Item = body;
        }
        /// <summary>
        /// Creates a 2D point, used for profile coordinates in the XY plane of a profile's own
        /// placement.
        /// </summary>
        private IfcCartesianPoint CreatePoint(double x, double y)
        {
            var p = Model.Instances.New<IfcCartesianPoint>();
            p.SetXY(x, y);
            return p;
        }
        /// <summary>
        /// Stores the ratios as given. IFC reads only their proportions, so a caller may pass an
        /// unnormalised vector such as (0, 2, 0).
        /// </summary>
        private IfcDirection CreateDirection(double xs, double ys, double zs)
        {
            var dir = Model.Instances.New<IfcDirection>();
            dir.SetXYZ(xs, ys, zs);
            return dir;
        }
        /// <summary>
        /// Builds an axis that passes through (x0, y0, z0) and points along (xs, ys, zs). Revolve
        /// uses it as the rotation axis in profile coordinates.
        /// </summary>
        private IfcAxis1Placement CreateVector(double xs, double ys, double zs, double x0 = 0, double y0 = 0, double z0 = 0)
        {
            var res = Model.Instances.New<IfcAxis1Placement>();
            var l = Model.Instances.New<IfcCartesianPoint>();
            l.SetXYZ(x0, y0, z0);
            res.Location = l;
            res.Axis = CreateDirection(xs, ys, zs);
            return res;
        }
        /// <summary>
        /// IFC4 defines a hollow circle by its outer radius and the wall thickness inside it, which
        /// must stay below the radius. For example, rIn = 40 and rOut = 50 give Radius = 50 and
        /// WallThickness = 10. Callers are expected to pass rOut &gt; rIn; with no hole left (rIn
        /// &lt;= 0, a disc) the profile is a solid circle of radius rOut.
        /// </summary>
        private IfcCircleProfileDef CreateHollowCircle(double rIn, double rOut)
        {
            if (rIn <= 0) return CreateCircle(rOut);
            // IfcCircleHollowProfileDef derives from IfcCircleProfileDef, so both branches fit the
            // declared return type.
            var profile = Model.Instances.New<IfcCircleHollowProfileDef>();
            profile.Radius = rOut;
            profile.WallThickness = rOut - rIn;
            return profile;
        }
        /// <summary>
        /// Builds a cylinder of radius r whose axis follows the direction from (x0, y0, z0) to (x1,
        /// y1, z1). Its placement sits at (locX, locY, locZ), not at either endpoint. dlina divides
        /// the axis components to make a unit direction, and twice dlina becomes the height.
        /// </summary>
        private IfcRightCircularCylinder ObjCylinder(double r, double x0, double y0, double z0, double x1, double y1, double z1, double locX, double locY, double locZ)
        {
            var dlina = Utils.Module(x0, y0, z0, x1, y1, z1);
            var ifcDirection = (IfcDirection)Model.Instances.New(typeof(IfcDirection));
            ifcDirection.SetXYZ((x1 - x0) / dlina, (y1 - y0) / dlina, (z1 - z0) / dlina);
            var ifcDirection1 = (IfcDirection)Model.Instances.New(typeof(IfcDirection));
            // The reference direction is square to the axis in plan, or along X for an upright axis.
            ifcDirection1.SetXYZ(x1 == x0 && y1 == y0 ? 1 : y0 - y1, x1 - x0, 0);
            var ifcAxis2Placement3D = (IfcAxis2Placement3D)Model.Instances.New(typeof(IfcAxis2Placement3D));
            ifcAxis2Placement3D.Axis = ifcDirection;
            ifcAxis2Placement3D.RefDirection = ifcDirection1;
            var ifcCartesianPoint = Model.Instances.New<IfcCartesianPoint>();
            ifcCartesianPoint.SetXYZ(locX, locY, locZ);
            ifcAxis2Placement3D.Location = ifcCartesianPoint;
            var ifcRightCircularCylinder = Model.Instances.New<IfcRightCircularCylinder>();
            ifcRightCircularCylinder.Radius = r;
            ifcRightCircularCylinder.Height = 2 * dlina;
            ifcRightCircularCylinder.Position = ifcAxis2Placement3D;
            return ifcRightCircularCylinder;
        }
        /// <summary>
        /// Like the other IFC parameterised profiles, this circle is centred on the origin of its
        /// position.
        /// </summary>
        private IfcCircleProfileDef CreateCircle(double r)
        {
            var profile = Model.Instances.New<IfcCircleProfileDef>();
            profile.Radius = r;
            return profile;
        }
        /// <summary>
        /// Builds an eccentric ring: the outer circle is centred on the profile origin and the void
        /// is centred at (shiftX, shiftY). For example, rOut = 50, rIn = 40 and a shift of (5, 0)
        /// put the void over x −35..45, leaving a wall 5 thick on +X and 15 thick on −X. The void
        /// must stay inside the outer circle for the profile to be a valid ring.
        /// </summary>
        private IfcArbitraryProfileDefWithVoids CreateShiftedHollowCircle(double rIn, double rOut, double shiftX, double shiftY)
        {
            var circleOut = Model.Instances.New<IfcCircle>();
            circleOut.Radius = rOut;
            var centre = Model.Instances.New<IfcAxis2Placement2D>();
            centre.Location = CreatePoint(0, 0);
            circleOut.Position = centre;
            var circleIn = Model.Instances.New<IfcCircle>();
            circleIn.Radius = rIn;
            var shiftPoint = Model.Instances.New<IfcCartesianPoint>();
            shiftPoint.SetXY(shiftX, shiftY);
            var placement = Model.Instances.New<IfcAxis2Placement2D>();
            placement.Location = shiftPoint;
            circleIn.Position = placement;
            var shiftedCircle = Model.Instances.New<IfcArbitraryProfileDefWithVoids>();
            shiftedCircle.OuterCurve = circleOut;
            shiftedCircle.InnerCurves.Add(circleIn);
            return shiftedCircle;
        }
        /// <summary>
        /// The rectangle is centred on the profile origin, as IFC parameterised profiles are: w =
        /// 400 and h = 200 span x −200..200 and y −100..100.
        /// </summary>
        private IfcRectangleProfileDef CreateRectangle(double w, double h)
        {
            var profile = Model.Instances.New<IfcRectangleProfileDef>();
            profile.XDim = w;
            profile.YDim = h;
            return profile;
        }
        /// <summary>
        /// Unlike CreateRectangle, this outline has a corner at the profile origin and spans (0, 0)
        /// to (w, h). It is closed by repeating the first point, and it runs counter-clockwise.
        /// </summary>
        private IfcPolyline CreateRectPolyline(double w, double h)
        {
            var polyline = Model.Instances.New<IfcPolyline>();
            polyline.Points.Add(CreatePoint(0, 0));
            polyline.Points.Add(CreatePoint(w, 0));
            polyline.Points.Add(CreatePoint(w, h));
            polyline.Points.Add(CreatePoint(0, h));
            polyline.Points.Add(CreatePoint(0, 0));
            return polyline;
        }
        /// <summary>
        /// Draws a closed outline centred on the origin, running counter-clockwise from the
        /// top-left corner. For example, w = 4 and h = 2 halve to 2 and 1, giving corners at (±2,
        /// ±1).
        /// </summary>
        private IfcPolyline CreateRectPolylineCnt(double w, double h)
        {
            w = w / 2;
            h = h / 2;
            var polyline = Model.Instances.New<IfcPolyline>();
            polyline.Points.Add(CreatePoint(-w, h));
            polyline.Points.Add(CreatePoint(-w, -h));
            polyline.Points.Add(CreatePoint(w, -h));
            polyline.Points.Add(CreatePoint(w, h));
            polyline.Points.Add(CreatePoint(-w, h));
            return polyline;
        }
        /// <summary>
        /// XDim and YDim are the outer sizes, and WallThickness is taken inward on every side. For
        /// example, 300 × 200 with a wall of 10 leaves a 280 × 180 opening.
        /// </summary>
        private IfcRectangleHollowProfileDef CreateHollowRectangle(double w, double h, double wallSize)
        {
            var profile = Model.Instances.New<IfcRectangleHollowProfileDef>();
            profile.XDim = w;
            profile.YDim = h;
            profile.WallThickness = wallSize;
            return profile;
        }
        /// <summary>
        /// Item1 is read as X and Item2 as Y, in order, and the resulting outline is relative to
        /// the profile origin. An empty sequence makes First() throw InvalidOperationException.
        /// </summary>
        private IfcArbitraryClosedProfileDef CreatePolygon(IEnumerable<(double, double)> points)
        {
            var polyline = Model.Instances.New<IfcPolyline>();
            foreach (var point in points)
            {
                var p = Model.Instances.New<IfcCartesianPoint>();
                p.SetXY(point.Item1, point.Item2);
                polyline.Points.Add(p);
            }
            // When the first and last points are not Equal, a new point with the first point's X
            // and Y is appended so that the outer curve closes.
            if (!polyline.Points.First().Equals(polyline.Points.Last()))
            {
                var p = Model.Instances.New<IfcCartesianPoint>();
                p.SetXY(polyline.Points.First().X, polyline.Points.First().Y);
                polyline.Points.Add(p);
            }
            var profile = Model.Instances.New<IfcArbitraryClosedProfileDef>();
            profile.OuterCurve = polyline;
            return profile;
        }
        /// <summary>
        /// Places xCount × yCount copies of a profile on a grid at (x0 + i·xShift, y0 + j·yShift),
        /// with i in the outer loop. For example, 2 × 3 with shifts of 100 and 50 gives six
        /// profiles at x ∈ {0, 100} and y ∈ {0, 50, 100}. The grid grows from the origin toward +X
        /// and +Y and is not centred. A zero count leaves Profiles empty.
        /// </summary>
        private IfcCompositeProfileDef CreateRectangularPattern(Func<IfcParameterizedProfileDef> createFunction,
            int xCount, int yCount, double xShift, double yShift, double x0 = 0, double y0 = 0)
        {
            var patterns = Model.Instances.New<IfcCompositeProfileDef>();
            for (int i = 0; i < xCount; i++)
            {
                for (int j = 0; j < yCount; j++)
                {
                    // The factory must return a new profile on every call, because Position is
                    // overwritten below. A shared instance would end up with only the last grid
                    // position.
                    var p = createFunction.Invoke();

                    var point = Model.Instances.New<IfcCartesianPoint>();
                    point.SetXY(x0 + i * xShift, y0 + j * yShift);
                    var placement = Model.Instances.New<IfcAxis2Placement2D>();
                    placement.Location = point;
                    p.Position = placement;
                    patterns.Profiles.Add(p);
                }
            }
            return patterns;
        }
        /// <summary>
        /// Works like CreateRectangularPattern, but adds each grid entry as a void curve inside the
        /// given outer curve. Hole positions use the same coordinates as the outer curve, so their
        /// meaning depends on whether that outline is centred or has a corner at the origin.
        /// </summary>
        private IfcArbitraryProfileDefWithVoids CreateRectangularHolesPattern(IfcCurve outerCurve, 
            Func<IfcConic> innerCurveCreator,
            int xCount, int yCount, double xShift, double yShift, double x0 = 0, double y0 = 0)
        {
            var patterns = Model.Instances.New<IfcArbitraryProfileDefWithVoids>();
            patterns.OuterCurve = outerCurve;
            for (int i = 0; i < xCount; i++)
            {
                for (int j = 0; j < yCount; j++)
                {
                    var p = innerCurveCreator.Invoke();

                    var point = Model.Instances.New<IfcCartesianPoint>();
                    point.SetXY(x0 + i * xShift, y0 + j * yShift);
                    var placement = Model.Instances.New<IfcAxis2Placement2D>();
                    placement.Location = point;
                    p.Position = placement;
                    patterns.InnerCurves.Add(p);
                }
            }
            return patterns;
        }
        /// <summary>
        /// Extrudes a profile between two kernel points, with both heights lowered by z0. Depth is
        /// the 3D distance between the points, where z0 cancels out. The direction is from the
        /// first point to the second. With both points at x = y = 0, as the callers here use them,
        /// this comes to direction (0, 0, H2 − H1) and depth |H2 − H1|.
        /// </summary>
        private IfcProductDefinitionShape LinearExtrudeAxis(IfcProfileDef @base, psm_Kernel.piket p3d1, psm_Kernel.piket p3d2, double z0, Color? color = null)
        {
            var extrudedAreaSolid = Model.Instances.New<IfcExtrudedAreaSolid>();
            extrudedAreaSolid.Depth = Utils.Module(p3d1.x, p3d1.y, p3d1.H1.H - z0, p3d2.x, p3d2.y, p3d2.H1.H - z0);
            extrudedAreaSolid.SweptArea = @base;
            extrudedAreaSolid.ExtrudedDirection = Model.Instances.New<IfcDirection>();
            // The direction is left unnormalised; IFC reads only its ratios, so (0, 0, 3) and (0,
            // 0, 1) point the same way and Depth alone sets the length.
            extrudedAreaSolid.ExtrudedDirection.SetXYZ(p3d2.x - p3d1.x, p3d2.y - p3d1.y, p3d2.H1.H - p3d1.H1.H);
            var l = Model.Instances.New<IfcCartesianPoint>();
            // For example, z0 = 2, H1 = 5 and H2 = 8 start the solid at local height 3 and run it
            // 3 up to height 6.
            l.SetXYZ(p3d1.x, p3d1.y, p3d1.H1.H - z0);
            extrudedAreaSolid.Position = Model.Instances.New<IfcAxis2Placement3D>();
            extrudedAreaSolid.Position.Location = l;
            if (color != null) SetColorForBody(extrudedAreaSolid, color.Value);
            // Shape representation
            var sr = Model.Instances.New<IfcShapeRepresentation>();
            // FirstOrDefault takes whichever geometric context the store lists first. If there is
            // none, ContextOfItems stays null.
            var modelContext = Model.Instances
                .OfType<IfcGeometricRepresentationContext>()
                .FirstOrDefault();
            sr.ContextOfItems = modelContext; //must be set
            sr.RepresentationType = "SweptSolid"; //must be set
            sr.RepresentationIdentifier = "Body"; //must be set
            sr.Items.Add(extrudedAreaSolid);
            var productShape = Model.Instances.New<IfcProductDefinitionShape>();
            productShape.Representations.Add(sr);
            return productShape;
        }
        /// <summary>
        /// Always sweeps from the local origin along local +Z for the given length. PutIntoModel
        /// then turns local Z onto the element's axis, so the profile lies square to that axis.
        /// </summary>
        private IfcProductDefinitionShape LinearExtrude(IfcProfileDef @base, double length, Color? color = null)
        {
            var extrudedAreaSolid = Model.Instances.New<IfcExtrudedAreaSolid>();
            extrudedAreaSolid.Depth = length;
            extrudedAreaSolid.SweptArea = @base;
            extrudedAreaSolid.ExtrudedDirection = Model.Instances.New<IfcDirection>();
            extrudedAreaSolid.ExtrudedDirection.SetXYZ(0, 0, 1);
            var l = Model.Instances.New<IfcCartesianPoint>();
            l.SetXYZ(0, 0, 0);
            extrudedAreaSolid.Position = Model.Instances.New<IfcAxis2Placement3D>();
            extrudedAreaSolid.Position.Location = l;
            if (color != null) SetColorForBody(extrudedAreaSolid, color.Value);
            // Shape representation
            var sr = Model.Instances.New<IfcShapeRepresentation>();
            var modelContext = Model.Instances
                .OfType<IfcGeometricRepresentationContext>()
                .FirstOrDefault();
            sr.ContextOfItems = modelContext; //must be set
            sr.RepresentationType = "SweptSolid"; //must be set
            sr.RepresentationIdentifier = "Body"; //must be set
            sr.Items.Add(extrudedAreaSolid);
            var productShape = Model.Instances.New<IfcProductDefinitionShape>();
            productShape.Representations.Add(sr);
            return productShape;
        }
        /// <summary>
        /// Places an element with its local Z along dir, anchored at (x0, y0, z0), and records it
        /// in the storey. When refDir is null, local X comes from (rdX, rdY, 0). IFC projects that
        /// direction onto the plane square to the axis, so it needs only to be non-parallel to dir.
        /// </summary>
        protected void PutIntoModel(IfcBuildingStorey parent, IfcElement obj,
            double x0, double y0, double z0,
            IfcDirection dir, IfcDirection refDir = null,
            int rdX = 0, int rdY = 1)
        {
            var point = Model.Instances.New<IfcCartesianPoint>();
            point.SetXYZ(x0, y0, z0);
            var placement = Model.Instances.New<IfcAxis2Placement3D>();
            placement.Location = point;
            placement.Axis = dir;
            if (refDir == null)
            {
                placement.RefDirection = Model.Instances.New<IfcDirection>();
                placement.RefDirection.SetXYZ(rdX, rdY, 0);
            }
            else
            {
                placement.RefDirection = refDir;
            }
            // No PlacementRelTo is set, so under IFC rules the placement is relative to the world
            // coordinate system, not to the storey's placement.
            var localPlacement = Model.Instances.New<IfcLocalPlacement>();
            localPlacement.RelativePlacement = placement;
            obj.ObjectPlacement = localPlacement;
            // AddElement, an Xbim extension, records the element as contained in the given storey.
            parent.AddElement(obj);
        }
        /// <summary>
        /// Returns the cylinder itself as a representation item instead of a placed element.
        /// Returns null when parent is null. The caller must hold a transaction.
        /// </summary>
        public IfcRepresentationItem CreateLinearExtrudedObject_Axis_01(IfcBuildingStorey parent,
            ObjectTypeEnum type,
            double r,
            string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double locZ, Color? color = null, int rdX = 1, int rdY = 0)
        {
            if (parent == null) return null;

            var obj = CreateObject(type, objName);

            var cylinder = ObjCylinder(r, x0, y0, z0, x1, y1, z1, 0, 0, locZ);

            // Shape representation
            var sr = Model.Instances.New<IfcShapeRepresentation>();
            var modelContext = Model.Instances
                .OfType<IfcGeometricRepresentationContext>()
                .FirstOrDefault();
            sr.ContextOfItems = modelContext; //must be set
            sr.RepresentationType = "SweptSolid"; //must be set
            sr.RepresentationIdentifier = "Body"; //must be set
            sr.Items.Add(cylinder);


            var productShape = Model.Instances.New<IfcProductDefinitionShape>();
            productShape.Representations.Add(sr);
            // Reads back the only item just added, through the first representation and then its
            // first item; that item is the cylinder.
            return productShape.Representations.AsEnumerable().ElementAt(0).Items.ElementAt(0);
        }
        /// <summary>
        /// Builds a vertical solid from height z0 to height z1 with no element, placement or
        /// storey. For example, z0 = 1 and z1 = 4 give a start at height 1, direction (0, 0, 3) and
        /// depth 3; if z1 &lt; z0, the direction points down.
        /// </summary>
        public IfcRepresentationItem CreateLinearExtrudedObject_Axis_02(IfcProfileDef @base,
            double z0, double z1, Color? color = null)
        {
            var productShape = LinearExtrudeAxis(@base, new psm_Kernel.piket(0, 0, new psm_Kernel.descrH(z0)), new psm_Kernel.piket(0, 0, new psm_Kernel.descrH(z1)), 0, color);
            return productShape.Representations.AsEnumerable().ElementAt(0).Items.ElementAt(0);
        }
        /// <summary>
        /// Builds the body in local heights z0 − zBase to z1 − zBase and anchors the element at
        /// (x0, y0, zBase), with local Z along the unit axis. For a vertical axis with z0 = 3, z1 =
        /// 6 and zBase = 1, the anchor is at height 1 and the solid starts 2 up and runs 3,
        /// covering world heights 3 to 6. rdX and rdY are passed on without the in-plan adjustment
        /// that CreateLinearExtrudedObject makes.
        /// </summary>
        public IfcElement CreateLinearExtrudedObject_Axis(IfcBuildingStorey parent,
            ObjectTypeEnum type, IfcProfileDef @base,
            string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double zBase, Color? color = null, int rdX = 1, int rdY = 0)
        {
            if (parent == null) return null;

            var obj = CreateObject(type, objName);

            var length = Utils.Module(x0, y0, z0, x1, y1, z1);
            var productShape = LinearExtrudeAxis(@base, new psm_Kernel.piket(0, 0, new psm_Kernel.descrH(z0)), new psm_Kernel.piket(0, 0, new psm_Kernel.descrH(z1)), zBase, color);
            obj.Representation = productShape;
            var dir = Model.Instances.New<IfcDirection>();
            dir.SetXYZ((x1 - x0) / length, (y1 - y0) / length, (z1 - z0) / length);
            PutIntoModel(parent, obj, x0, y0, zBase, dir, null, rdX, rdY);
            return obj;
        }
        /// <summary>
        /// Extrudes the profile from (x0, y0, z0) toward (x1, y1, z1) by the length between them.
        /// Returns null for a missing parent or a zero length. The caller must hold a transaction.
        /// </summary>
        public IfcElement CreateLinearExtrudedObject(IfcBuildingStorey parent,
            ObjectTypeEnum type, IfcProfileDef @base,
            string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            Color? color = null, int rdX = 1, int rdY = 0)
        {
            if (parent == null) return null;

            var obj = CreateObject(type, objName);

            var length = Utils.Module(x0, y0, z0, x1, y1, z1);
            // This check comes before the division below; with length 0 every direction ratio
            // would become NaN.
            if (length == 0)
            {
                return null;
            }
            var productShape = LinearExtrude(@base, length, color);
            obj.Representation = productShape;
            var dir = Model.Instances.New<IfcDirection>();
            dir.SetXYZ((x1 - x0) / length, (y1 - y0) / length, (z1 - z0) / length);
            // An axis along (rdX, rdY, 0) in plan, level or sloped, leaves no local X or one nearly
            // up: the reference direction is then turned square to the axis in plan, to its left, so
            // the profile's Y stays up.
            if ((x1 != x0 || y1 != y0) && (x1 - x0) * rdY == (y1 - y0) * rdX) { rdX = Math.Sign(y0 - y1); rdY = Math.Sign(x1 - x0); }
            // For example, (0, 0, 0)→(10, 0, 5) with the default (1, 0) satisfies the test above,
            // since 10·0 = 0·1, and becomes (0, 1, 0). For (0, 0, 0)→(3, 4, 0), 3·0 ≠ 4·1, so (1,
            // 0) is kept. Math.Sign limits the new values to −1, 0 or 1.
            PutIntoModel(parent, obj, x0, y0, z0, dir, null, rdX, rdY);
            return obj;
        }
        /// <summary>
        /// Converts the angle from degrees to radians; for example, 90 becomes π/2 ≈ 1.5708. The
        /// rotation axis runs parallel to the profile's X and passes through (0, r), so r is the
        /// distance from the profile origin to the bend centre.
        /// </summary>
        private IfcProductDefinitionShape Revolve(IfcProfileDef @base, double r, double angle, Color? color = null)
        {
            angle = angle * Math.PI / 180;
            var extrudedAreaSolid = Model.Instances.New<IfcRevolvedAreaSolid>();
            extrudedAreaSolid.Axis = CreateVector(1, 0, 0, 0, r, 0);
            extrudedAreaSolid.Angle = angle;
            extrudedAreaSolid.SweptArea = @base;
            if (color != null) SetColorForBody(extrudedAreaSolid, color.Value);
            // Shape representation
            var sr = Model.Instances.New<IfcShapeRepresentation>();
            var modelContext = Model.Instances
                .OfType<IfcGeometricRepresentationContext>()
                .FirstOrDefault();
            sr.ContextOfItems = modelContext; //must be set
            sr.RepresentationType = "SweptSolid"; //must be set
            sr.RepresentationIdentifier = "Body"; //must be set
            sr.Items.Add(extrudedAreaSolid);
            var productShape = Model.Instances.New<IfcProductDefinitionShape>();
            productShape.Representations.Add(sr);
            return productShape;
        }
        /// <summary>
        /// Unlike the linear builders, this method has no null check on parent before PutIntoModel
        /// uses it. zDir defaults to world Z. A null xDir makes PutIntoModel build local X from (0,
        /// 1, 0). The caller must hold a transaction.
        /// </summary>
        public IfcElement CreateRevolvedObject(IfcBuildingStorey parent,
            ObjectTypeEnum type, IfcProfileDef @base,
            string objName,
            double x0, double y0, double z0,
            double r, double angle,
            IfcDirection zDir = null, IfcDirection xDir = null, Color? color = null)
        {
            var obj = CreateObject(type, objName);

            var productShape = Revolve(@base, r, angle, color);
            obj.Representation = productShape;

            if (zDir == null)
            {
                zDir = Model.Instances.New<IfcDirection>();
                zDir.SetXYZ(0, 0, 1);
            }
            PutIntoModel(parent, obj, x0, y0, z0, zDir, xDir, 0, 1);
            return obj;
        }
        /// <summary>
        /// Local Z is set to world Y and local X to world Z, so local Y = Z × X comes out as world
        /// X. The revolve axis therefore runs vertically, offset revolveR along world X, and the
        /// sweep bends in plan.
        /// </summary>
        public IfcElement CreateHorizontalRevolvedColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double columnR, double revolveR, double revolveAngle, Color? color = null)
        {
            return CreateRevolvedColumn(parent, objName, x0, y0, z0, columnR, revolveR, revolveAngle, 0, 1, 0,
                0, 0, 1, color);
        }
        /// <summary>
        /// Its default directions, Z = (0, 0, 1) and X = (0, 1, 0), differ from the other revolved
        /// builders, which default to Z = (0, 1, 0) and X = (0, 0, 1). With these defaults the
        /// circle lies flat and turns about a horizontal axis parallel to world Y.
        /// </summary>
        public IfcElement CreateRevolvedColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double columnR,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 0, double zZ = 1,
            double xX = 0, double xY = 1, double xZ = 0,
            Color? color = null)
        {
            // Each builder commits its own transaction. If an exception escapes before Commit,
            // disposing the transaction uncommitted rolls back what was created in it.
            using (var txn = Model.BeginTransaction("Create Revolved Column"))
            {
                var profile = CreateCircle(columnR);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.Column, profile, objName, x0, y0, z0,
                    revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedPipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, 
            double rIn, double rOut, double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0, 
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Pipe"))
            {
                // With rIn ≤ 0 the swept profile is a solid disc of radius rOut rather than a
                // ring.
                var profile = CreateHollowCircle(rIn, rOut); var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.Pipe, profile,
                    objName, x0, y0, z0, revolveR, revolveAngle,
                    zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedShiftedPipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double rIn,
            double rOut, double shiftX, double shiftY,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Shifted Pipe"))
            {
                // ShiftedPipe is not tested in CreateObject, so the element becomes an
                // IfcCivilElement.
                var profile = CreateShiftedHollowCircle(rIn, rOut, shiftX, shiftY);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.ShiftedPipe, profile,
                    objName, x0, y0, z0, revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedRectangularColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double w, double h,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Rectangular Column"))
            {
                // The rectangle is centred, so revolveR is measured from its centre to the bend
                // axis.
                var profile = CreateRectangle(w, h);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.RectangularColumn, profile, objName, x0, y0, z0,
                    revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedRectangularPipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double w, double h, double wallSize,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Rectangular Pipe"))
            {
                var profile = CreateHollowRectangle(w, h, wallSize);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.RectangularPipe, profile,
                    objName, x0, y0, z0, revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedPolygonalColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, IEnumerable<(double, double)> polygon,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Polygonal Column"))
            {
                // Polygon vertices are relative to the profile origin, and revolveR offsets the
                // bend axis from that origin, not from the shape's centre.
                var profile = CreatePolygon(polygon);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.PolygonalColumn, profile, objName, x0, y0, z0,
                    revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedPipeSet(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0,
            double rIn, double rOut, int xCount, int yCount, double xShift, double yShift,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved PipeSet"))
            {
                // The pipes sit at different distances from the bend axis; for example, with
                // yShift = 100, the second row's origin is 100 closer to the axis line at (0,
                // revolveR).
                var profile = CreateRectangularPattern(() => CreateHollowCircle(rIn, rOut),
                    xCount, yCount, xShift, yShift);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.PipeSet, profile, objName, x0, y0, z0,
                    revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        public IfcElement CreateRevolvedRectangularColumnWithHoleSet(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0,
            double w, double h,
            double xHole0, double yHole0, int xHolesCount, int yHolesCount, 
            double xShift, double yShift,
            double holeR,
            double revolveR, double revolveAngle,
            double zX = 0, double zY = 1, double zZ = 0,
            double xX = 0, double xY = 0, double xZ = 1,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Revolved Holed Rectangle"))
            {
                // The corner-origin outline spans (0, 0) to (w, h), so xHole0 and yHole0 here are
                // measured from a corner. The linear CreateRectangularColumnWithHoleSet measures
                // them from the centre instead.
                var rectPolyline = CreateRectPolyline(w, h);
                var profile = CreateRectangularHolesPattern(rectPolyline, () =>
                {
                    var p = Model.Instances.New<IfcCircle>();
                    p.Radius = holeR;
                    return p;
                }, xHolesCount, yHolesCount, xShift, yShift, xHole0, yHole0);
                var zDir = CreateDirection(zX, zY, zZ);
                var xDir = CreateDirection(xX, xY, xZ);
                var col = CreateRevolvedObject(parent, ObjectTypeEnum.PipeSet, profile, objName, x0, y0, z0,
                    revolveR, revolveAngle, zDir, xDir, color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// Column is not tested in CreateObject, so the element becomes an IfcCivilElement. For a
        /// zero-length axis, null is returned after the commit.
        /// </summary>
        public IfcElement CreateColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1, double r,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Column"))
            {
                var profile = CreateCircle(r);
                var col = CreateLinearExtrudedObject(parent, ObjectTypeEnum.Column, profile, objName, x0, y0, z0, x1, y1, z1,
                    color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// Returns the cylinder representation item from CreateLinearExtrudedObject_Axis_01, not an
        /// element. locZ sets the height of the cylinder's placement.
        /// </summary>
        public IfcRepresentationItem CreateColumn_Axis(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1, double r,
            double locZ, Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Column"))
            {
                var col = CreateLinearExtrudedObject_Axis_01(parent, ObjectTypeEnum.Column, r, objName, x0, y0, z0, x1, y1, z1, locZ,
                    color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// type selects the element class through CreateObject; for example, the default Pipe gives
        /// IfcPipeSegment and CabelElement gives IfcCableSegment.
        /// </summary>
        public IfcElement CreatePipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double rIn, double rOut, ObjectTypeEnum type = ObjectTypeEnum.Pipe,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Pipe"))
            {
                var profile = CreateHollowCircle(rIn, rOut);
                var col = CreateLinearExtrudedObject(parent, type, profile, objName, x0, y0, z0, x1, y1, z1, color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// The void is offset by (shiftX, shiftY) from the outer circle's centre, so the wall
        /// thickness varies around the ring.
        /// </summary>
        public IfcElement CreateShiftedPipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double rIn, double rOut, double shiftX, double shiftY,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Shifted Pipe"))
            {
                var profile = CreateShiftedHollowCircle(rIn, rOut, shiftX, shiftY);
                var col = CreateLinearExtrudedObject(parent, ObjectTypeEnum.ShiftedPipe, profile, objName, x0, y0, z0, x1, y1, z1,
                    color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// eType selects the element class; RectangularColumn and PolygonalColumn become IfcWall,
        /// and SlabElement becomes IfcSlab.
        /// </summary>
        public IfcElement CreateRectangularColumn(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            ObjectTypeEnum eType, double w, double h,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Rectangular Column"))
            {
                var profile = CreateRectangle(w, h);
                var col = CreateLinearExtrudedObject(parent, eType, profile, objName, x0, y0, z0, x1, y1, z1,
                    color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// The hollow rectangle is centred on the axis, and wallSize is taken inward from w and h.
        /// </summary>
        public IfcElement CreateRectangularPipe(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double w, double h, double wallSize,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Rectangular Pipe"))
            {
                var profile = CreateHollowRectangle(w, h, wallSize);
                var col = CreateLinearExtrudedObject(parent, ObjectTypeEnum.RectangularPipe, profile, objName, x0, y0, z0, x1, y1, z1,
                    color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// rdx and rdY seed local X and may be replaced inside CreateLinearExtrudedObject when they
        /// lie along the axis in plan.
        /// </summary>
        public IfcElement CreatePolygonalColumn(IfcBuildingStorey parent, string objName, 
            double x0, double y0, double z0, double x1, double y1, double z1, 
            IEnumerable<(double, double)> polygon, ObjectTypeEnum eType, Color? color = null, int rdx = 1, int rdY = 0)
        {
            using (var txn = Model.BeginTransaction("Create Polygonal Column"))
            {
                var profile = CreatePolygon(polygon);
                var col = CreateLinearExtrudedObject(parent, eType, profile, objName, x0, y0, z0, x1, y1, z1,
                    color, rdx, rdY);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// Returns only the solid, from height z0 to height z1 with no element or storey, but still
        /// inside its own committed transaction.
        /// </summary>
        public IfcRepresentationItem CreatePolygonalColumn_02(double z0, double z1, IEnumerable<(double, double)> polygon, Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Polygonal Column"))
            {
                var profile = CreatePolygon(polygon);
                var col = CreateLinearExtrudedObject_Axis_02(profile, z0, z1, color);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// zbase is the height of the element's anchor, and the body's heights are stored relative
        /// to it.
        /// </summary>
        public IfcElement CreatePolygonalColumn_Axis(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1, double zbase,
            IEnumerable<(double, double)> polygon, ObjectTypeEnum eType, Color? color = null, int rdx = 1, int rdY = 0)
        {
            using (var txn = Model.BeginTransaction("Create Polygonal Column"))
            {
                var profile = CreatePolygon(polygon);
                var col = CreateLinearExtrudedObject_Axis(parent, eType, profile, objName, x0, y0, z0, x1, y1, z1,
                    zbase, color, rdx, rdY);
                txn.Commit();
                return col;
            }
        }
        /// <summary>
        /// Builds xCount × yCount rings in a grid that starts on the axis and grows toward local +X
        /// and +Y. For example, 2 × 2 with shifts of 100 gives ring centres at (0, 0), (100, 0),
        /// (0, 100) and (100, 100).
        /// </summary>
        public IfcElement CreatePipeSet(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1, double rIn, double rOut,
            int xCount, int yCount, double xShift, double yShift,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Pipe Set"))
            {
                var profile = CreateRectangularPattern(() => CreateHollowCircle(rIn, rOut), 
                    xCount, yCount, xShift, yShift);
                var pipe = CreateLinearExtrudedObject(parent, ObjectTypeEnum.PipeSet, profile, objName, x0, y0, z0, x1, y1, z1,
                    color);
                txn.Commit();
                return pipe;
            }
        }
        /// <summary>
        /// The outline is centred, so the holes are measured from the axis. For example, w = 400,
        /// xHole0 = −100, three holes and xShift = 100 give holes at x = −100, 0 and 100, inside
        /// the span −200..200. ProxyElem becomes IfcBuildingElementProxy.
        /// </summary>
        public IfcElement CreateRectangularColumnWithHoleSet(IfcBuildingStorey parent, string objName,
            double x0, double y0, double z0, double x1, double y1, double z1,
            double w, double h, 
            double xHole0, double yHole0, int xHolesCount, int yHolesCount,
            double xShift, double yShift,
            double holeR,
            Color? color = null)
        {
            using (var txn = Model.BeginTransaction("Create Holed Cuboid"))
            {
                var rectPolyline = CreateRectPolylineCnt(w, h);
                var profile = CreateRectangularHolesPattern(rectPolyline, () =>
                {
                    var p = Model.Instances.New<IfcCircle>();
                    p.Radius = holeR;
                    return p;
                }, xHolesCount, yHolesCount, xShift, yShift, xHole0, yHole0);
                var pipe = CreateLinearExtrudedObject(parent, ObjectTypeEnum.ProxyElem, profile, objName, 
                    x0, y0, z0, x1, y1, z1, color);
                txn.Commit();
                return pipe;
            }
        }
    }
}
