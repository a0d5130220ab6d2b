/*
 * Describes one engineering-network object as a set of public properties that a property grid or
 * exporter can read through TypeDescriptor, under the parameter names of the Moscow state expert
 * review ("Мосгорэкспертиза"). Most getters work out their value from the wrapped Communic: its
 * route, axis end heights, diameters, material and casing data. The others are plain settable
 * slots with no logic. The category string on each property controls its grouping and its
 * visibility. ApplyFilter, usually reached through FilterByNetWorkType after construction, hides
 * every property whose category neither contains the network code from codeCategory nor starts
 * with a space and a backslash.
 */
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace psm_ifc
{
    /// <summary>
    /// Класс генерирующий анотации в поле свойств по стандарту инженерии
    /// </summary>
    public class External_Engineering
    {
        /// <summary>
        /// Network-type category prefixes. ApplyFilter uppercases a category and tests whether it
        /// contains a code such as "01.1" or "03". A property is only selected by its network when
        /// its full category string contains that code.
        /// </summary>
        public const string CAT_VK = " 01.Водоснабжение и канализация ";
        public const string CAT_VD = " 01.1.Сети водоснабжения ";
        public const string CAT_KN = " 01.2.Сети канализации ";
        public const string CAT_EL = " 02.Электрические сети и сети связи ";
        public const string CAT_ES = " 02.1.Электрические сети ";
        public const string CAT_SS = " 02.2.Сети связи ";
        public const string CAT_TS = " 03.Тепловые сети ";
        public const string CAT_GZ = " 04.Газоснабжение ";
        /// <summary>
        /// Category strings that start with a space followed by a backslash are always kept visible
        /// by ApplyFilter, because it checks whether character index 1 is '\\'. Use this prefix for
        /// any group that must show for every network type.
        /// </summary>
        public const string MGE_P_SET_BCMN = " \\!Pset_BuildingCommon";
        public const string MGE_P_SET_PSTC = " \\!Pset_PipeSegmentTypeCommon";
        public const string MGE_CHECK_THNR = " \\!ExpCheck_TechNorms";
        public const string MGE_CHECK_PSCM = " \\!ExpCheck_PipeSegmentCommon";
        public const string MGE_CHECK_ELCM = " \\!ExpCheck_ElementsCommon";
        public const string MGE_CHECK_IZCM = " \\!ExpCheck_IsolationCommon";
        /// <summary>
        /// These check names carry their network code at the start, so a category built from one of
        /// them alone still matches the filter. For example, "04.!ExpCheck_GasNetwork" contains
        /// "04" and so stays visible for gas routes.
        /// </summary>
        public const string MGE_CHECK_WS_PC = "01.1.!ExpCheck_WaterSupplyPipelineCommon";
        public const string MGE_CHECK_WS_EH = "01.1.!ExpCheck_WaterSupplyElectricHeater";
        public const string MGE_CHECK_WS_NF = "01.1.!ExpCheck_WaterSupplyNetworkFitting";
        public const string MGE_CHECK_ELE_EC = "02.1.!ExpCheck_ElectricCircuitCommon";
        public const string MGE_CHECK_EAT_EC = "02.1.!ExpCheck_EarthingCommon";
        public const string MGE_CHECK_HSN_CM = "03.!ExpCheck_HeatSupplyNetworkCommon";
        public const string MGE_CHECK_HSN_ES = "03.!ExpCheck_HeatSupplyNetworkElements";
        public const string MGE_CHECK_HSN_FT = "03.!ExpCheck_HeatSupplyNetworkFitting";
        public const string MGE_CHECK_HSN_EQ = "03.!ExpCheck_HeatSupplyNetworkEquipment";
        public const string MGE_CHECK_HSN_ST = "03.!ExpCheck_HeatSupplyNetworkSupports";
        public const string MGE_CHECK_GAZ_NW = "04.!ExpCheck_GasNetwork";
        public const string MGE_CHECK_GAZ_PN = "04.!ExpCheck_PipeNetwork";
        public const string MGE_CHECK_WALL = "03.!ExpCheck_Wall";
        /// <summary>
        /// Placeholder text ("not applicable") returned by getters when the wrapped object is not a
        /// Communic, or when casing data is missing.
        /// </summary>
        public const string NOT_SUPP = "не применимо";

        /// <summary>
        /// __obj can be a Communic or a Trassa; other types make _Trassa return null. Len1 and Len2
        /// are not computed here: they come back unchanged as MGE_WaterConduitLength and
        /// MGE_WaterPipelineCommonLength.
        /// </summary>
        public External_Engineering(object __obj, bool AsFut, double Len1, double Len2)
        {
            _obj = __obj;
            _asFut = AsFut;
            _lenVDV = Len1;
            _lenAll = Len2;
        }
        /// <summary>
        /// The wrapped model object. Nearly every getter tests it with "is Communic" first and
        /// falls back to a fixed value otherwise.
        /// </summary>
        public object _obj = null;
        /// <summary>
        /// When true, diameters, material and element type describe the casing (prFut) of the
        /// Communic instead of the pipe itself.
        /// </summary>
        public bool _asFut = false;
        /// <summary>
        /// Passed through unchanged; the Description strings of the properties that expose these
        /// two fields give kilometres as the unit.
        /// </summary>
        double _lenVDV;
        double _lenAll;

        /// <summary>
        /// A Communic yields its MyTrassa. Any other object is cast to Trassa, so the result is
        /// null when _obj is neither type.
        /// </summary>
        public Trassa _Trassa()
        {
            return (_obj is Communic) ? (_obj as Communic).MyTrassa : (_obj as Trassa);
        }

        /// <summary>
        /// Returns "" for anything that is not a Communic, and also for a Communic whose route
        /// matches none of the tests. With "", ApplyFilter shows every property.
        /// </summary>
        public string codeCategory()
        {
            if (_obj is Communic)
            {
                Trassa tr = _Trassa();
                // The tests run in order and the first match wins. A route with TypeComm "Напорная
                // канализация" that is not IsSamotek(true) still reaches "01.2" through the
                // combined check two lines below.
                if (tr.TypeComm == "Водопровод")
                    return "01.1";
                if (tr.IsSamotek(true))
                    return "01.2";
                if (tr.IsSamotek(true) || tr.TypeComm == "Напорная канализация")
                    return "01.2";
                // isSlabotochka is tested before IsElectrical, so a route that satisfies both is
                // classed as "02.2" (communication networks), not "02.1".
                if (tr.isSlabotochka())
                    return "02.2";
                if (tr.IsElectrical())
                    return "02.1";
                if (tr.isSlabotochka())
                    return "02.2";
                // A heat-network route ("Теплосеть") gives "03" and a gas route gives "04". These
                // codes appear inside CAT_TS, CAT_GZ and the 03./04. check names.
                if (tr.TypeComm == "Теплосеть")
                    return "03";
                if (tr.IsGAZ)
                    return "04";
            }
            return "";
        }

        /// <summary>
        /// Call this after construction, and again after the network type of the route changes, so
        /// the visible property set matches the object.
        /// </summary>
        public void FilterByNetWorkType()
        {
            string code = codeCategory();
            ApplyFilter(code);
        }

        /// <summary>
        /// Flips the private "browsable" field of each property's BrowsableAttribute in place, so a
        /// grid hides or shows properties without a custom type descriptor. A property stays
        /// visible if the filter is null or empty, if its uppercased category contains the filter,
        /// or if the category's second character is a backslash. Example: with filter "03", the
        /// category " 03.Тепловые сети " + MGE_CHECK_THNR is kept, while CAT_VD + MGE_CHECK_WS_PC
        /// is hidden. An empty filter sets the flag to true on every property it touches, including
        /// those declared Browsable(false).
        /// </summary>
        public void ApplyFilter(string filter)
        {
            PropertyDescriptorCollection props = TypeDescriptor.GetProperties(this);
            foreach (PropertyDescriptor prop in props)
            {
                // The private field is looked up by name through reflection. If the runtime's
                // BrowsableAttribute has no field with that name, fi is null and the loop changes
                // nothing.
                FieldInfo fi = typeof(BrowsableAttribute).GetField("browsable", BindingFlags.Instance | BindingFlags.NonPublic);
                Attribute ba = prop.Attributes[typeof(BrowsableAttribute)];
                // The shared BrowsableAttribute.Default instance is skipped. Writing to it would
                // change the visibility of every property in the process that relies on the
                // default.
                if (fi != null && !ReferenceEquals(ba, BrowsableAttribute.Default))
                    fi.SetValue(ba,
                        string.IsNullOrEmpty(filter) || prop.Category.ToUpper().Contains(filter) || prop.Category.ToUpper()[1] == '\\');
            }
            // Drops the cached descriptors for this instance so that the next TypeDescriptor
            // query, such as a grid refresh, reads the changed attribute values.
            TypeDescriptor.Refresh(this);
        }
        

        //----------------------------------------------
        //Отметки Верх Низ
        //----------------------------------------------

        public double UpPiket()
        {
            // Top of the element: the mean of the two axis end heights plus half the outer
            // diameter. The diameter is in millimetres, so dividing by 2000 halves it and converts
            // it to metres. Example: ends at 120.40 and 120.00 give a middle of 120.20; with a 400
            // mm outer diameter, 0.2 is added and the result is 120.40. Non-Communic objects give
            // 0.
            if (_obj is Communic)
            {
                double dn = (_obj as Communic).AXE.H1.H;
                double db = (_obj as Communic).AXE.GetBase().H1.H;
                double middl = (dn + db) / 2;
                double diamInMetr = getAnyOuterDiam() / 2000;

                return middl + diamInMetr;
            }
            return 0;
        }
        public double DwPiket()
        {
            // Mirror of UpPiket: the same middle height minus half the outer diameter. With the
            // numbers from UpPiket it gives 120.00. Because it uses getAnyOuterDiam, the casing
            // diameter is used when _asFut is set.
            if (_obj is Communic)
            {
                double dn = (_obj as Communic).AXE.H1.H;
                double db = (_obj as Communic).AXE.GetBase().H1.H;
                double middl = (dn + db) / 2;
                double diamInMetr = getAnyOuterDiam() / 2000;

                return middl - diamInMetr;
            }
            return 0;
        }
        //----------------------------------------------
        //диаметры
        //----------------------------------------------
        public double getAnyOuterDiam()
        {
            // Result is in millimetres. Non-Communic objects give 0.
            if (_obj is Communic)
            {
                if (!_asFut)
                {
                    Communic comm = _obj as Communic;
                    // For a route that is a cable block channel (isBlockKabKanaliz), the block
                    // height TEL_H_BLOCK stands in for the diameter. Otherwise the project
                    // diameter from GetProjectDia(false) is used.
                    if (comm.MyTrassa != null)
                        if (comm.MyTrassa.isBlockKabKanaliz())
                            return comm.TEL_H_BLOCK;
                    return (_obj as Communic).GetProjectDia(false);
                }
                else
                    if ((_obj as Communic).prFut != null)
                    return (_obj as Communic).prFut.GetDF();
            }
            return 0;
        }
        public double getAnyInnerDiam()
        {
            // In pipe mode, the stored innerDia is returned. In casing mode, the inner diameter is
            // the outer diameter minus two wall thicknesses: GetDF 530 with FutStenka 8 gives 530
            // − 16 = 514. Casing mode without prFut, and non-Communic objects, give 0.
            if(_obj is Communic)
            {
                if (!_asFut)
                    return (_obj as Communic).innerDia;
                
                else
                    if ((_obj as Communic).prFut != null)
                    return (_obj as Communic).prFut.GetDF()- (_obj as Communic).prFut.FutStenka()*2;
            }
            return 0;
        }

        public string getTypeElemStd()
        {
            // Returns "Участок сети" (network section) for a pipe and "Футляр" (casing) in casing
            // mode. NOT_SUPP is returned when there is no casing object or the wrapped object is
            // not a Communic.
            if (_obj is Communic)
            {
                if (!_asFut)
                    return "Участок сети";
                
                else
                    if ((_obj as Communic).prFut != null)
                    return "Футляр";
            }
            return NOT_SUPP;
        }

        public string getMaterStd()
        {
            // Follows the same pipe-or-casing choice as getTypeElemStd: the pipe's Mater, or the
            // casing's futMater. Every material property except Material_IZO reads through here.
            if (_obj is Communic)
            {
                if (!_asFut)
                    return (_obj as Communic).Mater;
                
                else
                    if ((_obj as Communic).prFut != null)
                    return (_obj as Communic).prFut.futMater;
            }
            return NOT_SUPP;
        }

        //--------------------------------VOD
        [Browsable(true)]
        [DisplayName("01.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа арматуры")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_EH)]
        public string MGE_ElementType => getTypeElemStd();

        /// <summary>
        /// Settable element-type slots like this one hold only what a caller assigns. The computed
        /// ones read getTypeElemStd. Each copy sits under a different network category, so the
        /// filter shows the copy that matches the route.
        /// </summary>
        [Browsable(true)]
        [DisplayName("02.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа арматуры")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public string MGE_ElementType_Fitting { get; set; }

        [Browsable(true)]
        [DisplayName("03.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа элемента")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_ES)]
        public string MGE_ElementType_TS_Elements => getTypeElemStd();

        [Browsable(true)]
        [DisplayName("04.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа оборудования")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_EQ)]
        public string MGE_ElementType_TS_EQ { get; set; }

        [Browsable(true)]
        [DisplayName("05.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа опоры")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_ST)]
        public string MGE_ElementType_TS_Opora { get; set; }

        [Browsable(true)]
        [DisplayName("06.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа арматуры")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_FT)]
        public string MGE_ElementType_TS_Arm { get; set; }


        /// <summary>
        /// Its category begins with CAT_TS, so ApplyFilter keeps it for heat-network routes ("03"),
        /// whatever the member name suggests.
        /// </summary>
        [Browsable(true)]
        [DisplayName("07.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа элемента")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_ELCM)]
        public string MGE_ElementType_SS_Elements => getTypeElemStd();

        [Browsable(true)]
        [DisplayName("08.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа элемента")]
        [CategoryAttribute(CAT_ES + MGE_CHECK_ELCM)]
        public string MGE_ElementType_ES_Elements => getTypeElemStd();

        /// <summary>
        /// The category is MGE_CHECK_GAZ_NW on its own. Its "04." prefix is what keeps it visible
        /// for gas routes.
        /// </summary>
        [Browsable(true)]
        [DisplayName("09.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, Указывает наименование типа элемента")]
        [CategoryAttribute(MGE_CHECK_GAZ_NW)]
        public string MGE_ElementType_Gaz_Elements => getTypeElemStd();

        [Browsable(true)]
        [DisplayName("10.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа арматуры")]
        [CategoryAttribute(MGE_CHECK_GAZ_NW)]
        public string MGE_ElementType_Gaz_Arm { get; set; }

        [Browsable(true)]
        [DisplayName("11.Тип элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementType, указывает наименование типа оборудования")]
        [CategoryAttribute(MGE_CHECK_GAZ_NW)]
        public string MGE_ElementType_Gaz_EQ { get; set; }

        /// <summary>
        /// Both heights come from the axis end heights and the outer diameter, so they follow
        /// casing mode. For a non-Communic they are 0, not BAD_VAL.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Нижняя отметка элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementHeightBottom{м}")]
        [CategoryAttribute(MGE_CHECK_ELCM)]
        public double MGE_ElementHeightBottom { get => DwPiket(); }

        [Browsable(true)]
        [DisplayName("Верхняя отметка элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementHeightTop{м}")]
        [CategoryAttribute(MGE_CHECK_ELCM)]
        public double MGE_ElementHeightTop { get => UpPiket(); }

        /// <summary>
        /// Settable slot with no computation. The category matches the gas filter "04".
        /// </summary>
        [Browsable(true)]
        [DisplayName("Тип пункта")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_UnitType, Текстовое наименование типа для пункта редуцирования газа")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_GAZ_NW)]
        public string MGE_UnitType { get; set; }



        //----------------------------------------------
        //тип коммуникации
        //----------------------------------------------
        #region prop 01 thermo//Add From Documentation 01
        //01.Тип коммуникации - MGE_NetworkType  - Указывает тип сети
        [Browsable(true)]
        [DisplayName("01.Тип коммуникации")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_NetworkType. Указывает тип сети")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_NetworkType => _Trassa().TypeComm;
        #endregion       
        #region prop 02 thermo//Add From Documentation 02
        /// <summary>
        /// The default is "Подземная" (underground), and a route with IsGNB set returns it before
        /// any height test. Example: ZAL_L −0.5 and ZAL_R −0.3 give "Наземная". ZAL_L −0.1 with any
        /// ZAL_R gives "Надземная". Both values at 0 or above leave it underground.
        /// </summary>
        [Browsable(true)]
        [DisplayName("02.Тип расположения участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_LocationType. Указывается наземная, надземная или подземная прокладка трассы")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_LocationType
        {
            get
            {
                string RET = "Подземная";
                if (_Trassa().IsGNB)
                    return RET;
                if(_obj is Communic)
                {
                    Communic comm = _obj as Communic;
                    // Reaching "Надземная" only needs one end to be above −0.2, even if the other
                    // end is far below. For example, −0.5 and 1.0 also give "Надземная".
                    if (comm.ZAL_L() < 0 || comm.ZAL_R() < 0)
                    {
                        RET = "Наземная";
                        if (comm.ZAL_L() > -0.2 || comm.ZAL_R() > -0.2)
                            RET = "Надземная";
                    }
                }
                return RET;
            }
        }
        #endregion       
        #region prop 03 thermo//Add From Documentation 03
        /// <summary>
        /// IsGNB routes are "Закрытая" (closed). A Communic reports its own TrbTypeProkl. Anything
        /// else is "Открытая" (open). _Trassa() must not be null, because IsGNB is read first.
        /// </summary>
        [Browsable(true)]
        [DisplayName("03.Тип прокладки участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_RoutingType. Указывается тип прокладки участка трассы")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_RoutingType
        {
            get
            {
                if (_Trassa().IsGNB)
                    return "Закрытая";
                else if (_obj is Communic) return (_obj as Communic).TrbTypeProkl;
                else return "Открытая";
            }
        }
        #endregion       
        #region prop 04 thermo//Add From Documentation 04
        /// <summary>
        /// Rounded to two decimals: end heights 148.237 and 148.001 average 148.119, which rounds
        /// to 148.12. Non-Communic objects give the BAD_VAL sentinel from settings.
        /// </summary>
        [Browsable(true)]
        [DisplayName("04.Высота над уровнем моря")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_HeightOverSea{м}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_HeightOverSea
        {
            get
            {
                if (_obj is Communic)
                {
                    Communic comm = _obj as Communic;
                    return Math.Round((comm.AXE.H1.H + comm.AXE.GetBase().H1.H) / 2, 2);
                }
                return psm_Vars.psmSettings.BAD_VAL;
            }
        }

        /// <summary>
        /// Each read recomputes the ground profile through psm_calc.CalcZem. The only difference
        /// between the two is the boolean passed. Nothing is cached, so every access repeats the
        /// calculation.
        /// </summary>
        piket[] _redZem { get => _obj is Communic ? psm_calc.CalcZem(_obj as Communic, false) : null; }
        piket[] _blkZem { get => _obj is Communic ? psm_calc.CalcZem(_obj as Communic, true) : null; }
        /// <summary>
        /// blk returns _redZem (CalcZem with false), and red returns _blkZem (CalcZem with true).
        /// The depth and height getters below use red and blk in pairs by index: index 0 for the
        /// first axis end, index 1 for the base end.
        /// </summary>
        [Browsable(false)]
        public piket[] blk { get => _redZem; }
        [Browsable(false)]
        public piket[] red { get => _blkZem; }
        #endregion       
        #region prop 05 thermo//Add From Documentation 05
        /// <summary>
        /// In settings, ForTets equal to "Да" skips the calculation and returns BAD_VAL. Any
        /// exception inside, such as null or too-short ground arrays, is swallowed and also leaves
        /// BAD_VAL.
        /// </summary>
        [Browsable(true)]
        [DisplayName("05.Глубина заложения участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_DistanceUnderground. Указывается при подземной прокладке трассы {м}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_DistanceUnderground
        {
            get
            {
                if (_obj is Communic)
                {
                    double RET = psm_Vars.psmSettings.BAD_VAL;
                    if (psm_Vars.psmSettings.ForTets != "Да")
                    {
                        Communic comm = _obj as Communic;
                        try
                        {
                            // k1 and k2 are the ground levels that psm_calc.ActualZem picks from
                            // the two profiles at each end. The red and blk indexers run CalcZem
                            // again on each of these four reads.
                            double k1 = psm_calc.ActualZem(red[0], blk[0]);
                            double k2 = psm_calc.ActualZem(red[1], blk[1]);
                            // Half the project diameter in metres. This uses the pipe diameter
                            // even in casing mode, unlike UpPiket and DwPiket.
                            double rao = comm.GetProjectDia(false) / 2000.0;
                            // At each end: ground − axis height + radius. Example: ground 150.00,
                            // axis 148.20, 300 mm pipe (rao 0.15) gives 1.95; ground 150.40, axis
                            // 148.00 gives 2.55. The mean, rounded, is 2.25.
                            double n1 = k1 - comm.AXE.H1.H + rao;
                            double n2 = k2 - comm.AXE.GetBase().H1.H + rao;

                            RET = Math.Round((n1 + n2) / 2, 2);
                        }
                        catch { }
                    }
                    return RET;
                }
                return psm_Vars.psmSettings.BAD_VAL;
            }
        }
        #endregion       
        #region prop 06 thermo//Add From Documentation 06        
        /// <summary>
        /// Mirror of the depth calculation without the ForTets check: axis height − radius − ground
        /// at each end. Axis 151.00, radius 0.10 and ground 150.00 give 0.90. Failures leave
        /// BAD_VAL.
        /// </summary>
        [Browsable(true)]
        [DisplayName("06.Высота надземного расположения участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_DistanceOverground. Указывается при надземной прокладке трассы{м}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_DistanceOverground
        {
            get
            {
                if (_obj is Communic)
                {
                    Communic comm = _obj as Communic;
                    double RET = psm_Vars.psmSettings.BAD_VAL;
                    try
                    {
                        double k1 = psm_calc.ActualZem(red[0], blk[0]);
                        double k2 = psm_calc.ActualZem(red[1], blk[1]);
                        double rao = comm.GetProjectDia(false) / 2000.0;
                        double n1 = comm.AXE.H1.H - rao - k1;
                        double n2 = comm.AXE.GetBase().H1.H - rao - k2;
                        RET = Math.Round((n1 + n2) / 2, 2);
                    }
                    catch { }
                    return RET;
                }
                return psm_Vars.psmSettings.BAD_VAL;
            }
        }
        #endregion       
        #region prop 07 thermo//Add From Documentation 07
        /// <summary>
        /// A non-Communic gets "не выбран" (not selected). MGE_RoutingMethod_VD_ forwards to this
        /// property.
        /// </summary>
        [Browsable(true)]
        [DisplayName("06.Способ прокладки участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_RoutingMethod. указывается способ (метод) прокладки участка трассы")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_RoutingMethod => _obj is Communic ? (_obj as Communic).TrbMethodProkl : "не выбран";
        #endregion
        #region prop 09 thermo//Add From Documentation 09
        /// <summary>
        /// A non-Communic gets NOT_SUPP. MGE_LayingType_VD_ forwards to this property.
        /// </summary>
        [Browsable(true)]
        [DisplayName("07.Тип укладки участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_LayingType. указывается тип укладки трассы")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_LayingType => _obj is Communic ? (_obj as Communic).TrbTypeUkl : NOT_SUPP;
        #endregion       
        #region prop 10 thermo//Add From Documentation 10
        /// <summary>
        /// The trench fixing type is chosen from the computed depth MGE_DistanceUnderground, so it
        /// inherits that property's BAD_VAL and ForTets behaviour.
        /// </summary>
        [Browsable(true)]
        [DisplayName("08.Тип крепления траншеи участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_TrenchFixingType. Указывается если MGE_RoutingMet " +
            "hod – «траншея»")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string MGE_TrenchFixingType
        {
            get
            {
                if (_obj is Communic)
                {
                    // Thresholds: below 3 gives "без крепления" (no fixing); strictly between 3
                    // and 3.5 gives board fixing; 3.5 and up gives "забуривание труб с досками". A
                    // depth of exactly 3 matches none of the three tests and falls through to the
                    // "без крепления" return below.
                    double h = MGE_DistanceUnderground;
                    if (h < 3)
                        return "без крепления";
                    if (h > 3 && h < 3.5)
                        return "крепления деревянными досками";
                    if (h >= 3.5)
                        return "забуривание труб с досками";
                }
                return "без крепления";
            }
        }
        #endregion       
        #region  prop 08 thermo//Add From Documentation 08        
        /// <summary>
        /// Pipe or casing material through getMaterStd. Material_KN, Material_VD_ and Material_GZ
        /// below return the same value under their own network categories, so one copy survives
        /// each filter.
        /// </summary>
        [Browsable(true)]
        [DisplayName("09. Материал")]
        [Description("Имя параметра для Мосгорэкспетизы IfcMaterial, материал трубы или футляра")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public string IfcMaterial => getMaterStd();
        #endregion       
        #region prop 12 thermo//Add From Documentation 12        
        [Browsable(true)]
        [DisplayName("Материал трубы")]
        [Description("Имя параметра для Мосгорэкспетизы Material")]
        [CategoryAttribute(CAT_KN + MGE_CHECK_PSCM)]
        public string Material_KN => getMaterStd();
        #endregion  
        #region  prop 12 VOD //Add From Documentation 12        

        [Browsable(true)]
        [DisplayName("Материал трубы")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        [Description("Имя параметра для Мосгорэкспетизы Material")]
        public string Material_VD_ => getMaterStd();
        #endregion  
        #region prop 11 VOD //Add From Documentation 11        
        /// <summary>
        /// The _VD_ members forward to the shared properties. They exist so that the values also
        /// appear under the water-supply category " 01.1." when the filter hides the shared group.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Метод  прокладки")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_RoutingMethod")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public string MGE_RoutingMethod_VD_ => MGE_RoutingMethod;
        #endregion       
        #region prop 01 VOD //Add From Documentation 01        
        [Browsable(true)]
        [DisplayName("Тип укладки участка трассы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_LayingType")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public string MGE_LayingType_VD_ => MGE_LayingType;
        #endregion       
        #region prop 05 VOD //Add From Documentation 05        
        [Browsable(true)]
        [DisplayName("Функциональное назначение участка сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PipeFunction")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public string MGE_PipeFunction_VD_ => MGE_PipeFunction;
        #endregion       
        #region prop 02 VOD //Add From Documentation 02        
        /// <summary>
        /// Forwards the wall thickness, which is in millimetres according to its Description.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Толщиина стенки трубы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PipeThikness{мм}")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public double MGE_PipeThikness_VD_ => MGE_PipeThikness;
        #endregion  
        #region prop 03 VOD //Add From Documentation 03        

        [Browsable(true)]
        [DisplayName("Химзащита участка сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ChemicalCorrosionProtection")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public bool MGE_ChemicalCorrosionProtection_VD_ => MGE_ChemicalCorrosionProtection;
        #endregion  
        #region prop 04 VOD //Add From Documentation 04        

        [Browsable(true)]
        [DisplayName("Электрокоррозийная защита участка сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElectricalCorrosionProtection")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_PC)]
        public bool MGE_ElectricalCorrosionProtection_VD_ => MGE_ElectricalCorrosionProtection;
        #endregion  
        #region  prop 13 thermo//Add From Documentation 13       
        /// <summary>
        /// Returns the Communic's own Mater only for a heat-network route ("Теплосеть"). Everything
        /// else gets "не установлен" (not set). MyTrassa must be non-null for a Communic.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Материал")]
        [Description("Имя параметра для Мосгорэкспетизы Material")]
        [CategoryAttribute(MGE_CHECK_IZCM)]
        public string Material_IZO
        {
            get
            {
                if (_obj is Communic)
                {
                    Trassa tr = (_obj as Communic).MyTrassa;
                    if (tr.TypeComm == "Теплосеть")
                    {
                        return (_obj as Communic).Mater;
                    }
                }
                return "не установлен";
            }
        }
        #endregion  
        #region  prop 03 01 //Add From Documentation 03 01        
        [Browsable(true)]
        [DisplayName("Материал трубы")]
        [Description("Имя параметра для Мосгорэкспетизы Material")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_GAZ_NW)]
        public string Material_GZ => getMaterStd();
        #endregion  
        #region  prop 00 Shared //Add From Documentation 00        
        /// <summary>
        /// Fixed texts in the building-common group. That category starts with a space and a
        /// backslash, so these stay visible for every network type.
        /// </summary>
        [Browsable(true)]
        [DisplayName("01.Наименование")]
        [Description("Имя параметра для Мосгорэкспетизы Name, наименование объекта")]
        [CategoryAttribute(MGE_P_SET_BCMN)]
        public string Name => "Труба на участке cети";
        #endregion  
        #region prop 01 BldCmn //Add From Documentation 01        
        [Browsable(true)]
        [DisplayName("02.Описание")]
        [Description("Имя параметра для Мосгорэкспетизы Description, описание объекта")]
        [CategoryAttribute(MGE_P_SET_BCMN)]
        public string Description => "Нет данных";
        #endregion       
        #region VOD 01 thermo//Add From Documentation 01
        /// <summary>
        /// Only storm-sewer routes ("Дождевая канализация") that are not isVodovypusk_TS get the
        /// fixed value 238.57. Every other case, including a null route, gets 0.0001.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Производительность – расход воды, суточная")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_WaterFlowDaily. По СП 31.13330.2012 и СП 32.13330.2018{куб.м}{кило}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_WaterFlowDaily
        {
            get
            {
                Trassa tss = _Trassa();
                if (tss != null)
                    if (tss.TypeComm == "Дождевая канализация" && !tss.isVodovypusk_TS())
                        return 238.57;
                return 0.0001;
            }
        }
        #endregion
        #region VOD 02 thermo//Add From Documentation 02
        /// <summary>
        /// Same condition as MGE_WaterFlowDaily, with the fixed value 17.406 for storm-sewer routes
        /// and 0.0001 otherwise.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Производительность – расход воды, годовая")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_WaterFlowAnnual. По СП 31.13330.2012 и СП 32.13330.2018{куб.м}{мега}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_WaterFlowAnnual
        {
            get
            {
                Trassa tss = _Trassa();
                if (tss != null)
                    if (tss.TypeComm == "Дождевая канализация" && !tss.isVodovypusk_TS())
                        return 17.406;
                return 0.0001;
            }
        }
        #endregion
        #region VOD 03 thermo//Add From Documentation 03
        /// <summary>
        /// Both lengths come straight from the constructor arguments, Len1 and Len2.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Протяженность трассы водоводов, км.")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_WaterConduitLength{км}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_WaterConduitLength => _lenVDV;
        #endregion       
        #region VOD 04 thermo//Add From Documentation 04
        [Browsable(true)]
        [DisplayName("Общая длина трубопроводов, км.")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_WaterPipelineCommonLength{км}")]
        [CategoryAttribute(MGE_CHECK_THNR)]
        public double MGE_WaterPipelineCommonLength => _lenAll;
        #endregion
        #region ELE 01 thermo//Add From Documentation 01
        /// <summary>
        /// Settable electrical slots. The CAT_EL prefix contains "02." but neither "02.1" nor
        /// "02.2", and MGE_CHECK_THNR adds no code. So ApplyFilter shows these CAT_EL +
        /// MGE_CHECK_THNR entries only when the filter is empty.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Пропускная способность электрической сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CircuitCapability")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_CircuitCapability { get; set; }
        #endregion       
        #region ELE 02 thermo//Add From Documentation 02
        [Browsable(true)]
        [DisplayName("Класс напряжения электрической сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_VoltageClass,Указывает класс напряжения")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public string MGE_VoltageClass { get; set; }
        #endregion       
        #region ELE 03 1thermo//Add From Documentation 03 1
        [Browsable(true)]
        [DisplayName("Требуемая нагрузочная способность электрической сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CircuitLoadCapabilityRequired")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public string MGE_CircuitLoadCapabilityRequired { get; set; }
        #endregion       
        #region ELE 03 2thermo//Add From Documentation 03 2
        [Browsable(true)]
        [DisplayName("Протяженность электрической сети")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CircuitLength")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_CircuitLength { get; set; }
        #endregion       
        #region ELE 04thermo//Add From Documentation 04
        [Browsable(true)]
        [DisplayName("Особые требования к конструкции кабеля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CableSpecialRequirements")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public string MGE_CableSpecialRequirements { get; set; }
        #endregion       
        #region ELE 05 thermo//Add From Documentation 05
        [Browsable(true)]
        [DisplayName("Герметизация изоляции кабеля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CableIsolationEncapsulation")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public string MGE_CableSpeciaMGE_CableIsolationEncapsulationlRequirements { get; set; }
        #endregion       
        #region ELE 06thermo//Add From Documentation 06
        [Browsable(true)]
        [DisplayName("Число параллельных цепей КЛ")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ParallelCircuitsPcs")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_ParallelCircuitsPcs { get; set; }
        #endregion       
        #region ELE 07 thermo//Add From Documentation 07
        [Browsable(true)]
        [DisplayName("Количество жил кабеля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CabelCoresPcs")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_CabelCoresPcs { get; set; }
        #endregion       
        #region ELE 08 thermo//Add From Documentation 08
        [Browsable(true)]
        [DisplayName("Сечение жил кабеля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CableCoreCrossSection")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_CableCoreCrossSection { get; set; }
        #endregion       
        #region ELE 09 thermo//Add From Documentation 09
        [Browsable(true)]
        [DisplayName("Мощность электромагнитного поля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElectromagneticFieldPower")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_ElectromagneticFieldPower { get; set; }
        #endregion       
        #region ELE 10 thermo//Add From Documentation 10
        [Browsable(true)]
        [DisplayName("Сила электромагнитных помех")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElectromagneticDisturbance")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_THNR)]
        public int MGE_ElectromagneticDisturbance { get; set; }
        #endregion       
        #region THER 01 thermo//Add From Documentation 01
        /// <summary>
        /// Settable heat-network slots. Their CAT_TS prefix contains "03", so they show for heat
        /// routes and when the filter is empty.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Диспетчерское наименование")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_NameByOperator,Для проектируемых сетей не используется")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public string MGE_NameByOperator { get; set; }
        #endregion       
        #region THER 02 thermo//Add From Documentation 02
        [Browsable(true)]
        [DisplayName("Теплоснабжаемый населенный пункт")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_HeatSuppliedSettlement")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public string MGE_HeatSuppliedSettlement { get; set; }
        #endregion       
        #region THER 03 thermo//Add From Documentation 03
        [Browsable(true)]
        [DisplayName("Источники теплоснабжения")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_HeatSupplySources")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public string MGE_HeatSupplySources { get; set; }
        #endregion       
        #region THER 04 thermo//Add From Documentation 04
        [Browsable(true)]
        [DisplayName("Протяженность")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_NetworkLength{км}")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_NetworkLength { get; set; }
        #endregion       
        #region THER 05 thermo//Add From Documentation 05
        [Browsable(true)]
        [DisplayName("Присоединенная тепловая нагрузка")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ConnectedHeatLoad")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_ConnectedHeatLoad { get; set; }
        #endregion       
        #region THER 06 thermo//Add From Documentation 06
        [Browsable(true)]
        [DisplayName("Теплоноситель")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_HeatCarrier")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public string MGE_HeatCarrier { get; set; }
        #endregion       
        #region THER 07 thermo//Add From Documentation 07
        [Browsable(true)]
        [DisplayName("Давление (расчетное)")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PressureDesign")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_PressureDesign { get; set; }
        #endregion       
        #region THER 08 thermo//Add From Documentation 08
        [Browsable(true)]
        [DisplayName("Температура (расчетная)")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_TemperatureDesign")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_TemperatureDesign { get; set; }
        #endregion       
        #region THER 09 thermo//Add From Documentation 09
        [Browsable(true)]
        [DisplayName("Удельный расход электроэнергии на транспорт тепловой энергии")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_SpecificElectricityConsumption")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_SpecificElectricityConsumption { get; set; }
        #endregion       
        #region THER 10 thermo//Add From Documentation 10
        [Browsable(true)]
        [DisplayName("Удельный среднечасовой расход сетевой воды на единицу расчетной присоединенной")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_SpecificAverageHourlyWaterConsumptionConnectedHeatLoad")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_SpecificAverageHourlyWaterConsumptionConnectedHeatLoad { get; set; }
        #endregion       
        #region THER 11 thermo//Add From Documentation 11
        [Browsable(true)]
        [DisplayName("Разность температур сетевой воды в подающем и обратном трубопроводах или температура сетевой воды в обратном трубопроводе")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_TemperatureDifference")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_THNR)]
        public int MGE_TemperatureDifference { get; set; }
        #endregion       
        #region GAZ 01 2 2 thermo//Add From Documentation 01 2 2
        /// <summary>
        /// Settable gas slots. The CAT_GZ prefix contains "04", matching the gas filter.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Производительность")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasFlowHourly")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_THNR)]
        public int MGE_GasFlowHourly { get; set; }
        #endregion       
        #region GAZ 01 2 3 thermo//Add From Documentation 01 2 3
        [Browsable(true)]
        [DisplayName("Протяженность газопровода, по диаметрам и давлению")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasPipelineLength")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_THNR)]
        public int MGE_GasPipelineLength { get; set; }
        #endregion       
        #region GAZ 01 2 4 thermo//Add From Documentation 01 2 4
        [Browsable(true)]
        [DisplayName("Общая длина трубопроводов")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasPipelineCommonLength")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_THNR)]
        public int MGE_GasPipelineCommonLength { get; set; }
        #endregion       
        #region GAZ 01 2 5 thermo//Add From Documentation 01 2 5
        /// <summary>
        /// Settable slot. The gas category keeps it visible only for gas routes or with an empty
        /// filter.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Давление")]
        [Description("Имя параметра для Мосгорэкспетизы Pset_PipeSegmentTypeCommon->WorkingPressure, указывается рабочее давление в трубе")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_THNR)]
        public int WorkingPressure { get; set; }
        #endregion       
        #region prop 00 VOD //Add From Documentation 00        
        /// <summary>
        /// The Communic's NominalDiam works out the nominal diameter and is passed _asFut, so it
        /// covers pipe and casing mode. Non-Communic objects give 0.
        /// </summary>
        [Browsable(true)]
        [DisplayName("01.Номинальный диаметр")]
        [Description("Имя параметра для Мосгорэкспетизы NominalDiameter, диаметр условно, мм{мм}")]
        [CategoryAttribute(MGE_P_SET_PSTC)]
        public double NominalDiameter
        {
            get
            {
                if (_obj is Communic)
                {
                    return (_obj as Communic).NominalDiam(_asFut);
                }
                return 0;
            }
        }

        #endregion       
        #region prop 01 VOD //Add From Documentation 01        
        /// <summary>
        /// In millimetres. Follows getAnyInnerDiam, so casing mode uses the casing outer diameter
        /// minus two walls.
        /// </summary>
        [Browsable(true)]
        [DisplayName("02.Внутренний диаметр")]
        [Description("Имя параметра для Мосгорэкспетизы InnerDiameter, внутренний диаметр, мм{мм}")]
        [CategoryAttribute(MGE_P_SET_PSTC)]
        public double InnerDiameter
        {
            get => getAnyInnerDiam();
        }
        #endregion        
        #region prop 02 VOD //Add From Documentation 02        
        /// <summary>
        /// In millimetres. Follows getAnyOuterDiam, including the cable-block height substitution.
        /// </summary>
        [Browsable(true)]
        [DisplayName("03.Наружный диаметр")]
        [Description("Имя параметра для Мосгорэкспетизы OuterDiameter, наружный диаметр, мм{мм}")]
        [CategoryAttribute(MGE_P_SET_PSTC)]
        public double OuterDiameter
        {
            get => getAnyOuterDiam();
        }
        #endregion        
        /// <summary>
        /// Backing value for PressureRange. It starts as the text "0" until a caller sets it.
        /// </summary>
        string _pr = "0";
        #region prop 03 VOD //Add From Documentation 03        
        [Browsable(true)]
        [DisplayName("04.Диапазон давлений")]
        [Description("Имя параметра для Мосгорэкспетизы PressureRange")]
        [CategoryAttribute(MGE_P_SET_PSTC)]
        public string PressureRange
        {
            get => _pr;
            set => _pr = value;
        }
        #endregion        
        #region prop 08 VOD //Add From Documentation 08        
        /// <summary>
        /// The element code comes entirely from Utils.GetCode_MMSK applied to the wrapped object.
        /// </summary>
        [Browsable(true)]
        [DisplayName("01.Код элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementCode, класс объекта инженерных систем по классификатору МССК «Системы»")]
        [CategoryAttribute(MGE_CHECK_ELCM)]
        public string MGE_ElementCode
        {
            get
            {
                return Utils.GetCode_MMSK(_obj);
            }
        }
        #endregion  
        #region prop 09 VOD //Add From Documentation 09        
        /// <summary>
        /// Settable. Defaults to 0 until assigned.
        /// </summary>
        [Browsable(true)]
        [DisplayName("02.Номер элемента")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElementNumber, номер элемента")]
        [CategoryAttribute(MGE_CHECK_ELCM)]
        public int MGE_ElementNumber { get; set; }
        #endregion        
        #region prop 02 VOD //Add From Documentation 02        
        /// <summary>
        /// A Communic reports its PipeFunction. Other objects get NOT_SUPP. MGE_PipeFunction_VD_
        /// forwards here.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Функциональное назначение трубы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PipeFunction. Указывается назначение системы")]
        [CategoryAttribute(MGE_CHECK_PSCM)]
        public string MGE_PipeFunction
        {
            get
            {
                if (_obj is Communic)
                {
                    return (_obj as Communic).PipeFunction;
                }
                else
                {
                    return NOT_SUPP;
                }
            }
        }
        #endregion       
        #region prop 03 VOD //Add From Documentation 03        
        /// <summary>
        /// The Communic's sw is used only when it is positive. Zero, a negative value or a
        /// non-Communic gives 0.001. The same sw is read in casing mode too.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Толщина стенки трубы")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PipeThikness. Указывается толщина стенки трубы в мм{мм}")]
        [CategoryAttribute(MGE_CHECK_PSCM)]
        public double MGE_PipeThikness
        {
            get
            {
                double ret = 0.001;
                if (_obj is Communic)
                {
                    if ((_obj as Communic).sw > 0)
                        ret = (_obj as Communic).sw;
                }
                return ret;
            }
        }
        #endregion       
        #region prop 04 VOD //Add From Documentation 04        
        /// <summary>
        /// Both corrosion flags are constant false, and their _VD_ copies forward these values.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Защита от химической коррозии")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ChemicalCorrosionProtection")]
        [CategoryAttribute(MGE_CHECK_PSCM)]
        public bool MGE_ChemicalCorrosionProtection
        {
            get
            {
                return false;
            }
        }
        #endregion        
        #region prop 05 VOD //Add From Documentation 05        
        [Browsable(true)]
        [DisplayName("Защита от электрической коррозии")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ElectricalCorrosionProtection")]
        [CategoryAttribute(MGE_CHECK_PSCM)]
        public bool MGE_ElectricalCorrosionProtection
        {
            get
            {
                return false;
            }
        }
        #endregion        
        #region prop 00 IZO //Add From Documentation 00        
        /// <summary>
        /// The insulation properties below return the constant 0.0001 whatever the wrapped object
        /// is.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Толщина теплоизолирующего слоя")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_InsulationLayerThickness. Указывается толщина тепло" +
            "изолирующего слоя{мм}")]
        [CategoryAttribute(MGE_CHECK_IZCM)]
        public double MGE_InsulationLayerThickness
        {
            get => 0.0001;
        }
        #endregion       
        #region prop 01 IZO //Add From Documentation 01        
        [Browsable(true)]
        [DisplayName("Толщина защитного слоя")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ProtectiveLayerThickness. Указывается толщина защитн" +
            "ого слоя{мм}")]
        [CategoryAttribute(MGE_CHECK_IZCM)]
        public double MGE_ProtectiveLayerThickness
        {
            get => 0.0001;
        }
        #endregion
        #region prop 02 IZO //Add From Documentation 02        
        [Browsable(true)]
        [DisplayName("Приведенный коэффициент теплопроводности изоляции")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ReducedTermalConductivity{none}")]
        [CategoryAttribute(MGE_CHECK_IZCM)]
        public double MGE_ReducedTermalConductivity
        {
            get => 0.0001;
        }
        #endregion
        #region prop 00 VOD //Add From Documentation 00        
        /// <summary>
        /// The category is MGE_CHECK_WS_NF alone. Its "01.1." prefix is what keeps it visible for
        /// water-supply routes.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Автоматизированый")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_Automated")]
        [CategoryAttribute(MGE_CHECK_WS_NF)]
        public bool MGE_Automated{ get; set; }
        #endregion       
        #region prop 01 VOD //Add From Documentation 01        
        [Browsable(true)]
        [DisplayName("Телеметричексий")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_Telemetric")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public bool MGE_Telemetric { get; set; }
        #endregion      
        #region prop 02 VOD //Add From Documentation 02        
        [Browsable(true)]
        [DisplayName("Максимальное давление")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_PressureMax")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public double MGE_PressureMax { get; set; }
        #endregion       
        #region prop 03 VOD //Add From Documentation 03        
        [Browsable(true)]
        [DisplayName("Габаритные размеры")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_OverallDimensions. В случае, если размеры отличаютс" +
            "я от BoundingBox")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public string MGE_OverallDimensions { get; set; }
        #endregion     
        #region prop 04 VOD //Add From Documentation 04        
        [Browsable(true)]
        [DisplayName("Стандарт")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ItemStandard,Указывается ГОСТ, ТУ или иное на изделие")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public string MGE_ItemStandard { get; set; }
        #endregion      
        #region prop 05 VOD //Add From Documentation 05        
        [Browsable(true)]
        [DisplayName("Производитель")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_Producer,Указывается, если это требуется в ТЗ")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public string MGE_Producer { get; set; }
        #endregion      
        #region prop 06 VOD //Add From Documentation 06        
        [Browsable(true)]
        [DisplayName("Марка")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_ItemMark,Указывается, если это требуется в ТЗ")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_WS_NF)]
        public string MGE_ItemMark { get; set; }
        #endregion       
        #region prop 00 IZO //Add From Documentation 00        
        /// <summary>
        /// CAT_KN prefix: ApplyFilter shows it for sewer routes ("01.2").
        /// MGE_InsulationThicknessTotal_VD_ carries the same constant for water supply.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Толщина теплоизоляции")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_InsulationThicknessTotal, Указывается толщина тепло" +
            "изоляции{мм}")]
        [CategoryAttribute(CAT_KN + MGE_CHECK_IZCM)]
        public double MGE_InsulationThicknessTotal
        {
            get => 0.0001;
        }
        #endregion       
        #region prop 01 VOD //Add From Documentation 01        
        [Browsable(true)]
        [DisplayName("Толщина теплоизоляции")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_InsulationThicknessTotal, Указывается толщина тепло" +
            "изоляции{мм}")]
        [CategoryAttribute(CAT_VD + MGE_CHECK_IZCM)]
        public double MGE_InsulationThicknessTotal_VD_ => 0.0001;
        #endregion       
        #region prop 02 thermo//Add From Documentation 02        
        [Browsable(true)]
        [DisplayName("Диапазон температур")]
        [Description("Имя параметра для Мосгорэкспетизы TemperatureRange")]
        [CategoryAttribute(CAT_TS + MGE_P_SET_PSTC)]
        public string TemperatureRange { get; set; }
        #endregion       
        #region prop 06 thermo//Add From Documentation 06        
        /// <summary>
        /// The category ends in MGE_CHECK_HSN_CM, whose "03." prefix matches heat routes with or
        /// without CAT_TS in front.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Давление в трубе")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_Pressure")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_CM)]
        public int MGE_Pressure { get; set; }
        #endregion     
        #region prop03 thermo//Add From Documentation 03
        [Browsable(true)]
        [DisplayName("Размеры лотка, канала, тоннеля")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_CrossSectionSize. Указывается, если выбран соответст" +
            "вующий тип укладки")]
        [CategoryAttribute(MGE_CHECK_HSN_CM)]
        public string MGE_CrossSectionSize{ get; set; }
        #endregion       
        #region prop02 thermo//Add From Documentation 02        
        /// <summary>
        /// Constant 0, unlike MGE_DistanceOverground, which computes a height.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Высота над поверхностью земли")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_HeightOverGround{м}")]
        [CategoryAttribute(MGE_CHECK_HSN_CM)]
        public double MGE_HeightOverGround { get => 0; }
        #endregion       
        #region prop 01 thermo//Add From Documentation 01
        [Browsable(true)]
        [DisplayName("Конструктивные особенности")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_DesignFeatures")]
        [CategoryAttribute(MGE_CHECK_HSN_ES)]
        public string MGE_DesignFeatures { get; set; }
        #endregion       
        #region prop 00 thermo//Add From Documentation 00
        /// <summary>
        /// Settable equipment slots under CAT_TS + MGE_CHECK_HSN_EQ, so both the prefix and the
        /// check name carry "03".
        /// </summary>
        [Browsable(true)]
        [DisplayName("Производительность")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_Performance")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_EQ)]
        public double MGE_Performance
        {
            get; set;
        }
        #endregion
        #region prop 01 thermo//Add From Documentation 01
        [Browsable(true)]
        [DisplayName("Срок службы, мес.")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_OperatingTime, Указывается минимальный срок службы" +
            " до ремонта или замены в мес.")]
        [CategoryAttribute(CAT_TS + MGE_CHECK_HSN_EQ)]
        public int MGE_OperatingTime { get; set; }
        #endregion
        #region prop 00 GAZ//Add From Documentation 00
        /// <summary>
        /// Free-text slot. The Description lists the expected pressure classes, but no check is
        /// made here.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Тип газопровода по давлению")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasNetworkTypeByPressure,Указывается одно из:газопроводы высокого давления I,II категориигазопроводы среднего давления,газ" +
            "опроводы низкого давления ")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_GAZ_NW)]
        public string MGE_GasNetworkTypeByPressure { get; set; }
        #endregion
        #region prop 01 GAZ//Add From Documentation 01
        [Browsable(true)]
        [DisplayName("Тип газопровода по расположению")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasNetworkTypeByLocation, Указывается по одному из " +
            "пары: наружные, внутренние +а также: подземные,надземные")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_GAZ_NW)]
        public string MGE_GasNetworkTypeByLocation { get; set; }
        #endregion
        #region prop 02 GAZ//Add From Documentation 02
        [Browsable(true)]
        [DisplayName("Тип газопровода по назначению")]
        [Description("Имя параметра для Мосгорэкспетизы MGE_GasNetworkTypeByFunction")]
        [CategoryAttribute(CAT_GZ + MGE_CHECK_GAZ_NW)]
        public string MGE_GasNetworkTypeByFunction { get; set; }
        #endregion
        //----------------------------ELE
        #region prop 00 ELE//Add From Documentation 00
        [Browsable(true)]
        [DisplayName("Тип тока сети")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_CircuitACDCType, Выбирается одно из значений: пос" +
            "тоянного,переменного тока")]
        [CategoryAttribute(CAT_ES + MGE_CHECK_ELE_EC)]
        public string MGE_CircuitACDCType { get; set; }
        #endregion
        #region prop 01 ELE//Add From Documentation 01
        /// <summary>
        /// CAT_ES contains "02.1", so these electric-circuit slots show for electrical routes.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Напряжение сети")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_CircuitVoltage")]
        [CategoryAttribute(CAT_ES + MGE_CHECK_ELE_EC)]
        public int MGE_CircuitVoltage { get; set; }
        #endregion
        #region prop 20 ELE//Add From Documentation 20
        /// <summary>
        /// MGE_CHECK_EAT_EC begins with "02.1.", so the earthing slots show for electrical routes.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Устройство заземления")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_EarthingItem, Указывается ИСТИНА в случае устройств" +
            "а заземления")]
        [CategoryAttribute(CAT_ES + MGE_CHECK_EAT_EC)]
        public bool MGE_EarthingItem { get; set; }
        #endregion
        #region prop 21 ELE//Add From Documentation 21
        [Browsable(true)]
        [DisplayName("Сопротивление устройства заземления")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_EarthingItemResistance")]
        [CategoryAttribute(CAT_ES + MGE_CHECK_EAT_EC)]
        public int MGE_EarthingItemResistance { get; set; }
        #endregion
        #region prop 56 ELE//Add From Documentation 56
        /// <summary>
        /// Although the prefix is CAT_EL, the appended MGE_CHECK_EAT_EC contains "02.1". The filter
        /// therefore shows these pole slots for electrical routes, unlike the CAT_EL +
        /// MGE_CHECK_THNR group.
        /// </summary>
        [Browsable(true)]
        [DisplayName("Тип опоры")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_PowerTransmissionLinePoleType, Текстовое наименов" +
            "ание типа")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_EAT_EC)]
        public string MGE_PowerTransmissionLinePoleType_VL { get; set; }
        #endregion
        #region prop 57 ELE//Add From Documentation 57
        [Browsable(true)]
        [DisplayName("Высота опоры")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_PowerTransmissionLinePoleHeight")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_EAT_EC)]
        public double MGE_PowerTransmissionLinePoleHeight_VL { get; set; }
        #endregion
        #region prop 58 ELE//Add From Documentation 58
        [Browsable(true)]
        [DisplayName("Габаритные размеры в плане")]
        [Description("Имя параметра для Мосгорэкспетизы  MGE_PowerTransmissionLinePoleOveral")]
        [CategoryAttribute(CAT_EL + MGE_CHECK_EAT_EC)]
        public string MGE_PowerTransmissionLinePoleOveral_VL { get; set; }
        #endregion
    }
}
