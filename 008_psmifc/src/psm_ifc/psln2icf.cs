/*
 * Exports outdoor utility-network routes (Trassa) to an IFC file through an IcfWriter built on
 * Xbim types. CreateToms sorts routes into volumes (TOM) made of groups keyed by TypeComm, and
 * places rain and household sewer outlet routes in the heat and pressure-sewer volumes. Convert
 * walks volume, group, route and pipe, writing a site per group, a building per route and a storey
 * per pipe, with pipe bodies, casings, reinforcement shells and end wells. It reads the shared
 * psm_Vars route and well lists and the psm_acad_Global contour lists. It removes wells from
 * DataBaseVallevo as it writes them, and it needs outputFile set first.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;
using System.Linq;
using Xbim.Ifc;
using Xbim.Ifc4.UtilityResource;
using Xbim.Ifc4.ProfileResource;
using Xbim.Ifc4.GeometryResource;
using Xbim.Ifc4.RepresentationResource;
using Xbim.Ifc4.ProductExtension;
using obmevel.psm_knl.psm_Kernel;
using Xbim.Ifc4.Interfaces;
using System.Drawing;
using obmevel.psm_knl;
using psm_cfunc;

namespace psm_ifc
{
    /// <summary>
    /// Static helpers that turn the route model into IFC: route grouping (SelectByTypes,
    /// CreateToms), well and axis lookups (WellPos, PntByDistase, GetDatabaseCol) and the writer
    /// pass in Convert.
    /// </summary>
    public class Psln2Icf
    {
        /// <summary>
        /// Target path handed to IcfWriter.Init at the start of Convert; it is static, so it must
        /// be assigned before Convert runs and is shared by every call.
        /// </summary>
        public static string outputFile;

        /// <summary>
        /// Bucket of routes of one network type inside a volume; Name must equal Trassa.TypeComm
        /// exactly, because TOM.addTrassa picks the group by that comparison.
        /// </summary>
        public class groupeTrasses
        {
            public string Name;
            /// <summary>
            /// Stays null until the first addTrs; Convert skips a group whose list is still null,
            /// so no site is written for it.
            /// </summary>
            public List<Trassa> trss; // трасы относящиеся к данной группе

            /// <summary>
            /// Filter_Dia only feeds the one-off LensFilter computation below; the totals Convert
            /// uses are computed again there with filter 0.
            /// </summary>
            public groupeTrasses(string _name, double Filter_Dia)// фильтр по диаметру в мм
            {
                // At construction trss is still null, so LensTraceFilerDia takes its early return
                // and LensFilter is set to {0, 0}.
                LensFilter = LensTraceFilerDia(Filter_Dia);
                Name = _name;
            }
            /// <summary>
            /// Creates the list on first use; no duplicate check is made, so a route added twice is
            /// also counted twice in the length totals.
            /// </summary>
            public void addTrs(Trassa t)
            {
                if (trss == null) trss = new List<Trassa>();

                trss.Add(t);
            }

            public double[] LensFilter; // length all / length diаmeter >= filter
            /// <summary>
            /// Returns {total length, length of pipes whose project diameter is at least FilterDia}
            /// over all pipes of all routes in the group; null routes and routes without Trubs add
            /// nothing, and a null list gives {0, 0}. Example: pipes with spans 40 and 25 and
            /// diameters 300 and 150 mm, filter 200 → {65, 40}.
            /// </summary>
            public double[] LensTraceFilerDia(double FilterDia) // фильтер труб по диаметру в мм
            {
                double LensA = 0.0;
                double LensA1 = 0.0;
                if (trss == null) return new double[2];

                foreach (Trassa pTr in trss)
                {
                    if (pTr != null)
                    {
                        if (pTr.Trubs != null)
                        {
                            foreach (Communic trb1 in pTr.Trubs)
                            {
                                // GetProjectDia(false) is an int compared directly with FilterDia,
                                // which the constructor's comment gives in millimetres.
                                int dia = trb1.GetProjectDia(false);

                                // A pipe's length is taken as the x of its axis base minus the
                                // axis's own x; PntByDistase uses the same difference for the
                                // right-end offset. A negative difference lowers both totals.
                                double len = (trb1.AXE.GetBase().x - trb1.AXE.x);

                                LensA += len;

                                // The test uses >=, so a pipe of exactly the filter diameter
                                // counts. With FilterDia 0, as Convert passes, any non-negative
                                // diameter counts and both totals are equal.
                                if (dia >= FilterDia) LensA1 += len;
                            }
                        }
                    }
                }
                return new double[2] { LensA, LensA1 };
            }
        }

        /// <summary>
        /// Volume for one network name: holds the groups that Convert turns into IFC sites. Groups
        /// must be created with addTypes before routes are sorted into them with addTrassa.
        /// </summary>
        public class TOM // том группа
        {
            public List<groupeTrasses> grps;

            public string TomName;
            /// <summary>
            /// grps stays null here; addTrassa calls grps.Find, which throws NullReferenceException
            /// on a null list, so addTypes has to run first.
            /// </summary>
            public TOM( string name)
            {
                TomName = name;
            }
            /// <summary>
            /// Each call appends a new group with filter 0 and no duplicate check; if a name is
            /// added twice, addTrassa fills only the first matching group.
            /// </summary>
            public void addTypes(string typeNmae)
            {
                if (grps == null) grps = new List<groupeTrasses>();
                grps.Add(new groupeTrasses(typeNmae, 0));
            }
            /// <summary>
            /// The group is chosen by TypeComm; a route whose type has no group is dropped without
            /// notice.
            /// </summary>
            public void addTrassa(Trassa t)
            {
                groupeTrasses grDN = grps.Find(x => x.Name == t.TypeComm);
                if (grDN != null) grDN.addTrs(t);
            }

            /// <summary>
            /// Builds "Л" + Etap + network code + Stady + "_П24", where the code comes from
            /// TomName. Example: Etap "24", TomName "Теплосеть", Stady "ГП" → "Л24_ТС_ГП_П24". A
            /// TomName that matches none of the names adds no code and no separator: "Л24ГП_П24".
            /// </summary>
            public string GenerNameIFC(string Etap, string Stady)
            {
            //L_24_СС_П24_ГП
                string s = "Л"+ Etap;
                if (TomName == "Телефонная канализация") s = s + "_СС_";
                if (TomName == "Теплосеть") s = s + "_ТС_";
                if (TomName == "Водопровод") s = s + "_НВ_";
                if (TomName == "Бытовая канализация") s = s + "_K1_";
                if (TomName == "Дождевая канализация") s = s + "_ДК_";
                if (TomName == "Сеть электроснабжения от 110 кВ") s = s + "_ЭН_";
                if (TomName == "Напорная канализация") s = s + "_НK_";
                string t = "_П24";
                return s + Stady+t;
            }
        }


        /// <summary>
        /// Splits the global PrTrasses into one Trasses per distinct TypeComm and leaves out routes
        /// for which isLockProj() is true. A type whose routes are all locked still adds an empty
        /// Trasses to the result.
        /// </summary>
        public static List<Trasses> SelectByTypes()// выбрать трассы сгрупированные по типам инж сетей
        {
            List<Trasses> lIstNet = new List<Trasses>(); // инж сети выбранные по типу
            // Distinct network types, so each type's routes are gathered in one pass of the loop
            // below.
            HashSet<string> gr = new HashSet<string>();
            foreach (Trassa t in (Trasses)obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses) gr.Add(t.TypeComm);

            foreach (string typ in gr)
            {
                // FindAll returns an empty list rather than null when nothing matches; the Count
                // test then decides whether a Trasses is added.
                List<Trassa> thisTypeItmes = (obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses as Trasses).ToList().FindAll(x => x.TypeComm == typ);
                if (thisTypeItmes!=null)
                if (thisTypeItmes.Count>0)
                {
                    Trasses rr1 = new Trasses();
                    foreach (Trassa t in thisTypeItmes) if (t.isLockProj() == false) rr1.Add(t);
                    lIstNet.Add(rr1);
                }
            }
            return lIstNet;
        }
        /// <summary>
        /// Plan position of a well at its bottom height cDno, or null. With AsLast it is the end of
        /// the well's left pipe, used only when the well has no right pipe. Otherwise it is the
        /// start of its right pipe. In Convert, null means the well is neither written nor removed
        /// from DataBaseVallevo.
        /// </summary>
        public static piket WellPos(DataColdec col, bool AsLast)
        {
            piket psWell = null;
            if (AsLast)
            {
                if (col._RightTrb == null)
                {
                    if (col._LeftTrb != null)
                    {
                        piket axe1 = col._LeftTrb.AXE.PlanSegment;
                        // Example: the left pipe's segment runs from (100, 200) to (130, 240) and
                        // cDno is 97.5 → piket (130, 240) with height 97.5 labelled "дно".
                        psWell = new piket(axe1.@base.x, axe1.@base.y, new descrH(col.cDno, "дно"), null);
                    }
                }
            }
            else
            {
                if (col._RightTrb != null)
                {
                    piket axe1 = col._RightTrb.AXE.PlanSegment;
                    psWell = new piket(axe1.x, axe1.y, new descrH(col.cDno, "дно"), null);
                }
            }
            return psWell;
        }

        /// <summary>
        /// Builds volumes from routes: drops routes with peresLock "Да", collects the volume names,
        /// creates one TOM per name and then fills its groups. Rain and household sewer routes are
        /// split by their outlet flags between their own volumes and the heat and pressure-sewer
        /// volumes.
        /// </summary>
        public static List<TOM> CreateToms(Trasses traces)// формировать список томов
        {
            // A set, so a network type seen on many routes yields one volume.
            HashSet<string> vList = new HashSet<string>();// имена груп по типам инж сетей с учетом отсутствия попереч выпусков
            List<Trassa> listNoLockProj =new List<Trassa>();// список не в проекте

            foreach (Trassa t in traces)// убрать блокированные
            {
                // Only the exact string "Да" excludes a route; any other value, including empty,
                // keeps it.
                if (t.peresLock != "Да") listNoLockProj.Add(t);
            }

            // Used only for Count > 0 below: the rain sewer volume exists only if at least one
            // rain route is not a heat-network outlet (isVodovypusk_TS false), and likewise for
            // household sewer with isVodovypusk_KN.
            List<Trassa> listVodivDojd = listNoLockProj.FindAll(x => x.TypeComm == "Дождевая канализация" && x.isVodovypusk_TS() == false);
            List<Trassa> listVodivNapor = listNoLockProj.FindAll(x => x.TypeComm == "Бытовая канализация" && x.isVodovypusk_KN() == false);


            foreach (Trassa t in listNoLockProj)
            {
                // Volume names come only from routes with isLockProj() false, but the groups below
                // are filled from listNoLockProj, which is filtered by peresLock alone.
                if (t.isLockProj() == false)
                {
                    if (t.TypeComm == "Дождевая канализация")
                    {
                        // Example: every rain route is a heat outlet → listVodivDojd is empty, no
                        // "Дождевая канализация" volume is made, and those routes appear only
                        // under "Теплосеть".
                        if (listVodivDojd.Count > 0) vList.Add(t.TypeComm);
                    }
                    else if (t.TypeComm == "Бытовая канализация")
                    {
                        if (listVodivNapor.Count > 0) vList.Add(t.TypeComm);
                    }
                    else
                    {
                        vList.Add(t.TypeComm);
                    }
                }
            }


            // заполнение грпуп

            List<TOM> toms = new List<TOM>(); // том с инж сетями

            // All volumes are created first, in the set's enumeration order, then filled by name
            // in a second pass over the same set.
            foreach(string vitem in vList)
            {
                toms.Add(new TOM(vitem));
            }

            foreach (string vitem in vList)
            {
                // Each name in vList got exactly one TOM in the loop above, so the lookup finds
                // it.
                TOM ttt = toms.Find(x => x.TomName == vitem);
                if (ttt != null)
                {
                    // The heat volume holds two groups: the heat-network routes, then the rain
                    // routes flagged as heat outlets.
                    if (vitem == "Теплосеть")
                    {
                        List<Trassa> TrTeplo = listNoLockProj.FindAll(x => x.TypeComm == vitem);
                        if (TrTeplo != null)
                        {
                            if (TrTeplo.Count > 0)
                            {
                                ttt.addTypes(TrTeplo[0].TypeComm);
                                foreach (Trassa tT in TrTeplo) ttt.addTrassa(tT);
                            }
                        }
                        // These rain outlet routes are placed only here; if no heat-network route
                        // passes the isLockProj check, no "Теплосеть" volume exists and they
                        // appear in no volume.
                        List<Trassa> listVodiv_PROD_TS = listNoLockProj.FindAll(x => x.TypeComm == "Дождевая канализация" && x.isVodovypusk_TS());
                        if (listVodiv_PROD_TS != null)
                        {
                            if (listVodiv_PROD_TS.Count > 0)
                            {
                                ttt.addTypes(listVodiv_PROD_TS[0].TypeComm);
                                foreach (Trassa tT in listVodiv_PROD_TS) ttt.addTrassa(tT);
                            }
                        }
                    }
                    else if (vitem == "Напорная канализация")
                    {
                        // The pressure-sewer volume first gets a "Бытовая канализация" group of
                        // household sewer routes flagged by isVodovypusk_KN, then its own
                        // "Напорная канализация" routes; without a pressure-sewer route this
                        // volume, and so these outlets, are not produced.
                        List<Trassa> listVodiv_PROD_KN = listNoLockProj.FindAll(x => x.TypeComm == "Бытовая канализация" && x.isVodovypusk_KN());
                        if (listVodiv_PROD_KN != null)
                        {
                            if (listVodiv_PROD_KN.Count > 0)
                            {
                                ttt.addTypes(listVodiv_PROD_KN[0].TypeComm);
                                foreach (Trassa tT in listVodiv_PROD_KN) ttt.addTrassa(tT);
                            }
                        }
                        List<Trassa> listNapor = listNoLockProj.FindAll(x => x.TypeComm == vitem);
                        if (listNapor != null)
                        {
                            if (listNapor.Count > 0)
                            {
                                ttt.addTypes(listNapor[0].TypeComm);
                                foreach (Trassa tT in listNapor) ttt.addTrassa(tT);
                            }
                        }
                    }
                    else if (vitem == "Дождевая канализация")
                    {
                        // The rain volume keeps only rain routes that are not heat outlets, so no
                        // route ends up in both this volume and the heat volume.
                        List<Trassa> TrTeplo = listNoLockProj.FindAll(x => x.TypeComm == vitem && (x.isVodovypusk_TS()==false));
                        if (TrTeplo != null)
                        {
                            if (TrTeplo.Count > 0)
                            {
                                ttt.addTypes(TrTeplo[0].TypeComm);
                                foreach (Trassa tT in TrTeplo) ttt.addTrassa(tT);
                            }
                        }
                    }
                    else if (vitem == "Бытовая канализация")
                    {
                        // Mirror of the rain case: household sewer routes flagged by
                        // isVodovypusk_KN go to the pressure-sewer volume, the rest stay here.
                        List<Trassa> TrTeplo = listNoLockProj.FindAll(x => x.TypeComm == vitem && (x.isVodovypusk_KN() == false));
                        if (TrTeplo != null)
                        {
                            if (TrTeplo.Count > 0)
                            {
                                ttt.addTypes(TrTeplo[0].TypeComm);
                                foreach (Trassa tT in TrTeplo) ttt.addTrassa(tT);
                            }
                        }
                    }

                    else
                    {
                        // Any other network type gets a single group with all its routes.
                        List<Trassa> TrTeplo = listNoLockProj.FindAll(x => x.TypeComm == vitem);
                        if (TrTeplo != null)
                        {
                            if (TrTeplo.Count > 0)
                            {
                                ttt.addTypes(TrTeplo[0].TypeComm);
                                foreach (Trassa tT in TrTeplo) ttt.addTrassa(tT);
                            }
                        }
                    }
                }
            }

            return toms;
        }

        /// <summary>
        /// Point on a pipe's sloped axis at dist metres from its start, or null. The axis is a 3D
        /// line from the plan start at AXE.H1 height to the plan end at the base's H1 height, so
        /// the returned height is interpolated. Example: a 10 m line rising from 100.0 to 101.0 and
        /// dist 2 → height 100.2.
        /// </summary>
        public static piket PntByDistase(Communic trb, double dist)// получить петикет с заданым растоянием от начала оси
        {
            piket axe1 = trb.AXE.PlanSegment;
            // A pipe without a plan segment has no axis to measure along.
            if (axe1 == null) return null;

            Line ln = new Line(new Point3d(axe1.x, axe1.y, trb.AXE.H1.H), new Point3d(axe1.GetBase().x, axe1.GetBase().y, trb.AXE.GetBase().H1.H));

            try
            {
                // GetPointAtDist throws when the distance is outside the line; the catch turns any
                // failure into null, and callers then keep the pipe's own end point.
                Point3d p = ln.GetPointAtDist(dist);
                return new piket(p.X, p.Y, new descrH(p.Z, "не определен"), null);

            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Gathers the distinct wells of all routes of one network type from the global PrTrasses.
        /// It takes the left well of every pipe whose left well is visible, plus the right well of
        /// the last pipe of each chain. Entries are de-duplicated by Col_Number.
        /// </summary>
        public static List<DataColdec> GetDatabaseCol(string TypeComm)
        {
            List<DataColdec> cols = new List<DataColdec>();
            Trasses trs = (Trasses)obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;

            List<Trassa> lsTrs = trs.FindByType(TypeComm);

            foreach(Trassa t in lsTrs)
            {
                foreach (Communic trb in t.Trubs)
                {
                    // IsColVis(false) tests the left well; pipes whose left well is hidden add
                    // nothing from that end.
                    if (trb.IsColVis(false))
                    {
                        if (cols.Count > 0)
                        {
                            // Wells are shared between adjacent pipes, so a number already listed
                            // is skipped; the empty-list branch below only avoids the search.
                            DataColdec d1 = cols.Find(x => x.Col_Number == trb.dtColLeft.Col_Number);
                            if (d1 == null) cols.Add(trb.dtColLeft);
                        }
                        else
                        {
                            cols.Add(trb.dtColLeft);
                        }
                    }
                    // Right wells are read only from a pipe with no next pipe; any other right
                    // well is the left well of the following pipe and is gathered there.
                    if (trb.GetNextTrb(1) == null)
                    {
                        if (trb.IsColVis(true))
                        {
                            if (cols.Count > 0)
                            {
                                DataColdec d1 = cols.Find(x => x.Col_Number == trb.dtColRight.Col_Number);
                                if (d1 == null) cols.Add(trb.dtColRight);
                            }
                            else
                            {
                                cols.Add(trb.dtColRight);
                            }
                        }
                    }
                }
            }
            return cols;
        }


        /// <summary>
        /// All volumes are written through one writer, opened once here; Finish is called once,
        /// after all volumes, their groups and routes are written.
        /// </summary>
        public static void Convert(TOM[] toms, Trasses traces)
        {
            IcfWriter icf3 = new IcfWriter();
            icf3.Init(outputFile, "Наружные инженерные сети");
            // Wells are loaded into the shared DataBaseVallevo before any lookup below; each well
            // found there is removed once written, so the same well reached from a second pipe or
            // route is not written again.
            traces.GET_DATABASE_VALLEVO_ALL();

            // Telephone duct wells still to be written; Convert removes each one as it draws it,
            // so a well shared by two pipes is drawn once.
            List<DataColdec> colsCC = GetDatabaseCol("Телефонная канализация");

            foreach (TOM t in toms)
            {
                int counterWell = 0; 
                int countWellRemouve = 0;
                string remouveWell = "";
                foreach (groupeTrasses gr in t.grps)
                {
                    // Group totals computed once with filter 0 and attached to every pipe and
                    // casing property set written for this group, so each element carries the same
                    // two numbers.
                    double[] lensSum = gr.LensTraceFilerDia(0); // длины труб обхщие и с фильтром по диаметру

                    if (gr.trss != null)
                    {
                        string nameSite = "Сеть " + gr.Name;
                        // One IFC site per group, named "Сеть " followed by the group name.
                        IfcSite site = icf3.Add_Site(nameSite);
                        icf3.Create_ifcSite_Properties(site);

                        foreach (Trassa trs in gr.trss)// проход по трассам в группе
                        {

                            //________________________________________________________________
                            IfcBuilding building = icf3.Add_Building(site, trs, trs.DeveloperOrg);
                            // State code and building properties are fixed text, except the fifth
                            // and seventh entries, which Utils derives from the route.
                            string State = "ЛО";
                            string[] PropstyBuilding = {
                                                         "г. Город, округ Условный, район Условный, ул. Условная",
                                                         "ООО «Проектная организация»",
                                                         "ГКУ «Заказчик»",
                                                         "«Дороги, инженерные коммуникации, инженерные сооружения(с выносом инженерных коммуникаций) в районе Условный, ул.Условная».",
                                                         Utils.MGE_Get_ObjectName(trs),
                                                         "1105-24-1",
                                                         Utils.GetCode_MMSK_T(trs,true)
                                                       };
                            icf3.Create_Buiding_Properties(building, State, PropstyBuilding);

                            string br_name = trs.DeveloperOrg;


                            // Route colour converted once from the AutoCAD colour and used for
                            // most elements; casings, reinforcement shells and their footings are
                            // written in Color.Gray instead.
                            Color clr = psm_function_system.acad_convert_color(trs.color);

                            foreach (Communic trb in trs.Trubs)
                            {
                                // A storey per pipe; everything belonging to this pipe, except
                                // wells, is attached to it.
                                IfcBuildingStorey storey1 = icf3.Add_BuildingStorey(building, trs, null, trb);

                                // Heat-network pipes first get a channel element; any exception
                                // there is swallowed, so the rest of this pipe is still written.
                                if (trs.TypeComm == "Теплосеть")
                                {
                                    try
                                    {
                                        icf3.CraeateKanal_TS(storey1, trb, trs, clr);
                                    }
                                    catch
                                    {

                                    }
                                }

                                // axe1 is the start of the pipe's plan segment; its @base is the
                                // end.
                                piket axe1 = trb.AXE.PlanSegment;

                                // h1 and h2 are the start and end heights from this piket; the
                                // casing and beam blocks below overwrite them.
                                piket zem = trb.Present_Otmetka_Axis_Value(false);

                                double h1 = zem.H1.H;
                                double h2 = zem.H2.H;

                                // Project diameter in millimetres to radius in metres: 219 →
                                // 0.1095. innerDia is converted the same way.
                                double Od_T = trb.GetProjectDia(false) / 2.0 / 1000.0;
                                double id_T = trb.innerDia / 2.0 / 1000.0;
                                string mater = trb.Mater;
                                List<IfcRepresentationItem> listPipeTelo = new List<IfcRepresentationItem>();
                                IfcElement pipe = null;

                                // An empty material writes no pipe body, so pipe stays null and is
                                // passed as null to CreateWell further down.
                                if (mater != "")
                                {
                                    ObjectTypeEnum ot1 = (trs.IsElectrical()) ? ObjectTypeEnum.CabelElement : ObjectTypeEnum.Pipe;
                                    if (trs.TypeComm == "Телефонная канализация")
                                    {
                                        // Half the duct block width in metres; conduits start at
                                        // −w1 from the axis.
                                        double w1 = trb.Tel_Proj_Width() / 2.0 / 1000.0;
                                        double w11 = -w1;

                                        double h11 = trb.AXE.H1.H;
                                        double h21 = trb.AXE.GetBase().H1.H;
                                        //___________________________________________
                                        double dH = (trb.TEL_H_BLOCK + trb.TEL_H_BLOCK_ZAZOR) / 1000.0;
                                        // Writes a grid of Tel_Proj_HCount rows by
                                        // tel_Count_trub_gorizontal conduits. Example: width 480,
                                        // TEL_H_BLOCK 100, gap 20 → w1 0.24, dH 0.12; a row's
                                        // conduits sit at offsets −0.24, −0.12, 0, 0.12, and each
                                        // further row is 0.12 lower.
                                        for (int ih = 0; ih < trb.Tel_Proj_HCount; ih++)
                                        {
                                            for (int iw = 0; iw < trb.tel_Count_trub_gorizontal; iw++)
                                            {
                                                // Conduit radii in metres: outer from TEL_H_BLOCK,
                                                // inner 5 mm smaller in diameter. Example: 110 →
                                                // 0.055 and 0.0525.
                                                double ww1 = (trb.TEL_H_BLOCK) / 2.0 / 1000.0;
                                                double ww2 = (trb.TEL_H_BLOCK - 5) / 2.0 / 1000.0;
                                                piket a1 = trb.AXE.PlanSegment;
                                                piket a2 = trb.AXE.PlanSegment.GetBase();

                                                // Both ends are shifted sideways by the same offset
                                                // relative to the segment, so each conduit runs
                                                // parallel to the axis.
                                                piket a11 = psm_cfunc.c_psm_functions.offsetXY(a1, trb.AXE.PlanSegment, w11);
                                                piket a12 = psm_cfunc.c_psm_functions.offsetXY(a2, trb.AXE.PlanSegment, w11);
                                                w11 += dH;

                                                pipe = icf3.CreatePipe(storey1, "Труба", a11.x, a11.y, h11, a12.x, a12.y, h21, ww2,
                                                    ww1,
                                                    ObjectTypeEnum.Pipe, clr);
                                                icf3.CreatePipeProperties(trb, pipe, false, lensSum);
                                            }
                                            // смещение Оси
                                            h11 -= dH;
                                            h21 -= dH;
                                            w11 = -w1;

                                        }

                                        //создание колодцу

                                        //_______________________________________________________________
                                        if (trb.IsColVis(false)) // создаем левый колодец телефонной канализации если он не блокирован
                                        {
                                            // The well is drawn only while it is still in colsCC;
                                            // removing it first means a later pipe that reaches
                                            // the same well skips it.
                                            DataColdec d1 = colsCC.Find(x => x.Col_Number == trb.dtColLeft.Col_Number);
                                            if (d1!=null)
                                            {
                                                colsCC.Remove(d1);// 2023-05-09 фильтр колодцев чтобы не повторялись
                                                // The well outline is a contour from
                                                // Conturs_ss_Vallevo that contains the pipe's start
                                                // point; every matching contour is drawn.
                                                foreach (piket cons1 in psm_acad_Global.Conturs_ss_Vallevo)
                                                {
                                                    piket c2 = trb.AXE.PlanSegment;
                                                    if (cons1.InPolygon(c2.x, c2.y))
                                                    {
                                                        // Neck ring and hatch heights in millimetres, used
                                                        // below for the ring (300) and cover (140) and for
                                                        // placing the well's top.
                                                        int gerlovina = 140;
                                                        int poziuciya = 300;
                                                        DataColdec d = trb.dtColLeft;
                                                        if (d != null)
                                                        {
                                                            double h0 = d.TopZem();
                                                            //параметры в единицы метра                                                            
                                                            List<(double, double)> lss = new List<(double, double)>();
                                                            cons1.Reset();
                                                            while (cons1.MoveNext())
                                                            {
                                                                piket po = cons1.Current;
                                                                // Contour vertices become offsets from the pipe
                                                                // start, the point at which the column is placed.
                                                                lss.Add((po.x - axe1.x, po.y - axe1.y));
                                                            }

                                                            // Example: ground top h0 150.00 → well top dnoV =
                                                            // 150.00 − (300 − 140)/1000 = 149.84; with cH 1500
                                                            // the bottom dnoH = 148.34.
                                                            double dnoV = h0 - (poziuciya - gerlovina) / 1000.0; // уровень горловины
                                                            double dnoH = dnoV - d.cH / 1000.0;// дно колодца

                                                            //h0 - vysota v metraah

                                                            IfcBuildingStorey storeyWell = icf3.Add_BuildingStorey(building, trs, d, null);
                                                            if (storeyWell != null)
                                                            {
                                                                IfcElement ifcWellSS_CC = icf3.CreatePolygonalColumn(storeyWell, "колодец кабельной канализации марки ККС", axe1.x, axe1.y, dnoH, axe1.x, axe1.y, dnoV, lss, ObjectTypeEnum.ProxyElem, clr, 1, 0);
                                                                icf3.Create_vallevo_SS_Properties(trb, ifcWellSS_CC, dnoV, dnoH, "Железобетон", d.typeCol_);
                                                                // Each cover point inside the contour gets a 300 mm
                                                                // neck ring from dnoV up and a 140 mm hatch on top
                                                                // of it, so with dnoV 149.84 the ring spans
                                                                // 149.84–150.14 and the hatch 150.14–150.28.
                                                                foreach (piket conter in psm_acad_Global.Covers_ss_Vallevo)// поуск Gоловины
                                                                {
                                                                    if (cons1.InPolygon(conter.x, conter.y))
                                                                    {
                                                                        piket coordinates = new piket(conter.x, conter.y, new descrH(dnoV, "не определен"), null);
                                                                        int LidohLyka = 420;
                                                                        int diLuka = 410;

                                                                        IfcElement elementCC1 = icf3.CraeteRing(storeyWell, "Кольца горловины Д700 мм", poziuciya, LidohLyka * 2, 60, 0, coordinates, clr);
                                                                        icf3.Create_vallevo_SS_Properties(trb, elementCC1, coordinates.H1.H + poziuciya / 1000.0, coordinates.H1.H, "Железобетон", "Горловина");// create material
                                                                        // Raised by the ring height so the hatch is placed
                                                                        // on the ring's top.
                                                                        coordinates.H1.H += poziuciya / 1000.0;
                                                                        IfcElement elementCC2 = icf3.CraeteRing(storeyWell, "Люк с обечайкой чугунный", gerlovina, diLuka, diLuka, 0, coordinates, clr);
                                                                        icf3.Create_vallevo_SS_Properties(trb, elementCC2, coordinates.H1.H + gerlovina / 1000.0, coordinates.H1.H, "Чугун", "Люк");// create material
                                                                    }
                                                                }
                                                            }
                                                        }

                                                    }
                                                }
                                            }
                                        }

                                        if (trb.IsColVis(true)) // создаем правый колодец телефонной канализации если он не блокирован
                                        {
                                            DataColdec d1 = colsCC.Find(x => x.Col_Number == trb.dtColRight.Col_Number);
                                            if (d1 != null)
                                            {
                                                colsCC.Remove(d1);// 2023-05-09 фильтр колодцев чтобы не повторялись
                                                foreach (piket cons1 in psm_acad_Global.Conturs_ss_Vallevo)
                                                {
                                                    // The right well is found and placed at the segment
                                                    // end, and its contour offsets below are taken from
                                                    // that end.
                                                    piket c2 = trb.AXE.PlanSegment.GetBase();
                                                    if (cons1.InPolygon(c2.x, c2.y))
                                                    {
                                                        int gerlovina = 140;
                                                        int poziuciya = 300;
                                                        DataColdec d = trb.dtColRight;
                                                        if (d != null)
                                                        {
                                                            double h0 = d.TopZem();
                                                            //параметры в единицы метра
                                                            List<(double, double)> lss = new List<(double, double)>();
                                                            cons1.Reset();
                                                            while (cons1.MoveNext())
                                                            {
                                                                piket po = cons1.Current;
                                                                lss.Add((po.x - c2.x, po.y - c2.y));
                                                            }

                                                            double dnoV = h0 - (poziuciya - gerlovina) / 1000.0; // уровень горловины
                                                            double dnoH = dnoV - d.cH / 1000.0;// дно колодца

                                                            //h0 - vysota v metraah
                                                            IfcBuildingStorey storeyWell = icf3.Add_BuildingStorey(building, trs, d, null);
                                                            if (storeyWell != null)
                                                            {
                                                                IfcElement ifcWellSS_CC = icf3.CreatePolygonalColumn(storeyWell, "колодец кабельной канализации марки ККС", c2.x, c2.y, dnoH, c2.x, c2.y, dnoV, lss, ObjectTypeEnum.ProxyElem, clr, 1, 0);
                                                                icf3.Create_vallevo_SS_Properties(trb, ifcWellSS_CC, dnoV, dnoH, "Железобетон", d.typeCol_);
                                                                foreach (piket conter in psm_acad_Global.Covers_ss_Vallevo)// поуск Gоловины
                                                                {
                                                                    if (cons1.InPolygon(conter.x, conter.y))
                                                                    {
                                                                        piket coordinates = new piket(conter.x, conter.y, new descrH(dnoV, "не определен"), null);
                                                                        int LidohLyka = 420;
                                                                        int diLuka = 410;

                                                                        IfcElement elementCC1 = icf3.CraeteRing(storeyWell, "Кольца горловины Д700 мм", poziuciya, LidohLyka * 2, 60,0, coordinates, clr);
                                                                        icf3.Create_vallevo_SS_Properties(trb, elementCC1, coordinates.H1.H + poziuciya / 1000.0, coordinates.H1.H, "Железобетон", "Горловина");// create material
                                                                        coordinates.H1.H += poziuciya / 1000.0;
                                                                        IfcElement elementCC2 = icf3.CraeteRing(storeyWell, "Люк с обечайкой чугунный", gerlovina, diLuka, diLuka,0, coordinates, clr);
                                                                        icf3.Create_vallevo_SS_Properties(trb, elementCC2, coordinates.H1.H + gerlovina / 1000.0, coordinates.H1.H, "Чугун", "Люк");// create material
                                                                    }
                                                                }
                                                            }
                                                        }

                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else // для не телефонной
                                    {
                                        // Non-telephone pipes run straight from (axe1, h1) to
                                        // (axe1 end, h2), trimmed at each end where a well is
                                        // visible.
                                        Line line1 = new Line();
                                        line1.StartPoint = new Point3d(axe1.x, axe1.y, h1);
                                        line1.EndPoint = new Point3d(axe1.@base.x, axe1.@base.y, h2);

                                        Point3d pt1 = line1.StartPoint;
                                        Point3d pt2 = line1.EndPoint;
                                        // Start moved in by (cDia − 100)/2000 metres. Example:
                                        // cDia 1000 → 0.45 m from the start.
                                        if (trb.IsColVis(false)) // диаметар левого колодца
                                        {
                                            double dist = (trb.dtColLeft.cDia-100) / 2000.0;
                                            pt1 = line1.GetPointAtDist(dist);
                                        }
                                        if (trb.IsColVis(true)) // диаметар правого колодца (если заходит наоборот)
                                        {
                                            double dist = (trb.GetRightCol().cDia-100) / 2000.0;
                                            // The end is moved back by the same rule measured from
                                            // the far end, using GetRightCol's diameter.
                                            pt2 = line1.GetPointAtDist(line1.Length-dist);
                                        }
                                        int countPipe = 1;
                                        int distPipe = 0;
                                        // sDists holds space-separated spacings; the pipe count is
                                        // the number of entries plus one, and only the first entry
                                        // is parsed as the spacing.
                                        if (trb.sDists != "")
                                        {
                                            string[] ss1 = trb.sDists.Split(' ');
                                            countPipe = ss1.Length + 1;
                                            // If the first entry does not parse, distPipe stays 0
                                            // and all pipes are written on the axis itself.
                                            int.TryParse(ss1[0], out distPipe);
                                        }
                                        if (countPipe > 1)
                                        {

                                            // Pipes are offset from −distPipe/2, stepping by
                                            // distPipe. Example: "600" → 2 pipes at −0.3 and +0.3
                                            // m; "600 600" → 3 pipes at −0.3, +0.3 and +0.9 m.
                                            double dist1 = -distPipe/2.0/1000; // смещение оси
                                            double dist2 = distPipe / 1000.0;  // смещение для повторения
                                            piket ps1 = new piket(pt1.X, pt1.Y);
                                            piket ps2 = new piket(pt2.X, pt2.Y);
                                            // allLn refers to the same object as ps1, so ps2 is
                                            // added to ps1 itself, and that object serves as the
                                            // reference line for offsetXY.
                                            piket allLn = ps1;
                                            allLn.Add(ps2);
                                            double distoffset = dist1;
                                            for (int i = 0; i < countPipe; i++)
                                            {
                                                piket p1 = psm_cfunc.c_psm_functions.offsetXY(ps1,allLn, distoffset);
                                                piket p2 = psm_cfunc.c_psm_functions.offsetXY(ps2,allLn, distoffset);
                                                distoffset += dist2;
                                                // With ShowPipe false no pipe is written, but the
                                                // offsets are still stepped.
                                                if (trb.ShowPipe)
                                                {
                                                    pipe = icf3.CreatePipe(storey1, "Труба", p1.x, p1.y, pt1.Z, p2.x, p2.y, pt2.Z,
                                            id_T,
                                            Od_T,
                                            ObjectTypeEnum.Pipe, clr);
                                                    icf3.CreatePipeProperties(trb, pipe, false, lensSum);
                                                }

                                            }
                                        }
                                        else
                                       

                                        {
                                            if (trb.ShowPipe)
                                            {
                                                pipe = icf3.CreatePipe(storey1, "Труба", pt1.X, pt1.Y, pt1.Z, pt2.X, pt2.Y, pt2.Z,
                                                id_T,
                                                Od_T,
                                                ObjectTypeEnum.Pipe,
                                                clr);
                                                icf3.CreatePipeProperties(trb, pipe, false, lensSum);
                                                // The body column (outer radius Od_T and width 0.4 +
                                                // Od_T) is kept in listPipeTelo so the chamber wall
                                                // below can be cut by it; multi-pipe and telephone
                                                // runs add nothing to that list.
                                                listPipeTelo.Add(icf3.CreateColumn_Axis(storey1, "Тело трубы", axe1.x, axe1.y, h1, axe1.@base.x, axe1.@base.y, h2, Od_T, (0.4 + Od_T), clr));
                                            }
                                        }
                                    }
                                }

                                if (trb.prOboyma != null)
                                {
                                    // A shell is written only when both cross-section sizes are
                                    // positive.
                                    if ((trb.prOboyma.ObSize().x > 0) && (trb.prOboyma.ObSize().y > 0))
                                    {
                                        double propMz = trb.prOboyma.LY / 1000.0;
                                        double propV = trb.prOboyma.ObSize().y;
                                        double propA = trb.prOboyma.ObSize().x;
                                        
                                        piket axis = trb.AXE.PlanSegment;
                                        // The axis is lifted by the pipe's project radius at both
                                        // ends, and the shell geometry below is set out from these
                                        // raised points.
                                        double od_pip = trb.GetProjectRadius();

                                        double xAxis1 = axis.x;
                                        double yAxis1 = axis.y;
                                        double zAxis1 = trb.AXE.H1.H+ od_pip;

                                        double xAxis2 = axis.@base.x;
                                        double yAxis2 = axis.@base.y;
                                        double zAxis2 = trb.AXE.@base.H1.H + od_pip;

                                        // Half of LY in metres; the shell axis sits that far above
                                        // the raised pipe axis, and the same value is the offset
                                        // passed to the hole set.
                                        double chetver = trb.prOboyma.LY/2.0/1000.0;

                                        double ot1 = (zAxis1 + chetver);
                                        double ot2 = (zAxis2 + chetver);

                                        IfcElement ifcObona = icf3.CreateRectangularColumnWithHoleSet(
                                            storey1
                                            , "Железобетонная обойма усиления"
                                            , xAxis1
                                            , yAxis1
                                            , ot1
                                            , xAxis2
                                            , yAxis2
                                            , ot2
                                            , propA
                                            , propV
                                            , 0
                                            ,-chetver
                                            , 1, 1
                                            , 0
                                            , 0
                                            , od_pip
                                            , Color.Gray);// create geometry
                                        // The shell's property heights are the midpoint of ot1 and
                                        // ot2 ± half the shell height. Example: ot1 100.0, ot2
                                        // 100.4, propV 0.6 → 99.9 and 100.5.
                                        double m1 = Math.Min(ot1, ot2);
                                        double d1 = Math.Abs(ot2 - ot1)/2.0;
                                        double beton1= m1+ d1  - propV / 2;
                                        double beton2 = m1 + d1 + propV / 2;
                                        icf3.Create_vallevo_Kan_Properties(trb, ifcObona, beton2, beton1, "B15", "Обойма усиления");// create material

                                        // The footing centre is placed half of (shell height +
                                        // footing height) below each shell end, so it lies
                                        // directly under the shell. Example: propV 0.6, footing ≈
                                        // 0.1 → 0.35 below ot1.
                                        if (trb.Betonka > 0)
                                        {
                                            double hBetonka = trb.Betonka / 1000.1;
                                            IfcElement ifc_Beton_podguot = icf3.CreateRectangularColumn(storey1, "Бетонная подготовка под обойму",
                                            xAxis1
                                            , yAxis1
                                            , ot1- (propV +hBetonka)/2.0
                                            , xAxis2
                                            , yAxis2
                                            , ot2 - (propV + hBetonka) / 2.0
                                            , ObjectTypeEnum.FootingElement,
                                             propA
                                            , hBetonka
                                            , Color.Gray);
                                            // Footing properties are fixed values passed as
                                            // strings.
                                            icf3.Create_ifcFooting_Properties(ifc_Beton_podguot, "0.000","B7,5", "СТ 00 10 02", "Бетон монолитный", "W2", "F50");
                                            
                                        }
                                        
                                    }
                                }
                                if (trb.prFut != null)
                                {
                                    // A casing is written only for a positive casing diameter; its
                                    // outer radius in metres is GetDF/2000.
                                    if (trb.prFut.GetDF() > 0)
                                    {
                                        double odD_T = trb.prFut.GetDF() / 2000.0;


                                        double wall1 = trb.prFut.FutStenka() / 1000.0;
                                        // A zero wall thickness falls back to 3 mm, so the inner
                                        // radius stays below the outer.
                                        if (wall1 == 0) wall1 = 0.003;

                                        double NutriD_T = odD_T - wall1;

                                        string material_F = trb.prFut.futMater;

                                        // For telephone ducts the casing is lowered by half the
                                        // duct block height; other networks use no shift.
                                        double dh= (trb.MyTrassa.TypeComm == "Телефонная канализация") ? trb.Tel_Proj_Height()/2000.0 : 0;

                                        piket approval_axe1 = axe1;
                                        piket approval_axe2 = axe1.GetBase();

                                        

                                        // LX moves the casing start along the sloped axis and
                                        // takes that point's interpolated height; if PntByDistase
                                        // returns null, the pipe start and earlier h1 are kept.
                                        if (trb.prFut.LX > 0)
                                        {
                                            piket pp = PntByDistase(trb, trb.prFut.LX / 1000.0);
                                            if (pp != null)
                                            {
                                                approval_axe1 = pp;
                                                h1 = pp.H1.H;
                                            }
                                        }

                                        if (trb.prFut.RX > 0)
                                        {
                                            // RX is measured back from the far end, using the same
                                            // x span that LensTraceFilerDia treats as the pipe
                                            // length.
                                            piket pp = PntByDistase(trb, trb.AXE.GetBase().x - trb.AXE.x - trb.prFut.RX / 1000.0);
                                            if (pp != null)
                                            {
                                                approval_axe2 = pp;
                                                h2 = pp.H1.H;
                                            }
                                        }

                                        // LY and RY raise each end in metres after the telephone
                                        // shift; h1 and h2 keep these values for the rest of this
                                        // pipe.
                                        h1 = h1 +(trb.prFut.LY / 1000.0-dh);
                                        h2 = h2 +(trb.prFut.RY / 1000.0-dh);

                                        Line line2 = new Line();
                                        line2.StartPoint = new Point3d(approval_axe1.x, approval_axe1.y, h1);
                                        line2.EndPoint = new Point3d(approval_axe2.x, approval_axe2.y, h2);

                                        Point3d pt3 = line2.StartPoint;
                                        Point3d pt4 = line2.EndPoint;

                                        // The casing is trimmed at visible wells by the same
                                        // diameter rule as the pipe body.
                                        if (trb.IsColVis(false)) // диаметар левого колодца
                                        {
                                            double dist = (trb.dtColLeft.cDia - 100) / 2000.0;
                                            pt3 = line2.GetPointAtDist(dist);
                                        }
                                        if (trb.IsColVis(true)) // диаметар правого колодца (если заходит наоборот)
                                        {
                                            double dist = (trb.GetRightCol().cDia - 100) / 2000.0;
                                            pt4 = line2.GetPointAtDist(line2.Length - dist);
                                        }

                                        IfcElement pipe_futlar = icf3.CreatePipe(storey1, "Футляр", pt3.X, pt3.Y, pt3.Z,
                             pt4.X, pt4.Y, pt4.Z,
                             NutriD_T,
                             odD_T,
                             ObjectTypeEnum.Pipe,
                             Color.Gray);

                                        icf3.CreatePipeProperties(trb, pipe_futlar, true, lensSum);
                                    }
                                }



                                // в порядке очередности создания иначе пропадают объекты


                                if (trs.TypeComm != "Теплосеть")
                                {

                                    if (trb.IsColVis(false)) // создаем левый колодец если он не блокирован
                                    {
                                        // Water and pressure-sewer wells are built as chambers
                                        // from contour polygons; other types take a ready well
                                        // from DataBaseVallevo.
                                        if (trs.TypeComm == "Водопровод" || trs.TypeComm == "Напорная канализация")
                                        {
                                            DataColdec d = trb.dtColLeft;

                                            if (d != null)
                                            {
                                                Communic pr = trb.GetPrevTrb(1);
                                                IfcBuildingStorey storeyWellKNS = null;
                                                double sh2 = 0;
                                                piket approval_objVD_Wall = null;
                                                piket approval_objVD_dno = null;
                                                piket c2 = trb.AXE.PlanSegment;

                                                storeyWellKNS = icf3.Add_BuildingStorey(building, trs, d, null);

                                                // Chamber bottom: the pipe start height minus the
                                                // well's cZazor in metres.
                                                double hDno = trb.AXE.H1.H - d.cZazor / 1000.0;

                                                IfcElement ifcStena = null;

                                                // The first Objs_vd_Dno polygon containing the pipe
                                                // start becomes the chamber base; break stops at
                                                // that one, and the wall, beams, slabs and hatches
                                                // are then looked up inside it.
                                                foreach (piket cons1 in psm_acad_Global.Objs_vd_Dno)// дно
                                                {
                                                    if (cons1.InPolygon(c2.x, c2.y))
                                                    {
                                                        approval_objVD_dno = cons1;
                                                        // The base thickness is its H1 in millimetres,
                                                        // converted to metres; H2, if set, is written as a
                                                        // property string with a dot decimal separator.
                                                        sh2 = approval_objVD_dno.H1.H / 1000.0;
                                                        double sh3 = 0;

                                                        if (approval_objVD_dno.H2 != null) sh3 = approval_objVD_dno.H2.H;

                                                        //параметры в единицы метра
                                                        List<(double, double)> lss = new List<(double, double)>();
                                                        cons1.Reset();
                                                        while (cons1.MoveNext())
                                                        {
                                                            piket po = cons1.Current;
                                                            lss.Add((po.x - c2.x, po.y - c2.y));
                                                        }

                                                        // create Dno
                                                        IfcElement ifcKSS = icf3.CreatePolygonalColumn(storeyWellKNS, "Дно камеры колодца", c2.x, c2.y, hDno, 
                                                            c2.x, c2.y, hDno + sh2, 
                                                            lss, 
                                                            ObjectTypeEnum.FootingElement, clr, 1, 0);
                                                        icf3.Create_ifcFooting_Properties(ifcKSS, sh3.ToString().Replace(",", "."), "B25", "СТ 00 15 02", "Железобетон монилитный", "W6", "F150");
                                                        break;
                                                    }
                                                }

                                                // Without a base polygon nothing else of the chamber
                                                // is written.
                                                if (approval_objVD_dno != null)
                                                {
                                                    foreach (piket cons1 in psm_acad_Global.Objs_vd_Wall)// Стенка
                                                    {
                                                        // A wall belongs to the chamber when its centre lies
                                                        // inside the base polygon; only the first such wall
                                                        // is used.
                                                        piket c1 = cons1.PntCenter();
                                                        if (approval_objVD_dno.InPolygon(c1.x, c1.y))
                                                        {
                                                            approval_objVD_Wall = cons1;
                                                            List<(double, double)> lss = new List<(double, double)>();
                                                            approval_objVD_Wall.Reset();
                                                            while (approval_objVD_Wall.MoveNext())
                                                            {
                                                                piket po = approval_objVD_Wall.Current;
                                                                lss.Add((po.x - c2.x, po.y - c2.y));
                                                            }
                                                            if (storeyWellKNS != null)
                                                            {
                                                                double sh3 = 0;
                                                                try
                                                                {
                                                                    // The wall's H1 overwrites the well's cH, so the
                                                                    // beams, slab and hatch below use the wall height.
                                                                    // If H1 is null nothing is set; if H2 is null, cH is
                                                                    // set and sh3 stays 0.
                                                                    d.cH = (int)cons1.H1.H;
                                                                    sh3 = cons1.H2.H;
                                                                }
                                                                catch
                                                                {

                                                                }
                                                                // The wall rises from the top of the base (hDno +
                                                                // sh2) to hDno + cH/1000.
                                                                ifcStena = icf3.CreatePolygonalColumn(storeyWellKNS, 
                                                                    "стенка рабочей части колодца",
                                                                    c2.x, c2.y, hDno + sh2, 
                                                                    c2.x, c2.y, hDno + d.cH / 1000.0, 
                                                                    lss, ObjectTypeEnum.PolygonalColumn,
                                                                    clr, 1, 0);
                                                                icf3.Create_ifcWall_Properties(ifcStena, sh3.ToString().Replace(",", "."), "Железобетон монилитный", "СТ 00 15 02");
                                                            }
                                                            break;
                                                        }
                                                    }

                                                    // 20230512 Добор байки
                                                    List<IfcElement> listBalka = new List<IfcElement>();

                                                    foreach (piket cons1 in psm_acad_Global.Objs_vd_DobBalk)// Довод балка
                                                    {
                                                        piket c1 = cons1.PntCenter();
                                                        if (approval_objVD_dno.InPolygon(c1.x, c1.y))
                                                        {
                                                            if (cons1.H1 != null)
                                                            {
                                                                List<(double, double)> lss = new List<(double, double)>();
                                                                cons1.Reset();
                                                                while (cons1.MoveNext())
                                                                {
                                                                    piket po = cons1.Current;
                                                                    lss.Add((po.x - c2.x, po.y - c2.y));
                                                                }

                                                                double z = cons1.H1.H / 1000.0;
                                                                // Each beam is hung from the chamber top: its top
                                                                // ends at hDno + cH/1000. Example: hDno 145.0, cH
                                                                // 2000, H1 300 → the beam runs 146.7–147.0.
                                                                h1 = hDno - z+d.cH/1000.0;

                                                                IfcElement ifcBalka = icf3.CreatePolygonalColumn_Axis(storeyWellKNS, "Доборная балка"+cons1.Name, c2.x, c2.y, h1, c2.x, c2.y, h1+z, hDno + sh2, lss, ObjectTypeEnum.BeamElement, clr, 1, 0);
                                                                icf3.Create_ifcBeam_Properties(ifcBalka);
                                                                listBalka.Add(ifcBalka);
                                                            }
                                                        }
                                                    }

                                                    // Beams are cut out of the wall, then the pipe body
                                                    // columns are cut, so openings match what was
                                                    // written above.
                                                    if (listBalka.Count > 0)
                                                    {
                                                        icf3.ifcClipElements(ifcStena, listBalka);
                                                    }
                                                    icf3.ifcClipReps(ifcStena, listPipeTelo);

                                                    // плита перекрытия
                                                    bool headka = false;
                                                    foreach (piket cons1 in psm_acad_Global.Objs_vd_Plits)// Плита перекрытия
                                                    {
                                                        piket c1 = cons1.PntCenter();
                                                        if (approval_objVD_dno.InPolygon(c1.x, c1.y))
                                                        {
                                                            List<(double, double)> lss = new List<(double, double)>();
                                                            cons1.Reset();
                                                            while (cons1.MoveNext())
                                                            {
                                                                piket po = cons1.Current;
                                                                lss.Add((po.x - c2.x, po.y - c2.y));
                                                            }
                                                            // The slab sits on the wall top and is 0.16 m thick.
                                                            double hhh1 = hDno + d.cH / 1000.0;
                                                            // A slab named КП-12 is raised by one slab thickness
                                                            // (0.16 m) because a make-up slab goes under it; the
                                                            // flag also raises the neck start for the cover
                                                            // below to the slab's top.
                                                            if (cons1.Name.IndexOf("КП-12") != -1)
                                                            {
                                                                hhh1 += 0.16;
                                                                headka = true;// при заданном H будет вначале добор плиты
                                                            }
                                                            IfcElement ifcPlita = icf3.CreatePolygonalColumn(storeyWellKNS, 
                                                                cons1.Name,
                                                                c2.x, c2.y, hhh1, c2.x, c2.y, hhh1 + 0.16, lss, 
                                                                ObjectTypeEnum.SlabElement,
                                                                clr, 1, 0);
                                                            icf3.Create_ifcSlab_Properties(ifcPlita, cons1);
                                                        }
                                                    }

                                                    // Each hatch point inside the base polygon gets neck
                                                    // rings up to the ground and a cast-iron hatch.
                                                    foreach (piket cons1 in psm_acad_Global.Objs_vd_Luck)// Люк чуобмный
                                                    {
                                                        if (approval_objVD_dno.InPolygon(cons1.x, cons1.y))
                                                        {
                                                            // Neck rings start on the slab's top: 320 mm above the
                                                            // chamber top after a КП-12 slab on its make-up slab,
                                                            // otherwise 160 mm, one slab thickness.
                                                            int lidohLuka = (headka) ? 320 : 160;
                                                            double h33 = hDno + (d.cH+ lidohLuka) / 1000.0;
                                                            double h3 = d.TopZem();

                                                            piket newpiket = new piket(cons1.x, cons1.y, new descrH(h33, "не определен"), null);
                                                            int hh = 140;
                                                            // The ring height fills the space from the neck
                                                            // start to ground less the 140 mm hatch. Example:
                                                            // hDno 145.0, cH 2000, no КП-12 → h33 147.16; ground
                                                            // 150.0 → z1 = 2840 − 140 = 2700 mm. No rings are
                                                            // written when z1 ≤ 0.
                                                            int z1 = (int)((h3 - h33) * 1000 - hh);
                                                            if (z1 > 0)
                                                            {
                                                                if (cons1.H1 != null)
                                                                {
                                                                    double diLuka = cons1.H1.H;
                                                                    int diLuka2 = 410;
                                                                    // The hatch size is 410 only when the point's H1 is
                                                                    // exactly 840, otherwise 200; the ring diameter is
                                                                    // twice the integer half of H1.
                                                                    if (diLuka != 840) diLuka2 = 200;
                                                                    int poLyke = (int)diLuka / 2;

                                                                    IfcElement elementCC1 = icf3.CraeteRing(storeyWellKNS, "Кольца горловины Д700 мм", z1, 2 * poLyke, 60, 0, newpiket, clr);
                                                                    icf3.Create_vallevo_Kan_Properties(trb, elementCC1, newpiket.H1.H + z1 / 1000.0, newpiket.H1.H, "Железобетон", "Горловина");// create material
                                                                    newpiket.H1.H += z1 / 1000.0;
                                                                    IfcElement elementCC2 = icf3.CraeteRing(storeyWellKNS, "ОУЭ СМ 600 с двойной крышкой и ЗУ, чугунный люк", hh, diLuka2, diLuka2, 0, newpiket, clr);
                                                                    icf3.Create_vallevo_Kan_Properties(trb, elementCC2, newpiket.H1.H + hh / 1000.0, newpiket.H1.H, "Чугун", "Люк");// create material
                                                                }
                                                            }
                                                        }
                                                    }
                                                }

                                            }
                                        }
                                        else
                                        {
                                            // Other types use the well record from
                                            // DataBaseVallevo; after it is written it is removed,
                                            // so a later search for the same number finds nothing
                                            // and skips it.
                                            DataColdec d = obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Find(x => x.Col_Number == trb.dtColLeft.Col_Number);
                                            if (d != null)
                                            {
                                                // Telephone wells were already drawn from colsCC
                                                // above, so here they are skipped.
                                                if (trs.TypeComm != "Телефонная канализация")
                                                {
                                                    IfcBuildingStorey storeyWell = icf3.Add_BuildingStorey(building, trs, d, null);
                                                    // Placed at the start of the well's own right pipe,
                                                    // which WellPos reads from the well record, not from
                                                    // trb.
                                                    piket psWell = WellPos(d, false);
                                                    if (psWell != null)
                                                    {
                                                        try
                                                        {
                                                            // pipe is the last body written for this pipe, or
                                                            // null when none was written.
                                                            icf3.CreateWell(storeyWell, d, psWell, clr, pipe, trb);
                                                        }
                                                        catch (Exception e1)
                                                        {
                                                            // The error is shown and the well is still counted
                                                            // and removed, so the export goes on without it.
                                                            System.Windows.Forms.MessageBox.Show("1: " + e1.Message);
                                                        }
                                                        counterWell++;
                                                        remouveWell += counterWell + "\t" + d.Col_Number + "\r\n";
                                                        obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Remove(d);
                                                        countWellRemouve = obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Count;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // Right wells go through DataBaseVallevo for every
                                    // non-telephone type, water and pressure sewer included.
                                    if (trb.IsColVis(true)) // создаем правый колодец если он не блокирован
                                    {
                                        if (trs.TypeComm != "Телефонная канализация")
                                        {
                                            DataColdec d = obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Find(x => x.Col_Number == trb.dtColRight.Col_Number);
                                            if (d != null)
                                            {
                                                IfcBuildingStorey storeyWell = icf3.Add_BuildingStorey(building, trs, d, null);
                                                // AsLast returns a position only when the well has
                                                // no right pipe; otherwise nothing is written and
                                                // the well stays in the list, to be drawn later as
                                                // the left well of that pipe.
                                                piket psWell = WellPos(d, true);
                                                if (psWell != null)
                                                {
                                                    try
                                                    {
                                                        icf3.CreateWell(storeyWell, d, psWell, clr, pipe, trb);
                                                    }
                                                    catch (Exception e1)
                                                    {
                                                        System.Windows.Forms.MessageBox.Show("2: " + e1.Message);
                                                    }
                                                    counterWell++;
                                                    remouveWell += counterWell + "\t" + d.Col_Number + "\r\n";
                                                    obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Remove(d);
                                                    countWellRemouve = obmevel.psm_knl.psm_Global.psm_Vars.DataBaseVallevo.Count;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Called once, after every volume, group and route has been written.
            icf3.Finish();
        }
    }
}
