/*
 * Builds an IFC4 model with the Xbim toolkit for utility-network designs and saves it to a file. A
 * caller runs Init to start a fresh model and store the output path. It then builds the spatial
 * tree with Add_Site, Add_Building and Add_BuildingStorey, adds geometry (rings, wells, channel
 * pieces) and property sets to elements under a storey, and ends with Finish, which saves and
 * disposes the model. Every edit goes through Model from BasicIfcWriter inside a transaction that
 * the method opens and commits itself, and these transactions run one after another, never inside
 * each other. Ring and channel sizes arrive in millimetres and are divided by 1000, while plan
 * coordinates and levels are used as given.
 */
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.Sec_Clsses;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using milevo;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using Xbim.Ifc4.Interfaces;
using Xbim.Ifc4.Kernel;
using Xbim.Ifc4.MeasureResource;
using Xbim.Ifc4.PropertyResource;
using System.ComponentModel;
using psm_ifc;

namespace psm_ifc
{
    /// <summary>
    /// Extends BasicIfcWriter, whose Model, Project and geometry helpers (CreatePipe,
    /// CreatePolygonalColumn, CreateRectangularColumn, SetColorForBody for solids) do the low-level
    /// work; the methods here choose sizes, names and levels, stack parts on top of each other and
    /// attach property sets to the results.
    /// </summary>
    internal class IcfWriter : BasicIfcWriter
    {
        /// <summary>
        /// Output path stored by Init and read by Finish; it stays null until Init runs, so Finish
        /// needs Init to have been called first.
        /// </summary>
        string _fileName;

        int _pipeNo = 0;
        public IcfWriter()
            : base()
        {
        }

        /// <summary>
        /// Starts a new model. DisposeIfNeeded runs before anything else so a writer reused for a
        /// second file releases the model left from the first; CreateProject then makes the project
        /// root that Add_Site attaches sites to.
        /// </summary>
        public void Init(string fileName, string projectName)
        {
            DisposeIfNeeded();
            _fileName = fileName;

            CreateProject(projectName);
        }

        public Xbim.Ifc4.ProductExtension.IfcSite Add_Site(string siteName)
        {

            // Xbim requires model edits to happen inside a transaction, so the site, its placement
            // and its link to the project are all created within this one.
            using (var transaction = Model.BeginTransaction("Create Site"))
            {
                var site = Model.Instances.New<Xbim.Ifc4.ProductExtension.IfcSite>();
                site.Name = siteName;
                // ELEMENT marks the site as one complete spatial unit rather than a complex of
                // several sites or a part of one.
                site.CompositionType = Xbim.Ifc4.Interfaces.IfcElementCompositionEnum.ELEMENT;

                // create local placement with cartesian point for the location
                var ifcLocalPlacement = Model.Instances.New<Xbim.Ifc4.GeometricConstraintResource.IfcLocalPlacement>();
                // The local placement is given no parent placement, so it is measured from the
                // world coordinate system.
                site.ObjectPlacement = ifcLocalPlacement;
                var ifcAxisPlacement = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcAxis2Placement3D>();
                ifcLocalPlacement.RelativePlacement = ifcAxisPlacement;
                // The axis placement gets only a location at the origin; with no axis or reference
                // direction set, the IFC defaults apply, Z up and X along world X.
                ifcAxisPlacement.Location = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0));

                // add the site (establishes the absolute placement of the geometry)
                Project.AddSite(site);

                // Commit makes the site and its link permanent; leaving the using block without it
                // would roll them back when the transaction is disposed.
                transaction.Commit();

                return site;
            }

        }

        /// <summary>
        /// Removes an element from the model that owns parent, matched by GlobalId rather than by
        /// object reference, so an element object that is not itself the instance held by that
        /// model is still resolved. When no element has that id, nothing is deleted and the empty
        /// transaction is committed.
        /// </summary>
        public void DELETE_ELEM(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, Xbim.Ifc4.ProductExtension.IfcElement e)
        {
            using (var transaction = parent.Model.BeginTransaction("Delete element"))
            {
                // The search covers every IfcElement in the model, not only those contained in
                // parent.
                var z = parent.Model.Instances.OfType<Xbim.Ifc4.ProductExtension.IfcElement>().FirstOrDefault(x => x.GlobalId == e.GlobalId);
                if (z != null)
                    parent.Model.Delete(z);

                transaction.Commit();
            }
        }

        /// <summary>
        /// Creates a building named after trs.SolutionName with the same origin placement as
        /// Add_Site and adds it to parent; the returned building is what Add_BuildingStorey and
        /// Create_Buiding_Properties take.
        /// </summary>
        public Xbim.Ifc4.ProductExtension.IfcBuilding Add_Building(Xbim.Ifc4.ProductExtension.IfcSite parent, Trassa trs, string devOrg)
        {
            using (var transaction = Model.BeginTransaction("Create Building trassa"))
            {
                var e = Model.Instances.New<Xbim.Ifc4.ProductExtension.IfcBuilding>();
                e.Name = trs.SolutionName;
                e.CompositionType = Xbim.Ifc4.Interfaces.IfcElementCompositionEnum.ELEMENT;

                // create local placement with cartesian point for the location
                var ifcLocalPlacement = Model.Instances.New<Xbim.Ifc4.GeometricConstraintResource.IfcLocalPlacement>();
                e.ObjectPlacement = ifcLocalPlacement;
                var ifcAxisPlacement = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcAxis2Placement3D>();
                ifcLocalPlacement.RelativePlacement = ifcAxisPlacement;
                ifcAxisPlacement.Location = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0));

                // AddBuilding records the containment of the building in the site, so the building
                // appears under that site in the spatial tree.
                parent.AddBuilding(e);

                transaction.Commit();

                return e;
            }

        }

        /// <summary>
        /// Creates a storey under parent for either a well or a route section and returns it;
        /// elements built later are added to it. The name comes from whichever context is passed: a
        /// well gives 'Колодец ' plus its number, a section gives 'Участок ' plus axis names. When
        /// both are passed the section name wins because it is assigned second, and when both are
        /// null the storey gets no name.
        /// </summary>
        public Xbim.Ifc4.ProductExtension.IfcBuildingStorey Add_BuildingStorey(Xbim.Ifc4.ProductExtension.IfcBuilding parent, Trassa trs, DataColdec col, Communic trb)
        {
            using (var transaction = Model.BeginTransaction("Create BuildingStorey obj"))
            {
                var bS = Model.Instances.New<Xbim.Ifc4.ProductExtension.IfcBuildingStorey>();

                if (col != null) bS.Name = "Колодец " + col.Col_Number;

                if (trb != null)
                {
                    // The section label joins this segment's axis name with the axis name of the
                    // segment that GetNextTrb(1) returns, giving 'A - B'; when there is no such
                    // segment only 'A' is used.
                    string sttall = trb.AXE.Name;
                    var prev = trb.GetNextTrb(1);
                    if (prev != null) sttall += " - " + prev.AXE.Name;
                    bS.Name = "Участок " + sttall;
                }

                bS.CompositionType = Xbim.Ifc4.Interfaces.IfcElementCompositionEnum.ELEMENT;

                // create local placement with cartesian point for the location
                var ifcLocalPlacement = Model.Instances.New<Xbim.Ifc4.GeometricConstraintResource.IfcLocalPlacement>();
                bS.ObjectPlacement = ifcLocalPlacement;
                var ifcAxisPlacement = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcAxis2Placement3D>();
                ifcLocalPlacement.RelativePlacement = ifcAxisPlacement;
                ifcAxisPlacement.Location = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcCartesianPoint>(p => p.SetXYZ(0, 0, 0));

                // The storey gets its own origin placement, so the element coordinates passed to
                // it later are effectively world coordinates.
                parent.AddBuildingStorey(bS);

                transaction.Commit();

                return bS;
            }

        }

        public void SetColorForBody(Xbim.Ifc4.HvacDomain.IfcPipeSegment body, Color color)
        {
        }

        /// <summary>
        /// Builds a hollow cylinder directly as an IfcCivilElement: a circular hollow profile
        /// extruded upward, placed at the piket's plan point and level, wrapped in a SweptSolid
        /// body representation and added to parent, all within one transaction.
        /// </summary>
        public Xbim.Ifc4.ProductExtension.IfcCivilElement CraeteRing_OLD(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, string name, int H, int dia, int w, int offset, piket pos, Color col)
        {
            using (var transaction = Model.BeginTransaction("Create elem ring well"))
            {
                var ifcColumn = Model.Instances.New<Xbim.Ifc4.ProductExtension.IfcCivilElement>();
                ifcColumn.Name = name;

                var ifcOutCircle = Model.Instances.New<Xbim.Ifc4.ProfileResource.IfcCircleHollowProfileDef>();
                // dia is a diameter in millimetres, so dividing by 2000 gives the radius in
                // metres: dia 1500 gives 0.75. w divided by 1000 is the wall thickness in metres,
                // so w 80 gives 0.08.
                ifcOutCircle.Radius = (double)dia / 2000;
                ifcOutCircle.WallThickness = (double)w / 1000;


                // Height in metres; with the extrusion direction set to (0, 0, 1) below, the solid
                // rises hg above its placement point.
                var hg = (double)H / 1000;
                var ifcSolid = Model.Instances.New<Xbim.Ifc4.GeometricModelResource.IfcExtrudedAreaSolid>();
                ifcSolid.Depth = hg;
                ifcSolid.SweptArea = ifcOutCircle;
                ifcSolid.ExtrudedDirection = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcDirection>();
                ifcSolid.ExtrudedDirection.SetXYZ(0, 0, 1);


                var lp1 = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcCartesianPoint>();
                // The placement point uses the piket's plan x and y and its level H1.H as given,
                // without unit conversion.
                lp1.SetXYZ(pos.x, pos.y, pos.H1.H);

                ifcSolid.Position = Model.Instances.New<Xbim.Ifc4.GeometryResource.IfcAxis2Placement3D>();
                ifcSolid.Position.Location = lp1;

                // The base. prefix calls BasicIfcWriter's SetColorForBody, which takes the solid,
                // and not this class's overload that takes a pipe segment.
                base.SetColorForBody(ifcSolid, col);

                Xbim.Ifc4.RepresentationResource.IfcShapeRepresentation ifcRepresentation = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcShapeRepresentation>();
                // Uses the first geometric representation context in the model, which the project
                // set-up made; if the model holds none, the context stays null.
                ifcRepresentation.ContextOfItems = Model.Instances.OfType<Xbim.Ifc4.RepresentationResource.IfcGeometricRepresentationContext>().FirstOrDefault();
                ifcRepresentation.RepresentationType = "SweptSolid";
                ifcRepresentation.RepresentationIdentifier = "Body";
                // The representation holds just this one extruded solid.
                ifcRepresentation.Items.Add(ifcSolid);

                Xbim.Ifc4.RepresentationResource.IfcProductDefinitionShape ifcShape = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcProductDefinitionShape>();
                ifcShape.Representations.Add(ifcRepresentation);
                ifcColumn.Representation = ifcShape;

                // AddElement places the finished element in the storey's containment.
                parent.AddElement(ifcColumn);

                transaction.Commit();

                return ifcColumn;
            }

        }

        /// <summary>
        /// Builds a ring through the base CreatePipe helper: radii and height are converted from
        /// millimetres to metres and the element rises hg from the piket's level. Example: dia
        /// 1000, w 80, H 2000 give r1 0.5, r2 0.42 and a top 2.0 m above pos.H1.H. The returned
        /// element is what Create_vallevo_Kan_Properties receives.
        /// </summary>
        public Xbim.Ifc4.ProductExtension.IfcElement CraeteRing(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, string name, int H, int dia, int w, int offset, piket pos, Color col)
        {

            double r1 = (double)dia / 2000;
            double r2 = r1 - (double)w / 1000;
            var hg = (double)H / 1000;

            // Start and end share x and y and differ only in level, so the axis is vertical; r2 is
            // passed before r1, and the element is tagged ObjectTypeEnum.Ring.
            return CreatePipe(parent, name, pos.x, pos.y, pos.H1.H, pos.x, pos.y, pos.H1.H + hg, r2, r1, ObjectTypeEnum.Ring, col);

        }

        public void CreateWell_Cnt(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, DataColdec col, piket cnt, Color clr, Xbim.Ifc4.ProductExtension.IfcElement pipe, Communic cmm)
        {
            return;
        }

        /// <summary>
        /// Stacks the parts of a well from bottom to top at one plan point: base, working chamber,
        /// cover slab, optional neck rings, support plate and hatch. Each part is a separate
        /// element under parent with its own property sets from Create_vallevo_Kan_Properties,
        /// whose top and bottom levels are the part's extent. pos.H1.H serves as a running level:
        /// it is lowered for the base, then raised by each part's height so the next part starts
        /// where the previous one ends. pos is changed in place.
        /// </summary>
        public void CreateWell(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, DataColdec col, piket pos, Color clr, Xbim.Ifc4.ProductExtension.IfcElement pipe, Communic cmm)
        {
            // TopZem and Hgorlovina come from the well data; the first is used as a level in
            // metres, the second as a height in millimetres.
            var Hss = col.TopZem();
            var H1 = col.Hgorlovina;

            // Integer division in millimetres: cDia 1500 gives (1500 + 50) / 2 = 775, the size
            // passed for a round base.
            int dia1 = (col.cDia + 50) / 2;

            int h = 410;
            int offset = (col.cDia - 820) / 2;

            // колодец
            var p1 = col.Get_gabaritDno();
            // The base description's level value is taken as the base thickness in millimetres and
            // truncated to int.
            var hDno = (int)p1.H1.H;
            // H2 sums two fixed heights, 320 and 160 mm, with the neck height H1, all in
            // millimetres.
            var H2 = 320 + H1 + 160;
            // Chamber height in millimetres: the distance from the pos level up to TopZem, less H2
            // and the base thickness. Example: TopZem 100.0, pos level 97.0, H1 300, hDno 200 give
            // H2 780, then (100 - 97 - 0.98) * 1000 = 2020.
            var h1 = (int)((Hss - pos.H1.H - ((double)H2 + (double)hDno) / 1000) * 1000);

            // Lowers the running level by the base thickness, so the base is built below the
            // original pos level and its top lands exactly on it.
            pos.H1.H -= ((double)hDno / 1000);

            // A base whose type is 'CIR' is built as a ring; any other type becomes a rectangular
            // footing sized from the base's x and y values.
            if (p1.H1.type == "CIR")
            {
                var ifcBase = CraeteRing(parent, "Дно " + (col.cDia + 100).ToString(), hDno, dia1, dia1, 0, pos, clr);
                // Properties are written with the base top first and its bottom second, matching
                // the TopH, BtnH order of Create_vallevo_Kan_Properties.
                Create_vallevo_Kan_Properties(cmm, ifcBase, pos.H1.H + ((double)hDno / 1000), pos.H1.H, "Железобетон", "Днище");
            }
            else
            {
                // p1.x and p1.y are full sizes in millimetres, so dividing by 2000 gives half
                // sizes in metres: 1200 by 800 gives corners at ±0.6 and ±0.4.
                var x1 = p1.x / 2000;
                var y1 = p1.y / 2000;

                // The rectangle is listed as five points, with the first corner repeated at the
                // end to close the outline.
                piket pp = new piket(-x1, -y1);
                pp.Add(new piket(x1, -y1));
                pp.Add(new piket(x1, +y1));
                pp.Add(new piket(-x1, +y1));
                pp.Add(new piket(-x1, -y1));

                // The list collects the rotated corners as offsets from the well centre.
                var c_list = new List<(double x1, double y1)>();
                pp.Reset();
                // AngelPlan is in degrees and is converted to radians.
                var ang = col.AngelPlan * Math.PI / 180;
                while (pp.MoveNext())
                {
                    var n1 = pp.Current;
                    // Rotates each corner by -ang about the well centre: x' = x cos + y sin, y' =
                    // -x sin + y cos. With ang 90 degrees, the corner (0.6, 0.4) becomes (0.4,
                    // -0.6).
                    c_list.Add((n1.x * Math.Cos(ang) + n1.y * Math.Sin(ang), n1.x * -Math.Sin(ang) + n1.y * Math.Cos(ang)));
                }
                // The footing profile is relative to the well centre and is extruded from the
                // lowered level up by hDno/1000.
                var ifcBase = CreatePolygonalColumn(parent, "Дно", pos.x, pos.y, pos.H1.H, pos.x, pos.y, pos.H1.H + ((double)hDno / 1000), c_list, ObjectTypeEnum.FootingElement, clr);
                Create_vallevo_Kan_Properties(cmm, ifcBase, pos.H1.H + ((double)hDno / 1000), pos.H1.H, "Железобетон", "Днище");
            }
            // Brings the running level back to the base top, which is the original pos level,
            // where the chamber starts.
            pos.H1.H += ((double)hDno / 1000);

            // Chamber ring with an 80 mm wall and height h1; its name carries the well number and
            // diameter.
            var res = CraeteRing(parent, "Колодец" + col.Col_Number + " (Д" + col.cDia + ")", h1, col.cDia, 80, 0, pos, clr);
            Create_vallevo_Kan_Properties(cmm, res, pos.H1.H + ((double)h1 / 1000), pos.H1.H, "Железобетон", "Рабочая камера колодца");

            // koef0 is half the amount by which cDia exceeds 820 mm: cDia 1500 gives 340.
            int koef0 = (col.cDia - 820) / 2;

            pos.H1.H += ((double)h1 / 1000);
            // The cover is koef0 wider than the chamber and has a koef0 wall. For cDia 1500 it has
            // a 1840 mm diameter, so radii are 0.92 and 0.58 m, and it is 160 mm high.
            var plCover = CraeteRing(parent, "Крышка колодца h=160 мм", 160, col.cDia + koef0, koef0, 0, pos, clr);

            Create_vallevo_Kan_Properties(cmm, plCover, pos.H1.H + 0.16, pos.H1.H, "Железобетон", "Крышка колодца (плита перекрытия)");
            // 0.16 m is the same 160 mm cover height passed to CraeteRing above.
            pos.H1.H += (0.16);

            // Neck rings are added only when the well reports a positive neck height; otherwise
            // the support plate sits directly on the cover.
            if (H1 > 0)
            {
                // 2 * 410 gives an 820 mm outer diameter, the same 820 that koef0 subtracts, with
                // a 60 mm wall and height H1.
                var res0 = CraeteRing(parent, "Кольца горловины Д700 мм", H1, 2 * 410, 60, 0, pos, clr);
                Create_vallevo_Kan_Properties(cmm, res0, pos.H1.H + ((double)H1 / 1000), pos.H1.H, "Железобетон", "Горловина");

                pos.H1.H += ((double)H1 / 1000);
            }

            // Support plate of 1800 mm outer diameter, 450 mm wall and 220 mm height, starting at
            // the neck top or the cover top.
            var plOp = CraeteRing(parent, "Опрная плита", 220, 1800, 450, 0, pos, clr);
            Create_vallevo_Kan_Properties(cmm, plOp, pos.H1.H + 0.22, pos.H1.H, "Железобетон", "Опорная плита");
            pos.H1.H += (0.22);


            // The running level is not raised after the hatch because nothing is stacked above it.
            var res1 = CraeteRing(parent, "Люк", 100, 300, 300, 0, pos, clr);
            Create_vallevo_Kan_Properties(cmm, res1, pos.H1.H + 0.1, pos.H1.H, "Железобетон/Чугун", "Конструкция люка с обечайкой");


        }

        /// <summary>
        /// Subtracts each item in reps from the element's body, one after another. Each pass takes
        /// the first item of the element's current first representation, pairs it with the next
        /// solid in a DIFFERENCE clipping result, and replaces the element's representation with a
        /// new shape holding only that result. The next pass therefore clips the result of the
        /// previous one, and the final body is the original minus all items. Each item must be a
        /// boolean operand, or the cast throws; an empty list leaves the element unchanged.
        /// </summary>
        public void ifcClipReps(Xbim.Ifc4.ProductExtension.IfcElement e1, List<Xbim.Ifc4.GeometryResource.IfcRepresentationItem> reps)
        {
            using (var transaction = Model.BeginTransaction("Clip Elements"))
            {
                foreach (var solid in reps)
                {
                    var clipping = Model.Instances.New<Xbim.Ifc4.GeometricModelResource.IfcBooleanClippingResult>();
                    clipping.Operator = IfcBooleanOperator.DIFFERENCE; // means subtraction
                    var e1_rep_1 = e1.Representation.Representations[0]; //es un IfcShapeRepresentation
                    clipping.FirstOperand = (Xbim.Ifc4.GeometricModelResource.IfcBooleanOperand)e1_rep_1.Items[0];
                    clipping.SecondOperand = (Xbim.Ifc4.GeometricModelResource.IfcBooleanOperand)solid;

                    var clippedBody = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcShapeRepresentation>();
                    // Reuses the original representation's context, so the clipped body stays in
                    // the same geometric context.
                    clippedBody.ContextOfItems = e1_rep_1.ContextOfItems;
                    clippedBody.Items.Add(clipping);

                    var definitionShape = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcProductDefinitionShape>();
                    definitionShape.Representations.Add(clippedBody);
                    // Replacing Representation leaves only the clipped body; any other
                    // representations the element had are no longer referenced from it.
                    e1.Representation = definitionShape;
                }

                transaction.Commit();
            }
        }

        /// <summary>
        /// Runs the same subtraction chain as ifcClipReps, but each subtracted solid is the first
        /// item of another element's first representation. Those other elements keep their own
        /// geometry, and every element in e2 must already have a representation whose first item is
        /// a boolean operand.
        /// </summary>
        public void ifcClipElements(Xbim.Ifc4.ProductExtension.IfcElement e1, List<Xbim.Ifc4.ProductExtension.IfcElement> e2)
        {
            using (var transaction = Model.BeginTransaction("Clip Elements"))
            {
                foreach (var e11 in e2)
                {
                    var clipping = Model.Instances.New<Xbim.Ifc4.GeometricModelResource.IfcBooleanClippingResult>();
                    clipping.Operator = IfcBooleanOperator.DIFFERENCE; // means subtraction
                    var e1_rep_1 = e1.Representation.Representations[0]; //es un IfcShapeRepresentation
                    var e2_rep_1 = e11.Representation.Representations[0]; //es un IfcShapeRepresentation
                    clipping.FirstOperand = (Xbim.Ifc4.GeometricModelResource.IfcBooleanOperand)e1_rep_1.Items[0];
                    clipping.SecondOperand = (Xbim.Ifc4.GeometricModelResource.IfcBooleanOperand)e2_rep_1.Items[0];

                    var clippedBody = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcShapeRepresentation>();
                    clippedBody.ContextOfItems = e1_rep_1.ContextOfItems;
                    clippedBody.Items.Add(clipping);

                    var definitionShape = Model.Instances.New<Xbim.Ifc4.RepresentationResource.IfcProductDefinitionShape>();
                    definitionShape.Representations.Add(clippedBody);
                    e1.Representation = definitionShape;
                }

                transaction.Commit();
            }
        }

        /// <summary>
        /// Rotates every point about basePnt by angRad with an AutoCAD rotation matrix,
        /// counterclockwise for positive angles, and returns the results in a new list in input
        /// order. For example, (1, 0) rotated about (0, 0) by π/2 gives (0, 1). The input list is
        /// not changed.
        /// </summary>
        public List<Point2d> RotatePnts(double angRad, List<Point2d> pnts, Point2d basePnt)
        {
            var lst = new List<Point2d>();

            Matrix2d acTransMat2d = Matrix2d.Rotation(angRad, basePnt);

            foreach (var p2 in pnts)
            {
                lst.Add((p2.TransformBy(acTransMat2d)));
            }
            return lst;
        }

        /// <summary>
        /// Single-point form of RotatePnts, with the same direction convention.
        /// </summary>
        public Point2d RotatePnt(double angRad, Point2d pnt, Point2d basePnt)
        {
            Matrix2d acTransMat2d = Matrix2d.Rotation(angRad, basePnt);
            return (pnt.TransformBy(acTransMat2d));
        }

        /// <summary>
        /// Builds a monolithic channel for one pipe segment of a heat-network route. It makes a
        /// U-shaped trough swept along the segment, a cover slab above it and, where a following
        /// segment exists, a turn piece (floor, cover slab and walls) around the joint. Straight
        /// parts are shortened at joints by half the outer channel width so that the turn piece
        /// fills the gap. Sizes come from the segment's channel section in millimetres, and every
        /// piece gets properties through Create_Kanal_Properties.
        /// </summary>
        public void CraeateKanal_TS(Xbim.Ifc4.ProductExtension.IfcBuildingStorey parent, Communic trb, Trassa t, Color tColor)
        {
            // Only routes whose TypeComm is exactly 'Теплосеть' get a channel. Every other route,
            // a segment that isProjectKanal rejects, or a missing section or channel section ends
            // the method without adding anything.
            if (t.TypeComm != "Теплосеть") return;

            if (!trb.isProjectKanal()) return;

            var sec = trb.GetSecObj();
            if (sec == null) return;

            SecKanal obj_kanal = sec.GKanal;

            if (obj_kanal == null) return;

            var firstTrb = trb.GetPrevTrb(1);
            var lastTrb = trb.GetNextTrb(1);

            // fst_f is true when there is no previous segment and lst_f when there is no next one;
            // together they choose middle, start, end or single-segment handling.
            var fst_f = firstTrb == null;
            var lst_f = lastTrb == null;

            var ps = trb.AXE.PlanSegment;

            // The segment runs from the PlanSegment point to its @base point, with levels filled
            // in below.
            double x1 = ps.x, x2 = ps.@base.x, y1 = ps.y, y2 = ps.@base.y, z1 = 0, z2 = 0;

            Kanal_Geometric pl = new Kanal_Geometric(trb);
            // Levels are parsed from text; a value that fails to parse leaves the level at 0.
            double.TryParse(pl.POL_LEFT, out z1);
            double.TryParse(pl.POL_RIGHT, out z2);

            int koef2 = 0;
            // Kw and KHpol are parsed the same way and default to 0 when parsing fails.
            int.TryParse(obj_kanal.Kw, out koef2);

            int koef3 = 0;
            int.TryParse(obj_kanal.KHpol, out koef3);

            // Half the outer width in metres: the inner width plus two Kw thicknesses, divided by
            // 2000. InW 1200 and Kw 150 give (1200 + 300) / 2000 = 0.75.
            double length2 = (obj_kanal.InW + (2d * koef2)) / 2000;
            // Half the inner width in metres, 0.6 for InW 1200; wiDDn and wiDUp hold the same
            // value.
            double wiDDn = (obj_kanal.InW) / 2000d;
            double wiDUp = (obj_kanal.InW) / 2000d;

            // Outer height in metres, the inner height plus the floor thickness KHpol: InН 900 and
            // KHpol 150 give hg 1.05 and hgpol 0.15.
            double hg = ((double)obj_kanal.InН + koef3) / 1000;
            double hgpol = ((double)koef3) / 1000;

            // Keeps the untrimmed start level, because the turn piece below uses it even after the
            // middle case has moved z1.
            var z10 = z1;

            // A middle segment is shortened at both ends by length2 along its 3D line, so a 10 m
            // segment with length2 0.75 keeps the part from 0.75 to 9.25 m.
            if ((!fst_f) && (!lst_f)) // если в середине
            {
                // The AutoCAD Line is used only to find points at a given distance along the
                // segment, including its slope in z.
                Line lnNew = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                Point3d pnt1 = lnNew.GetPointAtDist(length2);
                Point3d pnt2 = lnNew.GetPointAtDist(lnNew.Length - length2);

                x1 = pnt1.X; x2 = pnt2.X;
                y1 = pnt1.Y; y2 = pnt2.Y;
                z1 = pnt1.Z; z2 = pnt2.Z;

            }

            // The turn piece at the joint with the next segment is built only when that segment
            // exists, the route has more than one pipe and the next segment has a section object.
            if (!lst_f && t.Trubs.Count > 1)
            {
                var t_nxt = trb.GetNextTrb(1);
                var sec_nxt = t_nxt.GetSecObj();
                if (sec_nxt != null)
                {
                    // The next segment's @base point is its far end, which gives the direction the
                    // route turns to at the joint.
                    var ps_nxt = t_nxt.AXE.PlanSegment;
                    var sec_k_nxt = sec_nxt.GKanal;

                    // Three plan points, this segment's start, the joint and the next segment's
                    // far end, describe the bend that KameraKontur outlines using the two half
                    // widths.
                    Polyline poly = new Polyline();
                    poly.AddVertexAt(0, new Point2d(ps.x, ps.y), 0, 0, 0);
                    poly.AddVertexAt(1, new Point2d(ps.@base.x, ps.@base.y), 0, 0, 0);
                    poly.AddVertexAt(2, new Point2d(ps_nxt.@base.x, ps_nxt.@base.y), 0, 0, 0);

                    int koef_next = 0;
                    // The next segment's wall thickness Kw is parsed with the same default of 0,
                    // so its half outer width is worked out the same way as length2.
                    int.TryParse(sec_k_nxt.Kw, out koef_next);

                    var length2_next = (sec_k_nxt.InW + (2d * koef_next)) / 2000;
                    var hgpol_next = ((double)koef3) / 1000;

                    // Outline of the turn piece around the joint, built from the half outer widths
                    // of both segments.
                    var outpnts1 = acad_Func.KameraKontur(poly, 1, false, length2, length2_next, true); // обоймы прямые
                    var lstxbim = new List<(double x, double y)>();

                    foreach (var c1 in outpnts1)
                    {
                        // The outline points are rotated by -π/2 about the joint and then shifted
                        // so the joint becomes the origin; the column below is placed at the
                        // joint, so its profile is given relative to it.
                        var conv1 = RotatePnt(-Math.PI / 2, c1, new Point2d(ps.@base.x, ps.@base.y));
                        lstxbim.Add((conv1.X - ps.@base.x, conv1.Y - ps.@base.y));
                    }

                    // Пол
                    var plHpTrubaRight = CreatePolygonalColumn(parent, "Пол поворотного элемента канала ТС", ps.@base.x, ps.@base.y, z10 - hgpol, ps.@base.x, ps.@base.y, z10, lstxbim, ObjectTypeEnum.PolygonalColumn, tColor);
                    // The floor created just above spans from hgpol below z10 up to z10, and its
                    // properties record z10 as the top and z10 - hgpol as the bottom.
                    Create_Kanal_Properties(trb, plHpTrubaRight, z10, z10 - hgpol);

                    // Плита перекрытия
                    var hpop = (double)obj_kanal.kHPER.h1 / 1000;
                    // Cover slab of the turn piece: it starts at the inner channel height above
                    // z10 and rises by the slab height kHPER.h1/1000.
                    var hHcan = (double)obj_kanal.InН / 1000;
                    var plHpTrubaRight_2 = CreatePolygonalColumn(parent, "Плита перекрытия над поворотным элементом канала ТС", ps.@base.x, ps.@base.y, z10 + hHcan, ps.@base.x, ps.@base.y, z10 + hHcan + hpop, lstxbim, ObjectTypeEnum.SlabElement, tColor);
                    Create_Kanal_Properties(trb, plHpTrubaRight_2, z10 + hHcan + hpop, z10 + hHcan);

                    // стены поворотного элемента...
                    var outpnts2 = acad_Func.KameraKontur(poly, 1, false, length2 - (koef2 / 1000d), length2_next - (koef_next / 1000d), true); // обоймы прямые
                    // The walls are the band between the outer outline and an outline set in by
                    // each side's wall thickness Kw in metres. KameraKonturStena splits that band
                    // into separate contours, and each one is extruded from z10 up by the next
                    // section's inner height.
                    var buildContour = acad_Func.KameraKonturStena(outpnts1, outpnts2);
                    foreach (var c11 in buildContour)
                    {
                        var lstxbim1 = new List<(double x, double y)>();
                        foreach (var c1 in c11)
                        {
                            var conv1 = RotatePnt(-Math.PI / 2, c1, new Point2d(ps.@base.x, ps.@base.y));
                            lstxbim1.Add((conv1.X - ps.@base.x, conv1.Y - ps.@base.y));
                        }
                        // Стена
                        var plHpTrubaRight_3 = CreatePolygonalColumn(parent, "Cтена поворотного элемента канала ТС", ps.@base.x, ps.@base.y, z10, ps.@base.x, ps.@base.y, z10 + (double)sec_k_nxt.InН / 1000, lstxbim1, ObjectTypeEnum.PolygonalColumn, Color.Gray);
                        // Each wall piece records its top as z10 plus the next section's inner
                        // height and its bottom as z10.
                        Create_Kanal_Properties(trb, plHpTrubaRight_3, z10 + (double)sec_k_nxt.InН / 1000, z10);
                    }

                }
            }

            // A first segment is shortened only at its far end, where it meets the next segment's
            // turn piece.
            if (fst_f && !lst_f) // если в начале
            {
                Line lnNew = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                Point3d pnt1 = lnNew.GetPointAtDist(lnNew.Length - length2);

                x2 = pnt1.X;
                y2 = pnt1.Y;
                z2 = pnt1.Z;
            }

            // A last segment is shortened only at its start; a segment with neither neighbour
            // keeps its full length.
            if (!fst_f && lst_f) // если в конце
            {
                Line lnNew = new Line(new Point3d(x1, y1, z1), new Point3d(x2, y2, z2));
                Point3d pnt1 = lnNew.GetPointAtDist(length2);

                x1 = pnt1.X;
                y1 = pnt1.Y;
                z1 = pnt1.Z;
            }

            // Channel cross-section in metres, traced as a closed outline: outer bottom at -hgpol,
            // outer sides at ±length2, wall tops at hg - hgpol, and an open slot of width 2·wiDUp
            // down to 0, the floor top. With the numbers above this gives an outer width of 1.5 m
            // from -0.15 to 0.9 and an inner width of 1.2 m from 0 to 0.9.
            var c_list = new List<(double x1, double y1)>();
            c_list.Add((-length2, -hgpol));
            c_list.Add((length2, -hgpol));
            c_list.Add((length2, hg - hgpol));
            c_list.Add((wiDDn, hg - hgpol));
            c_list.Add((wiDUp, 0));
            c_list.Add((-wiDUp, 0));
            c_list.Add((-wiDUp, hg - hgpol));
            c_list.Add((-length2, hg - hgpol));
            c_list.Add((-length2, -hgpol));

            if (parent != null)
            {
                // fi and fj swap depending on whether the segment runs toward larger or smaller y,
                // and are passed on to CreatePolygonalColumn.
                int fi = y2 > y1 ? 0 : 1;
                int fj = y2 > y1 ? 1 : 0;
                var ifcBase2 = CreatePolygonalColumn(parent, "монолитный канал", x1, y1, z1, x2, y2, z2, c_list, ObjectTypeEnum.PolygonalColumn, tColor, fi, fj);

                var hoh2 = (double)obj_kanal.kHPER.h1 / 1000;
                var hoh1 = (double)obj_kanal.kHPER.w1 / 1000;
                // Height of the cover slab's centre above the floor top: half the slab height plus
                // the inner height.
                var h00 = (hoh2 / 2) + (double)obj_kanal.InН / 1000;

                // Properties use the mean of the two end levels. With levels 10.0 and 10.2, hgpol
                // 0.15 and h00 1.0, the bottom zo is 9.95 and the top is 9.95 + 1.0 + 0.15 = 11.1.
                var zo = (z1 + z2) / 2 - hgpol;
                Create_Kanal_Properties(trb, ifcBase2, zo + h00 + hgpol, zo);


                // The cover slab follows the same trimmed axis raised by h00, with cross-section
                // sizes hoh1 (kHPER.w1) and hoh2 (kHPER.h1) in metres.
                var res1 = CreateRectangularColumn(parent, "плиты перекрытия канала", x1, y1, z1 + h00, x2, y2, z2 + h00, ObjectTypeEnum.SlabElement, hoh1, hoh2, tColor);

                // The slab properties take the mean level plus h00 as the bottom and a level hoh2
                // higher as the top.
                var zo2 = (z1 + z2) / 2 + h00;
                Create_Kanal_Properties(trb, res1, zo2 + hoh2, zo2);
            }

        }

        /// <summary>
        /// Length in metres with no prefix; the EXA default of CreateSingleValueProperty stands for
        /// no prefix.
        /// </summary>
        IfcPropertySingleValue CreateLengthProperty_Metr(string name, string desc, double l)
        {
            return CreateSingleValueProperty(name, desc, l, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
        }

        /// <summary>
        /// Length in metres with the MILLI prefix, so a value of 40 means 40 mm.
        /// </summary>
        IfcPropertySingleValue CreateLengthProperty_mm(string name, string desc, double l)
        {
            return CreateSingleValueProperty(name, desc, l, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI);
        }

        /// <summary>
        /// Volume in cubic metres scaled by the given prefix, for example KILO for thousands of
        /// cubic metres.
        /// </summary>
        IfcPropertySingleValue CreateVolumeProperty(string name, string desc, double l, IfcSIPrefix pref)
        {
            return CreateSingleValueProperty(name, desc, l, IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.CUBIC_METRE, pref);
        }

        /// <summary>
        /// Length in metres with the KILO prefix, so the value is in kilometres.
        /// </summary>
        IfcPropertySingleValue CreateLengthKmProperty(string name, string desc, double l)
        {
            return CreateSingleValueProperty(name, desc, l, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.KILO);
        }

        /// <summary>
        /// Integer-valued property with no unit attached.
        /// </summary>
        IfcPropertySingleValue CreateCountProperty(string name, string desc, long l)
        {
            return Model.Instances.New<IfcPropertySingleValue>(psv =>
            {
                psv.Name = name;
                psv.Description = desc;
                psv.NominalValue = new IfcInteger(l);
            });
        }

        /// <summary>
        /// Creates a real or integer property and a new SI unit instance on every call.
        /// IfcSIPrefix.EXA is the marker for no prefix, so an actual EXA prefix cannot be written.
        /// noneUnitName leaves the unit's name unset. With asInt, the value is truncated toward
        /// zero, so 2.9 becomes 2.
        /// </summary>
        IfcPropertySingleValue CreateSingleValueProperty(string name, string desc, double l, IfcUnitEnum uintType, IfcSIUnitName uintName, IfcSIPrefix pref = IfcSIPrefix.EXA, bool asInt = false, bool noneUnitName = false)
        {
            return Model.Instances.New<IfcPropertySingleValue>(psv =>
            {
                psv.Name = name;
                psv.Description = desc;
                if (asInt)
                {
                    var yy = (long)l;
                    psv.NominalValue = new IfcInteger(yy);
                }
                else
                    psv.NominalValue = new IfcReal(l);

                // The unit is created inside the property initializer, so properties never share a
                // unit object.
                psv.Unit = Model.Instances.New<IfcSIUnit>(siu =>
                {
                    siu.UnitType = uintType;
                    if (!noneUnitName) siu.Name = uintName;
                    if (pref != IfcSIPrefix.EXA) siu.Prefix = pref;
                });

            });
        }

        /// <summary>
        /// IfcBoolean value, always true or false.
        /// </summary>
        IfcPropertySingleValue CreateBoolProperty(string name, string desc, bool val)
        {
            return Model.Instances.New<IfcPropertySingleValue>(psv =>
            {
                psv.Name = name;
                psv.Description = desc;
                psv.NominalValue = new IfcBoolean(val);
            });
        }

        /// <summary>
        /// IfcLogical value; built from a bool it is only ever true or false, never unknown.
        /// </summary>
        IfcPropertySingleValue CreateLogicalProperty(string name, string desc, bool val)
        {
            return Model.Instances.New<IfcPropertySingleValue>(psv =>
            {
                psv.Name = name;
                psv.Description = desc;
                psv.NominalValue = new IfcLogical(val);
            });
        }

        /// <summary>
        /// Free-text property with no unit.
        /// </summary>
        IfcPropertySingleValue CreateStringProperty(string name, string desc, string text)
        {
            return Model.Instances.New<IfcPropertySingleValue>(psv =>
            {
                psv.Name = name;
                psv.Description = desc;
                psv.NominalValue = new IfcText(text);
            });
        }

        /// <summary>
        /// Returns the part after the last '!', or the whole string when there is no '!':
        /// 'A!B!Pipe' gives 'Pipe'. A null input makes Split throw, and the catch returns null.
        /// </summary>
        public string getStrForIFC(string s)
        {
            try
            {
                var str1 = s.Split('!');
                return str1[(str1.Length - 1)];
            }
            catch (Exception)
            {

                return s;
            }
        }
        /// <summary>
        /// Splits decimal degrees into whole degrees, minutes and seconds, each truncated toward
        /// zero. For example, 1.0078125 gives D 1, M_S 0.46875, M 0 and S 28, and so '1°0'28'''.
        /// Negative input makes every part negative: -1.5 gives '-1°-30'0'''.
        /// </summary>
        public string FormatUgol_DMS(double ang)
        {
            int D = (int)Math.Truncate(ang);
            double M_S = (ang - D) * 60;
            int M = (int)((ang - D) * 60);
            int S = (int)((M_S - M) * 60);
            // In '{00:D}' the 00 is argument index 0 and D is integer formatting with no padding,
            // so 5 minutes prints as '5', not '05'.
            string строка2 = String.Format("{00:D}°", D) + String.Format("{00:D}'", M) + String.Format("{00:D}''", S);
            return строка2;
        }

        /// <summary>
        /// Writes one property set per name in PsetsI, each in its own transaction. Rows in Valss
        /// are [set name, property name, description, value], and a row goes into the set whose
        /// name matches its first column. Latitude and longitude are written as the fixed text
        /// values in the table.
        /// </summary>
        public void Create_ifcSite_Properties(Xbim.Ifc4.ProductExtension.IfcSite elem)
        {
            string[] PsetsI = new string[]
            {
                "ExpCheck_Building",
            };

            string v8 = FormatUgol_DMS(55.718207172);
            string v9 = FormatUgol_DMS(37.486211308);

            string[][] Valss = new string[][]
            {
                new string[]{PsetsI[0], "Latitude", "Широта","55°39'43''"},
                new string[]{PsetsI[0], "Longtitude", "Долгота",  "37°35'19''"},
            };

            foreach (var s in PsetsI)
            {
                using (var transaction = Model.BeginTransaction("Add Props"))
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;

                    // The filter keeps table order, so properties appear in the set in the order
                    // of the rows.
                    var props_1 = Valss.Where(x => x[0] == s);
                    foreach (var item in props_1)
                    {
                        var psv = CreateStringProperty(item[1], item[2], item[3]);

                        pset1.HasProperties.Add(psv);
                    }

                    // The set becomes attached to the element only through this
                    // IfcRelDefinesByProperties; without it, the set would stay in the file
                    // without belonging to any object.
                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(elem);
                    relProps.RelatingPropertyDefinition = pset1;
                    transaction.Commit();
                }
            }
        }

        /// <summary>
        /// Looks the building up in Model by GlobalId and returns silently when it is not there.
        /// The two sets are filled from parallel arrays indexed by set and position: PropsI holds
        /// names, Props2I descriptions and Valss values. buildingData must have at least seven
        /// entries in the order of the second PropsI row, or indexing throws. Both sets are written
        /// in one transaction.
        /// </summary>
        public void Create_Buiding_Properties(Xbim.Ifc4.ProductExtension.IfcBuilding elem, string methodB, string[] buildingData)
        {
            var ee = Model.Instances.OfType<Xbim.Ifc4.ProductExtension.IfcBuilding>().FirstOrDefault(x => x.GlobalId == elem.GlobalId);
            if (ee == null) return;

            string[] PsetsI = new string[]
            {
               "Pset_BuildingCommon",
               "ExpCheck_Building",
            };

            string[][] PropsI = new string[][]
            {
                new string[]{"ConstructionMethod"},
                new string[]{"MGE_BuildingAddress", "MGE_Designer", "MGE_Customer", "MGE_ProjectName", "MGE_ObjectName", "MGE_ProjectCode", "MGE_FunctionalUse", },
            };

            string[][] Props2I = new string[][]
            {
                new string[]{ "Вид строительства"},
                new string[]{"Адрес", "Проектировщик", "Заказчик", "Наименование проекта", "Наименование объекта", "Шифр проекта", "Назначение объекта" },
            };

            string[][] Valss = new string[][]
            {
                new string[]{methodB},
                buildingData,
            };

            // A single transaction covers both sets, so an index error in the second set throws
            // before Commit runs and neither set is kept.
            using (var transaction = Model.BeginTransaction("Add Props Buiding"))
            {
                for (int i = 0; i < PsetsI.Length; i++)
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = PsetsI[i];
                    pset1.Description = PsetsI[i];

                    for (int j = 0; j < PropsI[i].Length; j++)
                    {
                        // The same i and j index all three arrays, which only works while each row
                        // of PropsI, Props2I and Valss has matching positions.
                        var psv = CreateStringProperty(PropsI[i][j], Props2I[i][j], Valss[i][j]);
                        pset1.HasProperties.Add(psv);
                    }

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(ee);
                    relProps.RelatingPropertyDefinition = pset1;
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Returns the set in Model with the same GlobalId as prpset, or null when the model holds
        /// none.
        /// </summary>
        public Xbim.Ifc4.Kernel.IfcPropertySet getPropSet(Xbim.Ifc4.Kernel.IfcPropertySet prpset)
        {
            var t = Model.Instances.OfType<Xbim.Ifc4.Kernel.IfcPropertySet>().FirstOrDefault(x => x.GlobalId == prpset.GlobalId);
            return t;
        }

        /// <summary>
        /// Adds one 'ExpCheck_TechNorms' set to elem with four numbers from vals, which must have
        /// at least four entries. In order they are a daily volume in thousands of cubic metres, an
        /// annual volume in millions of cubic metres, and two lengths in kilometres.
        /// </summary>
        public void Create_Site_Properties(Xbim.Ifc4.ProductExtension.IfcElement elem, double[] vals)
        {
            using (var transaction = Model.BeginTransaction("Add Props Site"))
            {
                string[] name = new[]
                {
                    "ExpCheck_TechNorms",
                };

                foreach (var s in name)
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;

                    var pi1 = CreateVolumeProperty("MGE_WaterFlowDaily", "производительность (сточных вод) суточная тыс.м3", vals[0], IfcSIPrefix.KILO);
                    var pi2 = CreateVolumeProperty("MGE_WaterFlowAnnual", "производительность (сточных вод) готодовая млн.м3", vals[1], IfcSIPrefix.MEGA);
                    var pi3 = CreateLengthKmProperty("MGE_WaterConduitLength", "Протяженность трассы водоводов(коллекторов)", vals[2]);
                    var pi4 = CreateLengthKmProperty("MGE_WaterPipelineCommonLength", "Общая длина трубопроводов", vals[3]);



                    pset1.HasProperties.Add(pi1);
                    pset1.HasProperties.Add(pi2);
                    pset1.HasProperties.Add(pi3);
                    pset1.HasProperties.Add(pi4);

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(elem);
                    relProps.RelatingPropertyDefinition = pset1;

                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Adds one property set named cat to elem from rows of [name, description, value, optional
        /// 'ifcReal', optional '{мм}']. A row marked 'ifcReal' becomes a real value parsed with the
        /// current culture, or 0 when parsing fails; any other row becomes a text value. A row too
        /// short to hold a marker is read as unmarked, because the index error is caught.
        /// </summary>
        public void ifc_Fill_Gruope_data(Xbim.Ifc4.ProductExtension.IfcElement elem, string cat, string[][] data)
        {
            using (var transaction = Model.BeginTransaction("Add Props GRP"))
            {
                var pset1 = Model.Instances.New<IfcPropertySet>();
                pset1.Name = cat;
                pset1.Description = cat;

                for (int i = 0; i < data.Length; i++)
                {
                    bool asReal = false;
                    try
                    {
                        asReal = data[i][3] == "ifcReal";
                    }
                    catch { }

                    // Defaults for real rows are the USERDEFINED type and cubic metre with the
                    // KILO prefix; '{мм}' switches the unit to metre with MILLI. So
                    // {'ConcreteCover', ..., '40', 'ifcReal', '{мм}'} gives 40 mm, while
                    // {'ReinforcementVolumeRatio', ..., '120', 'ifcReal'} gives 120 in the default
                    // unit.
                    IfcUnitEnum useType = IfcUnitEnum.USERDEFINED;
                    IfcSIUnitName namUn = IfcSIUnitName.CUBIC_METRE;
                    IfcSIPrefix preFix = IfcSIPrefix.KILO;

                    bool finsert = false;
                    try
                    {
                        finsert = data[i][4] == "{мм}";
                    }
                    catch { }

                    if (finsert)
                    {
                        useType = IfcUnitEnum.USERDEFINED;
                        preFix = IfcSIPrefix.MILLI;
                        namUn = IfcSIUnitName.METRE;
                    }


                    double dblval = 0;
                    // The value is parsed for every row, but it is used only when the row is
                    // marked 'ifcReal'.
                    double.TryParse(data[i][2], out dblval);

                    var safdd = asReal ? CreateSingleValueProperty(data[i][0], data[i][1], dblval, useType, namUn, preFix) : CreateStringProperty(data[i][0], data[i][1], data[i][2]);
                    pset1.HasProperties.Add(safdd);
                }

                var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                relProps.Name = "Property Association";
                relProps.Description = "";
                relProps.RelatedObjects.Add(elem);
                relProps.RelatingPropertyDefinition = pset1;
                transaction.Commit();
            }
        }

        /// <summary>
        /// Writes four property sets, each in its own transaction, from rows of [set, property,
        /// description, value]. ReinforcementVolumeRatio becomes a number with unit gram and prefix
        /// KILO, and the two ConcreteCover entries become numbers in millimetres. When parsing
        /// fails, that property is left out rather than written as text. All other rows are text:
        /// mostly fixed values, with armMassa, BetonName and CodeMaterial filled in from the
        /// caller.
        /// </summary>
        public void Create_ifcWall_Properties(Xbim.Ifc4.ProductExtension.IfcElement elem, string armMassa, string BetonName, string CodeMaterial)
        {
            string[] PsetsI = new string[]
            {
                "Pset_ConcreteElementGeneral",
                "ExpCheck_Wall",
                "ExpCheck_WallReinforcement",
                "ExpCheck_MaterialConcrete",
            };

            string[][] ValsI = new string[][]
            {
                new string[]{PsetsI[0],"ConstructionMethod","Место производства", "In-situ"},
                new string[]{PsetsI[0],"StructuralClass","Уровень ответвенности конструкции","КС-2" },
                new string[]{PsetsI[0],"ReinforcementVolumeRatio","Расход арматуры", armMassa},
                new string[]{PsetsI[0],"ConcreteCover","Толщина защитного слоя","0.0001"},
                new string[]{PsetsI[0],"ConcreteCoverAtLinks","Толщина защитного слоя хомутов","0.0001"},

                new string[]{PsetsI[1],"MGE_ElementCode","Код элемента","ЭЛ 10 20 10"},
                new string[]{PsetsI[1],"MGE_Name","Наименование","Несущая стена в грунте"},
                new string[]{PsetsI[1],"MGE_Position","Марка элемента","B25 W6 F150"},
                new string[]{PsetsI[1],"MGE_Gost","Нормативный документ","ГОСТ 26633-2015"},
                new string[]{PsetsI[1],"MGE_MaterialCode","код материала по классификатору МССК", CodeMaterial},
                new string[]{PsetsI[1],"MGE_Material","Наименование матриала", BetonName},

                new string[]{PsetsI[2],"MGE_ReinforceStrengthClass","Класс арматуры","А400"},

                new string[]{PsetsI[3],"MGE_ConcreteGrade","Указывается класс бетона по прочности на сжатие","B25"},
                new string[]{PsetsI[3],"MGE_WaterResist","Указывается марка бетона по водонепроницаемости","W6"},
                new string[]{PsetsI[3],"MGE_FreezeDurability","Указывается марка бетона по морозостойкости","F150"},
                new string[]{PsetsI[3],"MGE_ConcreteGost","Указывается обозначение стандарта на материал","ГОСТ 26633-2015"},
            };

            foreach (var s in PsetsI)
            {
                using (var transaction = Model.BeginTransaction("Add Props"))
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;

                    // Each set takes only the rows whose first column names it, so a row with a
                    // misspelt set name is silently dropped.
                    var props_1 = ValsI.Where(x => x[0] == s);
                    foreach (var item in props_1)
                    {
                        IfcPropertySingleValue psv = null;

                        if (item[1] == "ReinforcementVolumeRatio")
                        {
                            double val2 = 0;
                            // Parsing uses the current culture, so whether '0.0001' parses depends
                            // on that culture's decimal separator; a failed parse leaves psv null.
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO);
                        }
                        else
                        if (item[1] == "ConcreteCover" || item[1] == "ConcreteCoverAtLinks")
                        {
                            double val2 = 0;
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI);
                        }
                        else
                        {
                            psv = CreateStringProperty(item[1], item[2], item[3]);
                        }

                        // A null psv means a numeric value failed to parse; the set is still
                        // written and attached without that property.
                        if (psv != null)
                            pset1.HasProperties.Add(psv);
                    }

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(elem);
                    relProps.RelatingPropertyDefinition = pset1;

                    transaction.Commit();
                }
            }
        }

        /// <summary>
        /// Uses the same four-set layout as Create_ifcWall_Properties for a precast slab. The
        /// element mark is taken from plita.Name, and only ConcreteCover, not ConcreteCoverAtLinks,
        /// is treated as a number.
        /// </summary>
        public void Create_ifcSlab_Properties(Xbim.Ifc4.ProductExtension.IfcElement elem, obmevel.psm_knl.psm_Kernel.piket plita)
        {

            // Chooses between two fixed document designations, depending on whether the slab name
            // contains 'КП-12'.
            var nt1 = plita.Name.IndexOf("КП-12") == -1 ? "ГОСТ 13015-2012" : "ГОСТ 13015-2021";


            string[] PsetsI = new string[]
            {
                "Pset_ConcreteElementGeneral",
                "ExpCheck_Slab",
                "ExpCheck_SlabReinforcement",
                "ExpCheck_MaterialConcrete",
            };

            string[][] ValsI = new string[][]
            {
                new string[]{PsetsI[0],"ConstructionMethod","Место производства", "Precast"},
                new string[]{PsetsI[0],"StructuralClass","Урвень ответвенности контрукции","КС-2" },
                new string[]{PsetsI[0],"ReinforcementVolumeRatio","Расход арматуры", "0.0001"},
                new string[]{PsetsI[0],"ConcreteCover","Толщина защитного слоя","0.0001"},

                new string[]{PsetsI[1],"MGE_ElementCode","Код элемента","ЭЛ 30 10 80"},
                new string[]{PsetsI[1],"MGE_SlabType","Тип перекрытия","фундаментное перекрытие, плита (BASESLAB)"},
                new string[]{PsetsI[1],"MGE_Name","Наименование","Плита перекрытия"},
                new string[]{PsetsI[1],"MGE_Position","Марка элемента", plita.Name},
                new string[]{PsetsI[1],"MGE_Gost","Нормативный документ", nt1},
                new string[]{PsetsI[1],"MGE_MaterialCode","код материала по классификатору МССК","СТ 20 20 10 10"},
                new string[]{PsetsI[1],"MGE_Material","Наименование матриала","бетон сборный армированный"},

                new string[]{PsetsI[2],"MGE_ReinforceStrengthClass","Класс арматуры","А400"},

                new string[]{PsetsI[3],"MGE_ConcreteGrade","Указывается класс бетона по прочности на сжатие","B25"},
                new string[]{PsetsI[3],"MGE_WaterResist","Указывается марка бетона по водонепроницаемости","W6"},
                new string[]{PsetsI[3],"MGE_FreezeDurability","Указывается марка бетона по морозостойкости","F150"},
                new string[]{PsetsI[3],"MGE_ConcreteGost","Указывается обозначение стандарта на материал","ГОСТ 26633-2015"},
            };

            foreach (var s in PsetsI)
            {
                using (var transaction = Model.BeginTransaction("Add Props"))
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;

                    var props_1 = ValsI.Where(x => x[0] == s);
                    foreach (var item in props_1)
                    {
                        IfcPropertySingleValue psv = null;

                        if (item[1] == "ReinforcementVolumeRatio")
                        {
                            double val2 = 0;
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO);
                        }
                        else
                        if (item[1] == "ConcreteCover")
                        {
                            double val2 = 0;
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI);
                        }
                        else
                        {
                            psv = CreateStringProperty(item[1], item[2], item[3]);
                        }

                        if (psv != null)
                            pset1.HasProperties.Add(psv);
                    }

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(elem);
                    relProps.RelatingPropertyDefinition = pset1;
                    transaction.Commit();
                }

            }
        }


        /// <summary>
        /// Uses the same layout as the wall and slab methods for a footing. The mark is markaBeton
        /// followed by W and F, for example 'B25 W6 F150' with the defaults, and the concrete set
        /// repeats the same three values separately.
        /// </summary>
        public void Create_ifcFooting_Properties(Xbim.Ifc4.ProductExtension.IfcElement elem, string armMassa, string markaBeton, string codeMaterial, string BetonNameMaterial, string W = "W6", string F = "F150")
        {
            string[] PsetsI = new string[]
            {
                "Pset_ConcreteElementGeneral",
                "ExpCheck_Footing",
                "ExpCheck_FootingReinforcement",
                "ExpCheck_MaterialConcrete",

            };

            string[][] ValsI = new string[][]
            {
                new string[]{PsetsI[0],"ConstructionMethod","Место производства", "In-situ"},
                new string[]{PsetsI[0],"StructuralClass","Урвень ответвенности контрукции","КС-2" },
                new string[]{PsetsI[0],"ReinforcementVolumeRatio","Расход арматуры", armMassa},
                new string[]{PsetsI[0],"ConcreteCover","Толщина защитного слоя","0.0001"},

                new string[]{PsetsI[1],"MGE_ElementCode","Код элемента","ЭЛ 10 10 40 01"},
                new string[]{PsetsI[1],"MGE_Name","Наименование","Фундаментный блок сплошной"},
                new string[]{PsetsI[1],"MGE_Position","Марка элемента", markaBeton + " " + W + " " + F},
                new string[]{PsetsI[1],"MGE_Gost","Нормативный документ","ГОСТ 26633-2015"},
                new string[]{PsetsI[1],"MGE_MaterialCode","код материала по классификатору МССК", codeMaterial},
                new string[]{PsetsI[1],"MGE_Material","Наименование матриала", BetonNameMaterial},
                new string[]{PsetsI[1],"MGE_ColumnFooting","МГЭ_С подколонником","0"},


                new string[]{PsetsI[2],"MGE_ReinforceStrengthClass","Класс арматуры","А400"},
                new string[]{PsetsI[2],"MGE_GostReinforceBar","Стандарт на арматуру","ГОСТ 34028-2016"},

                new string[]{PsetsI[3],"MGE_ConcreteGrade","Указывается класс бетона по прочности на сжатие", markaBeton},
                new string[]{PsetsI[3],"MGE_WaterResist","Указывается марка бетона по водонепроницаемости",W},
                new string[]{PsetsI[3],"MGE_FreezeDurability","Указывается марка бетона по морозостойкости",F},
                new string[]{PsetsI[3],"MGE_ConcreteGost","Указывается обозначение стандарта на материал","ГОСТ 26633-2015"},
            };

            // v1 counts sets in PsetsI order and is incremented even when a set is skipped, so
            // index 2 always means the reinforcement set.
            int v1 = 0;
            foreach (var s in PsetsI)
            {
                bool fInsertObj = true;

                if (v1 == 2)
                {
                    // The reinforcement set is written only when BetonNameMaterial, upper-cased,
                    // contains 'ЖЕЛ'; a null BetonNameMaterial throws on ToUpper.
                    if (BetonNameMaterial.ToUpper().IndexOf("ЖЕЛ") == -1) fInsertObj = false;
                }

                if (fInsertObj)
                {
                    using (var transaction = Model.BeginTransaction("Add Props"))
                    {
                        var pset1 = Model.Instances.New<IfcPropertySet>();
                        pset1.Name = s;
                        pset1.Description = s;

                        var props_1 = ValsI.Where(x => x[0] == s);
                        foreach (var item in props_1)
                        {
                            IfcPropertySingleValue psv = null;

                            if (item[1] == "ReinforcementVolumeRatio")
                            {
                                double val2 = 0;
                                if (double.TryParse(item[3], out val2))
                                    psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO);
                            }
                            else
                            if (item[1] == "ConcreteCover")
                            {
                                double val2 = 0;
                                if (double.TryParse(item[3], out val2))
                                    psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI);
                            }
                            else
                            if (item[1] == "MGE_ColumnFooting")
                            {
                                // '0' becomes false and any other text becomes true.
                                bool v2 = (item[3] == "0" ? false : true);
                                psv = CreateBoolProperty(item[1], item[2], v2);

                            }
                            else
                            {
                                psv = CreateStringProperty(item[1], item[2], item[3]);
                            }
                            if (psv != null)
                                pset1.HasProperties.Add(psv);

                        }

                        var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                        relProps.Name = "Property Association";
                        relProps.Description = "";
                        relProps.RelatedObjects.Add(elem);
                        relProps.RelatingPropertyDefinition = pset1;

                        transaction.Commit();
                    }
                }
                v1++;
            }
        }

        /// <summary>
        /// Writes four sets of fixed beam values. The only numbers are ReinforcementVolumeRatio and
        /// ConcreteCover, which are handled as in the other element methods, and every other row is
        /// text.
        /// </summary>
        public void Create_ifcBeam_Properties(Xbim.Ifc4.ProductExtension.IfcElement elem)
        {
            string[] PsetsI = new string[]
            {
                "Pset_ConcreteElementGeneral",
                "ExpCheck_BeamReinforcement",
                "ExpCheck_Beam",
                "ExpCheck_MaterialConcrete",


            };

            string[][] ValsI = new string[][]
            {
                new string[]{PsetsI[0],"ConstructionMethod","Место производства", "Precast"},
                new string[]{PsetsI[0],"ReinforcementVolumeRatio","Расход арматуры", "276.53"},
                new string[]{PsetsI[0],"ConcreteCover","Толщина защитного слоя","0.0001"},

                new string[]{PsetsI[1],"MGE_ReinforceStrengthClass","Класс арматуры","А400"},

                new string[]{PsetsI[2],"MGE_ElementCode","Код элемента","ЭЛ 30 16 20"},
                new string[]{PsetsI[2],"MGE_Name","Наименование","Балка"},
                new string[]{PsetsI[2],"MGE_BeamType","Тип балки","балка перекрытия"},
                new string[]{PsetsI[2],"MGE_Position","Марка элемента","ДБ-54"},
                new string[]{PsetsI[2],"MGE_Gost","Нормативный документ","ГОСТ 13015-2012"},
                new string[]{PsetsI[2],"MGE_MaterialCode","код материала по классификатору МССК","СТ 00 15 01"},
                new string[]{PsetsI[2],"MGE_Material","Наименование матриала","Железобетон сборный"},

                new string[]{PsetsI[3],"MGE_ConcreteGrade","Указывается класс бетона по прочности на сжатие","B25"},
                new string[]{PsetsI[3],"MGE_WaterResist","Указывается марка бетона по водонепроницаемости","W6"},
                new string[]{PsetsI[3],"MGE_FreezeDurability","Указывается марка бетона по морозостойкости","F150"},
                new string[]{PsetsI[3],"MGE_ConcreteGost","Указывается обозначение стандарта на материал","ГОСТ 26633-2015"},
            };

            foreach (var s in PsetsI)
            {
                using (var transaction = Model.BeginTransaction("Add Props"))
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;
                    var props_1 = ValsI.Where(x => x[0] == s);
                    foreach (var item in props_1)
                    {

                        IfcPropertySingleValue psv = null;


                        if (item[1] == "ReinforcementVolumeRatio")
                        {
                            double val2 = 0;
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO);
                        }
                        else
                        if (item[1] == "ConcreteCover")
                        {
                            double val2 = 0;
                            if (double.TryParse(item[3], out val2))
                                psv = CreateSingleValueProperty(item[1], item[2], val2, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI);
                        }
                        else
                        {
                            psv = CreateStringProperty(item[1], item[2], item[3]);
                        }
                        if (psv != null)
                            pset1.HasProperties.Add(psv);

                    }

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps.Name = "Property Association";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(elem);
                    relProps.RelatingPropertyDefinition = pset1;

                    transaction.Commit();
                }
            }

        }

        /// <summary>
        /// Attaches heat-network element properties to the model's copy of elem, found by GlobalId;
        /// nothing is written when it is absent. The first set carries the element name, the bottom
        /// and top levels passed in, and a material chosen by element type. Walls and slabs then
        /// get four more sets through ifc_Fill_Gruope_data; other element types stop after the
        /// first set.
        /// </summary>
        public void Create_Kanal_Properties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem, double TopH, double BtnH)
        {
            var res = Model.Instances.OfType<Xbim.Ifc4.ProductExtension.IfcElement>().FirstOrDefault(x => x.GlobalId == elem.GlobalId);

            string[] PsetsI = new string[]
                {
                    "Pset_ConcreteElementGeneral",
                };

            // The lookup runs before any transaction opens, so an element from another model or
            // one already deleted writes nothing.
            if (res == null) return;

            using (var transaction = Model.BeginTransaction("Add Props"))
            {
                var s1 = "ExpCheck_HeatSupplyNetworkElements";

                var pset1 = Model.Instances.New<IfcPropertySet>();
                pset1.Name = s1;
                pset1.Description = s1;

                // Slabs are labelled precast and every other element is labelled monolithic.
                var materElem = res is Xbim.Ifc4.SharedBldgElements.IfcSlab ? "Железобетон сборный" : "Железобетон монолитный";

                // The element's name is copied into the type property, or null when the name is
                // unset.
                var psv1 = CreateStringProperty("MGE_ElementType", "Тип элемента", res.Name.HasValue ? (string)res.Name.Value : null);
                pset1.HasProperties.Add(psv1);

                var psv2 = CreateSingleValueProperty("MGE_ElementHeightBottom", "Нижняя отметка элемента", BtnH, IfcUnitEnum.ABSORBEDDOSEUNIT, IfcSIUnitName.METRE);
                pset1.HasProperties.Add(psv2);

                var psv3 = CreateSingleValueProperty("MGE_ElementHeightTop", "Верхняя отметка элемента", TopH, IfcUnitEnum.ABSORBEDDOSEUNIT, IfcSIUnitName.METRE);
                pset1.HasProperties.Add(psv3);

                var psv4 = CreateStringProperty("Material", "Материал", materElem);
                pset1.HasProperties.Add(psv4);

                var psv5 = CreateStringProperty("MGE_DesignFeatures", "Конструктивные особенности", "не установлен");
                pset1.HasProperties.Add(psv5);

                var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                relProps.Name = "Property Association";
                relProps.Description = "";
                relProps.RelatedObjects.Add(res);
                relProps.RelatingPropertyDefinition = pset1;

                transaction.Commit();
            }

            // This runs after the first transaction has committed, because each
            // ifc_Fill_Gruope_data call opens its own transaction.
            if (res is Xbim.Ifc4.SharedBldgElements.IfcWall || res is Xbim.Ifc4.SharedBldgElements.IfcSlab)
            {
                var isSlab = res is Xbim.Ifc4.SharedBldgElements.IfcSlab;

                var elemCode = isSlab ? "ЭЛ 30 10 80" : "ЭЛ 30 10 15";
                var materCode = isSlab ? "СТ 00 15 01" : "СТ 00 15 02";
                var materName = isSlab ? "Железобетон сборный" : "Железобетон монолитный";
                var constrMethod = isSlab ? "Precast" : "In-situ";

                // Rows marked 'ifcReal' are stored as numbers by ifc_Fill_Gruope_data, and the
                // '{мм}' marker makes the two cover values 40 mm.
                string[][] concreteData = new string[][]
                {
                    new string[]{"ConstructionMethod", "Место производства", constrMethod},
                    new string[]{"StructuralClass", "Уровень ответственности", "КС-2"},
                    new string[]{"ReinforcementVolumeRatio", "Расход арматуры", "120", "ifcReal"},
                    new string[]{"ConcreteCover", "Толщина защитного слоя", "40", "ifcReal", "{мм}"},
                    new string[]{"ConcreteCoverAtLinks", "Толщина защитного слоя хомутов", "40", "ifcReal", "{мм}"},
                };
                ifc_Fill_Gruope_data(res, "Pset_ConcreteElementGeneral", concreteData);

                string[][] elemData = new string[][]
                {
                    new string[]{"MGE_ElementCode", "Код элемента", elemCode},
                    new string[]{"MGE_Name", "МГЭ_Наименование", res.Name.HasValue ? (string)res.Name.Value : null},
                    new string[]{"MGE_Position", "МГЭ_Марка элемента", "B25 W6 F150"},
                    new string[]{"MGE_Gost", "МГЭ_Обозначение", "ГОСТ 26633-2015"},
                    new string[]{"MGE_MaterialCode", "МГЭ_Код материала несущей конструкции", materCode},
                    new string[]{"MGE_Material", "МГЭ_Наименование материала несущей конструкции", materName},
                };

                // Slabs get one extra row for the slab-type code, added by converting the array to
                // a list and back.
                if (elem is Xbim.Ifc4.SharedBldgElements.IfcSlab)
                {
                    var lstData = elemData.ToList();
                    lstData.Add(new string[] { "MGE_SlabType", "МГЭ_Назначение", "НД 01 01 10" });
                    elemData = lstData.ToArray();
                }

                var elemKind = isSlab ? "Slab" : "Wall";
                // The set name follows the element kind, 'ExpCheck_Slab' or 'ExpCheck_Wall'.
                ifc_Fill_Gruope_data(res, "ExpCheck_" + elemKind, elemData);

                string[][] materialData = new string[][]
                {
                    new string[]{"MGE_ConcreteGrade", "МГЭ_Класс бетона В", "B25"},
                    new string[]{"MGE_WaterResist", "МГЭ_Водонепроницаемость W", "W6"},
                    new string[]{"MGE_FreezeDurability", "МГЭ_Морозостойкость F", "F150"},
                    new string[]{"MGE_ConcreteGost", "МГЭ_Обозначение", "ГОСТ 26633-2015"},
                };
                ifc_Fill_Gruope_data(res, "ExpCheck_MaterialConcrete", materialData);

                string[][] reinforceData = new string[][]
                {
                    new string[]{"MGE_ReinforceStrengthClass", "МГЭ_Класс арматуры", "А240"},
                };
                // The reinforcement set has the same name for slabs and walls.
                ifc_Fill_Gruope_data(res, "ExpCheck_WallReinforcement", reinforceData);
            }
        }



        /// <summary>
        /// Returns the integer between the first and second '#' in the element name, so 'Ring #12'
        /// gives 12. A name without '#' makes the index throw, which is caught, and a non-numeric
        /// part fails TryParse; both give 0.
        /// </summary>
        public int GetNumElemFromName(Xbim.Ifc4.ProductExtension.IfcElement elem)
        {
            int rslt = 0;
            try
            {
                var prv0 = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                int.TryParse(elem.Name.ToString().Split('#')[1], out rslt);
            }
            catch { }

            return rslt;
        }


        /// <summary>
        /// Returns at once for a null element. Otherwise it creates a 'Pset_BuildingCommon' set
        /// whose Name and Decription properties both hold the element's name, or null when the name
        /// is unset.
        /// </summary>
        public void CreatePipe_SS_Properties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem)
        {
            if (elem == null) return;


            using (var transaction = Model.BeginTransaction("Add Well Props"))
            {
                // PSET

                var pset1 = Model.Instances.New<IfcPropertySet>();
                pset1.Name = "Pset_BuildingCommon";
                pset1.Description = "Pset_BuildingCommon";

                var psv1 = CreateStringProperty("Name", "Тип элемента", elem.Name.HasValue ? (string)elem.Name.Value : null);
                pset1.HasProperties.Add(psv1);

                var psv2 = CreateStringProperty("Decription", "Опbсание обекта", elem.Name.HasValue ? (string)elem.Name.Value : null);
                pset1.HasProperties.Add(psv2);

                transaction.Commit();
            }
        }


        /// <summary>
        /// Turns the public properties of an External_Engineering object into IFC property sets on
        /// elem, one set per property category. lens holds two lengths in millimetres, which are
        /// passed on in metres. The work runs in three transactions in a fixed order: create the
        /// empty sets, fill them, then attach them to elem. The order matters because the second
        /// and third steps find each set again by its Description.
        /// </summary>
        public void CreatePipeProperties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem, bool asFut, double[] lens)
        {

            CreatePipe_SS_Properties(trb, elem);
            External_Engineering bd = new External_Engineering(trb, asFut, lens[0] / 1000, lens[1] / 1000);

            // For routes where isBlockKabKanaliz is true, a separate set with levels, material and
            // type is written first. asFut decides whether it describes the case or the pipe, and
            // the material is the case's or the pipe's to match.
            if (trb.MyTrassa.isBlockKabKanaliz())
            {
                var typeElem = asFut ? "Футляр" : "Труба";
                var materElem = asFut ? trb.prFut.futMater : trb.Mater;

                Create_futlar_Or_Pipe_SS_Properties(trb, elem, bd.UpPiket(), bd.DwPiket(), materElem, typeElem);
            }

            // FilterByNetWorkType is called before the properties are read, so reflection sees bd
            // only after that call has acted on it.
            bd.FilterByNetWorkType();

            // TypeDescriptor reports the properties together with their attributes, so Category,
            // Description, DisplayName and IsBrowsable come from the External_Engineering class.
            var props_ = TypeDescriptor.GetProperties(bd);

            List<PropertyDescriptor> lstProps = new List<PropertyDescriptor>();
            foreach (PropertyDescriptor prop in props_)
                lstProps.Add(prop);

            // Sorting by the text after the last '!' in the category keeps the properties of one
            // set together and fixes the order in which the sets are created.
            lstProps = lstProps.OrderBy(x => getStrForIFC(x.Category)).ToList();

            List<string> FV_Groupes = new List<string>();

            // Each browsable category yields one key of the form 'category\element name', added
            // once; category 'X!Pipe' on element 'P1' gives 'Pipe\P1'. Non-browsable properties
            // create no set.
            foreach (PropertyDescriptor prop in lstProps)
                if (prop.IsBrowsable)
                    if (FV_Groupes.IndexOf(getStrForIFC(prop.Category) + @"\" + (elem.Name.HasValue ? (string)elem.Name.Value : null)) == -1)
                        FV_Groupes.Add(getStrForIFC(prop.Category) + @"\" + (elem.Name.HasValue ? (string)elem.Name.Value : null));

            // PSET

            using (var transaction = Model.BeginTransaction("Add Prop Sets"))
            {
                foreach (var group in FV_Groupes)
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    // The set's Name is the key with '\element name' removed, and the full key
                    // goes into Description so the later steps can find this element's set. Those
                    // lookups take the first set in the whole model with a matching Description,
                    // so keys must be unique among the sets in the model.
                    pset1.Name = group.Replace(@"\" + (elem.Name.HasValue ? (string)elem.Name.Value : null), "");
                    pset1.Description = group;

                }
                transaction.Commit();
            }
            // PROPERTIES

            using (var transaction = Model.BeginTransaction("Add Props"))
            {
                foreach (var prop in lstProps)
                {
                    if (prop.IsBrowsable)
                    {
                        // A null value becomes an empty string for text and numeric handling.
                        object val = prop.GetValue(bd);
                        string pval = "";
                        if (val != null) pval = val.ToString();

                        IfcSIUnitName sIUnitName = IfcSIUnitName.METRE;

                        var dd = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

                        // The type is decided from the CLR type name: Int32 and Double are
                        // numeric, Boolean is logical, and anything else is text.
                        bool isInt = prop.PropertyType.Name.ToUpper() == "INT32";// type

                        bool isNumber = ((prop.PropertyType.Name.ToUpper() == "DOUBLE") | isInt);  // type

                        bool isbool = (prop.PropertyType.Name.ToUpper() == "BOOLEAN");  // type

                        double fl_num = 0;
                        // Both '.' and ',' are replaced by the current culture's decimal separator
                        // before parsing, so '1,25' and '1.25' both give 1.25; a failed parse
                        // leaves 0.
                        if (isNumber) double.TryParse(pval.Replace(".", dd).Replace(",", dd), out fl_num);

                        // Any property whose name contains MGE_ElementNumber takes the text after
                        // the first '#' in the element name instead and is written as text.
                        // Without a '#', the caught exception leaves the reflected value in place.
                        if (prop.Name.IndexOf("MGE_ElementNumber") != -1)
                        {
                            try
                            {
                                pval = elem.Name.Value.ToString().Split('#')[1];
                            }
                            catch { }

                            isNumber = false;

                        }

                        IfcSIPrefix sIPrefix = IfcSIPrefix.EXA;


                        // Markers in the property description choose the prefix and unit, and they
                        // are checked in this order, so a later match overrides an earlier one.
                        // Without any marker, EXA stays, which CreateSingleValueProperty treats as
                        // no prefix.
                        if (prop.Description.IndexOf("{мм}") != -1) sIPrefix = IfcSIPrefix.MILLI;
                        if (prop.Description.IndexOf("{км}") != -1) sIPrefix = IfcSIPrefix.KILO;
                        if (prop.Description.IndexOf("{мега}") != -1) sIPrefix = IfcSIPrefix.MEGA;
                        if (prop.Description.IndexOf("{кило}") != -1) sIPrefix = IfcSIPrefix.KILO;
                        if (prop.Description.IndexOf("{куб.м}") != -1) sIUnitName = IfcSIUnitName.CUBIC_METRE;

                        // '{none}' writes the unit without a name.
                        bool isNone = (prop.Description.IndexOf("{none}") != -1);
                        string rName = prop.Name;

                        // A name containing 'Material_' is cut at its first '_', so
                        // 'Material_Pipe' becomes 'Material'. After that, any '_VD_' in the name
                        // is removed.
                        if (rName.IndexOf("Material_") != -1)
                        {
                            rName = rName.Split('_')[0];
                        }


                        if (rName.IndexOf("_VD_") != -1)
                        {
                            rName = rName.Replace("_VD_", "");
                        }


                        IfcPropertySingleValue ctProp = null;


                        if (isbool)
                        {
                            // Boolean properties cast the value directly, so they need a non-null
                            // bool.
                            ctProp = CreateLogicalProperty(rName, prop.DisplayName, (bool)val);
                        }
                        else
                            ctProp = isNumber ? CreateSingleValueProperty(rName, prop.DisplayName, fl_num, IfcUnitEnum.ABSORBEDDOSEUNIT, sIUnitName, sIPrefix, isInt, isNone) : CreateStringProperty(rName, prop.DisplayName, pval);

                        // The same key built for the groups is used to find this property's set.
                        string ctObj = getStrForIFC(prop.Category) + @"\" + (elem.Name.HasValue ? (string)elem.Name.Value : null);


                        var pset1 = Model.Instances.OfType<IfcPropertySet>().FirstOrDefault(x => x.Description == ctObj);

                        if (pset1 != null)
                        {
                            // For those routes the two level properties are not added here, since
                            // the set written by Create_futlar_Or_Pipe_SS_Properties already holds
                            // them.
                            if (trb.MyTrassa.isBlockKabKanaliz())
                            {
                                if(ctProp.Name.ToString().ToUpper() == "MGE_ElementHeightBottom".ToUpper() || ctProp.Name.ToString().ToUpper() == "MGE_ElementHeightTop".ToUpper()) continue;
                            }

                            pset1.HasProperties.Add(ctProp);
                        }
                    }
                }
                transaction.Commit();
            }

            using (var transaction = Model.BeginTransaction("Property Association"))
            {
                // In the third step, each set found is linked to elem through its own
                // relationship.
                foreach (var ctObj in FV_Groupes)
                {
                    var pset1 = Model.Instances.OfType<IfcPropertySet>().FirstOrDefault(x => x.Description == ctObj);
                    if (pset1 != null)
                    {
                        var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                        relProps.Name = "Property Association";
                        relProps.Description = "";
                        relProps.RelatedObjects.Add(elem);
                        relProps.RelatingPropertyDefinition = pset1;
                    }
                }

                transaction.Commit();
            }
        }


        /// <summary>
        /// Writes one 'ExpCheck_CommunicationNetworkElements' set on elem. The two levels are
        /// numbers in metres taken from TopH and BtnH, the service life is the number 600 with a
        /// time unit and no unit name, and the remaining rows are text.
        /// </summary>
        public void Create_futlar_Or_Pipe_SS_Properties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem, double TopH, double BtnH, string materElem, string typeElem)
        {
            var s1 = "ExpCheck_CommunicationNetworkElements";

            string[] Names = new string[]
            {
                "MGE_ElementType",
                "MGE_ElementHeightBottom",
                "MGE_ElementHeightTop",
                "Material",
                "MGE_DesignFeatures",
                "MGE_OperatingTime"             // срок эксплуатации

            };

            string[][] ValsI = new string[][]
            {
                new string[]{s1 , Names[0], "Тип элемента", typeElem},
                new string[]{s1 , Names[1], "Нижняя отметка элемента", BtnH.ToString()},
                new string[]{s1 , Names[2], "Верхняя отметка элемента", TopH.ToString()},
                new string[]{s1 , Names[3], "Материал", materElem},
                new string[]{s1 , Names[4], "Конструктивные особенности", "нет данных"},
                new string[]{s1 , Names[5], "Минимальный срок службы, мес", "600"},
            };


            using (var transaction = Model.BeginTransaction("Add Props ss futlar"))
            {

                var pset1 = Model.Instances.New<IfcPropertySet>();
                pset1.Name = s1;
                pset1.Description = s1;

                // Every row names the same set, so the filter keeps all six in table order.
                var trb0 = ValsI.Where(x => x[0] == s1);
                foreach (var item in trb0)
                {
                    IfcPropertySingleValue psv = null;

                    if (item[1] == Names[1])
                    {
                        // The level rows take the double parameters directly; the ToString text in
                        // the table is not used for them.
                        psv = CreateSingleValueProperty(item[1], item[2], BtnH, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
                    }
                    else if (item[1] == Names[2])
                    {
                        psv = CreateSingleValueProperty(item[1], item[2], TopH, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
                    }
                    else if (item[1] == Names[5])
                    {
                        // EXA means no prefix and the final true leaves the unit name unset, so
                        // METRE is not written.
                        psv = CreateSingleValueProperty(item[1], item[2], 600, IfcUnitEnum.TIMEUNIT, IfcSIUnitName.METRE, IfcSIPrefix.EXA, false, true);
                    }
                    else
                    {
                        psv = CreateStringProperty(item[1], item[2], item[3]);
                    }

                    if (psv != null)
                        pset1.HasProperties.Add(psv);

                }




                var relProps1 = Model.Instances.New<IfcRelDefinesByProperties>();
                relProps1.Name = "Property Association";
                relProps1.Description = "";
                relProps1.RelatedObjects.Add(elem);
                relProps1.RelatingPropertyDefinition = pset1;

                transaction.Commit();

            }
        }


        /// <summary>
        /// Writes three sets for a communication-network well element, each in its own transaction,
        /// from rows of [set, property, description, value]. The levels and service life are
        /// numbers, as in Create_futlar_Or_Pipe_SS_Properties, and all other rows are text.
        /// </summary>
        public void Create_vallevo_SS_Properties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem, double TopH, double BtnH, string materElem, string nameElem)
        {
            if (elem == null) return;

            string Numelem = "";
            try
            {
                // The element number is the left well's Col_Number; if reading it throws, for
                // example when dtColLeft is null, the number stays empty.
                Numelem = trb.dtColLeft.Col_Number;
            }
            catch { }


            var s1 = "Pset_BuildingCommon";
            var s2 = "ExpCheck_ElementsCommon";
            var s3 = "ExpCheck_CommunicationNetworkElements";


            string[] Names = new string[]
            {
                "Name",
                "Description",
                "MGE_ElementCode",
                "MGE_ElementNumber",
                "MGE_ElementType",
                "MGE_ElementHeightBottom",
                "MGE_ElementHeightTop",
                "Material",
                "MGE_DesignFeatures",
                "MGE_OperatingTime"             // срок эксплуатации

            };

            string[][] ValsI = new string[][]
            {
                new string[]{s1 , Names[0], "Наименование объекта", "Колодец сети связи"},
                new string[]{s1 , Names[1], "Описание обекта", "Типовой колодец"},
                new string[]{s2 , Names[2], "Класс объекта инженерных систем по классификатору «Инженерные сети»", "СС 40 45"},
                new string[]{s2 , Names[3], "Номер элемента", Numelem},
                new string[]{s3 , Names[4], "Тип элемента", nameElem},
                new string[]{s3 , Names[5], "Нижняя отметка элемента", BtnH.ToString()},
                new string[]{s3 , Names[6], "Верхняя отметка элемента", TopH.ToString()},
                new string[]{s3 , Names[7], "Материал", materElem},
                new string[]{s3 , Names[8], "Конструктивные особенности", "нет данных"},
                new string[]{s3 , Names[9], "Минимальный срок службы, мес", "600"},

            };

            string[] PsetsI = new string[] { s1, s2, s3 };

            // Each set commits separately, so an exception in a later set leaves the earlier ones
            // in the model.
            foreach (var s in PsetsI)
            {
                using (var transaction = Model.BeginTransaction("Add Props ss cols"))
                {

                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = s;
                    pset1.Description = s;

                    var trb0 = ValsI.Where(x => x[0] == s);
                    foreach (var item in trb0)
                    {
                        IfcPropertySingleValue psv = null;

                        if (item[1] == Names[5])
                        {
                            psv = CreateSingleValueProperty(item[1], item[2], BtnH, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
                        }
                        else if (item[1] == Names[6])
                        {
                            psv = CreateSingleValueProperty(item[1], item[2], TopH, IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE);
                        }
                        else if (item[1] == Names[9])
                        {
                            psv = CreateSingleValueProperty(item[1], item[2], 600, IfcUnitEnum.TIMEUNIT, IfcSIUnitName.METRE, IfcSIPrefix.EXA, false, true);
                        }
                        else
                        {
                            psv = CreateStringProperty(item[1], item[2], item[3]);
                        }

                        if (psv != null)
                            pset1.HasProperties.Add(psv);

                    }

                    var relProps1 = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps1.Name = "Property Association";
                    relProps1.Description = "";
                    relProps1.RelatedObjects.Add(elem);
                    relProps1.RelatingPropertyDefinition = pset1;

                    transaction.Commit();

                }
            }
        }

        /// <summary>
        /// For the model's copy of elem, found by GlobalId, writes two sets in one transaction. The
        /// first is a common set with the classifier code from Utils.GetCode_MMSK and the number
        /// parsed from the element's name. The second is a water-supply set with type, levels,
        /// material and a fixed design-features text. Nothing is written when the element is not in
        /// Model.
        /// </summary>
        public void Create_vallevo_Kan_Properties(Communic trb, Xbim.Ifc4.ProductExtension.IfcElement elem, double TopH, double BtnH, string materElem, string nameElem)
        {
            var res = Model.Instances.OfType<Xbim.Ifc4.ProductExtension.IfcElement>().FirstOrDefault(x => x.GlobalId == elem.GlobalId);
            if (res != null)
            {
                using (var transaction = Model.BeginTransaction("Add Well Props"))
                {
                    var pset1 = Model.Instances.New<IfcPropertySet>();
                    pset1.Name = "ExpCheck_ElementsCommon";
                    pset1.Description = "ExpCheck_ElementsCommon";

                    string[] propsName = new string[]
                    {
                        "MGE_ElementCode",
                        "MGE_ElementNumber",
                    };

                    string[] prop2Name = new string[]
                    {
                        "Класс объекта инженерных систем по классификатору МССК «Системы»",
                        "Номер элемента",
                    };

                    // GetNumElemFromName gives 0 for names without '#', so such elements get the
                    // number '0' as text.
                    string[] valss = new string[]
                    {
                        Utils.GetCode_MMSK(trb),
                        GetNumElemFromName(res).ToString(),
                    };

                    for (int i = 0; i < propsName.Length; i++)
                    {
                        var psv = CreateStringProperty(propsName[i], prop2Name[i], valss[i]);
                        pset1.HasProperties.Add(psv);
                    }

                    var relProps = Model.Instances.New<IfcRelDefinesByProperties>();
                    // The two relationships carry different names, '... 0' and '... 1', for the
                    // common set and the water-supply set.
                    relProps.Name = "Property Association 0";
                    relProps.Description = "";
                    relProps.RelatedObjects.Add(res);
                    relProps.RelatingPropertyDefinition = pset1;

                    var s1 = "ExpCheck_WaterSupplyNetworkElements";

                    var pset2 = Model.Instances.New<IfcPropertySet>();
                    pset2.Name = s1;
                    pset2.Description = s1;

                    var psv1 = CreateStringProperty("MGE_ElementType", "Тип элемента", nameElem);
                    pset2.HasProperties.Add(psv1);

                    // Levels are stored as real values with the unit name METRE and no prefix, in
                    // the order bottom then top.
                    var psv2 = CreateSingleValueProperty("MGE_ElementHeightBottom", "Нижняя отметка элемента", BtnH, IfcUnitEnum.ABSORBEDDOSEUNIT, IfcSIUnitName.METRE);
                    pset2.HasProperties.Add(psv2);

                    var psv3 = CreateSingleValueProperty("MGE_ElementHeightTop", "Верхняя отметка элемента", TopH, IfcUnitEnum.ABSORBEDDOSEUNIT, IfcSIUnitName.METRE);
                    pset2.HasProperties.Add(psv3);

                    var psv4 = CreateStringProperty("Material", "Материал", materElem);
                    pset2.HasProperties.Add(psv4);

                    var psv5 = CreateStringProperty("MGE_DesignFeatures", "Конструктивные особенности", "не установлен");
                    pset2.HasProperties.Add(psv5);

                    var relProps1 = Model.Instances.New<IfcRelDefinesByProperties>();
                    relProps1.Name = "Property Association 1";
                    relProps1.Description = "";
                    relProps1.RelatedObjects.Add(res);
                    relProps1.RelatingPropertyDefinition = pset2;

                    transaction.Commit();
                }


            }
        }



        /// <summary>
        /// Saves the model as an IFC file at the path stored by Init and then disposes it, so the
        /// writer needs Init again before further use.
        /// </summary>
        public void Finish()
        {
            
            // StorageType.Ifc writes the text exchange format regardless of the extension of
            // _fileName.
            Model.SaveAs(_fileName, Xbim.IO.StorageType.Ifc);
            DisposeIfNeeded();
        }



    }
}
