' Supplies the drop-down choices for string properties edited in a property grid. The grid calls
' GetStandardValues with a descriptor context, and the name of the property being edited decides
' which list comes back. Lists come from fixed literals built with sValues or list initialisers,
' from shared loader routines that receive the working list, and from catalogs or members read
' from the edited object or from the global psm_Vars state. LOAD_TYPES_COLS and GetListPurpose
' choose their lists by a network type string, taken from the active route or from the edited
' Trassa. Both Supported and Exclusive return True, so the user can only pick one of the returned
' strings.
Imports System.ComponentModel

Imports obmevel.psm_knl.psm_uni_Sec
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_User

Namespace sys_prFilter
''' <summary>
''' Derives from StringConverter, so the chosen text is stored as a plain string; only the
''' standard-values behaviour is overridden.
''' </summary>
Public Class DynamicPropertyList
    Inherits StringConverter
    ''' <summary>
    ''' These literal surface and base names are offered as choices for the Pokrytie and Osnovanie
    ''' properties. The chosen string itself becomes the property value, so changing a constant
    ''' changes the text that gets written.
    ''' </summary>
    Public Const TYPE_OSN_PES = "Песчанное"
    Public Const TYPE_OSN_MNL = "Монолитное"
    Public Const TYPE_POK_ASF = "Асфальт"
    Public Const TYPE_OSN_GZN = "Газон"
    Public Const TYPE_POK_GRN = "Гаринт"
    Public Const TYPE_POK_BRS = "Брусчатка"


    ' Sets that the list of standard values can be chosen from a list.
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        ' Returning True makes the grid show a drop-down filled from GetStandardValues instead of
        ' a plain text box.
        Return True
    End Function

    ' Don't allow an arbitrary value, only the ones chosen from the list.
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Builds the list of well types for the network type of the active route: the TypeCol of each
    ''' catalog entry, in catalog order. If there is no active route, krt stays empty and the result
    ''' is an empty list. A type that matches no branch also gives an empty list. Example: a storm
    ''' sewer or drainage route reads cat_cols(1), while domestic and pressure sewer both read
    ''' cat_cols(2).
    ''' </summary>
    Private Function LOAD_TYPES_COLS() As List(Of String)
        Dim krt As String = ""
        ' ActiveTrassa may be Nothing; this guard leaves krt empty so that none of the branches
        ' below match.
        If Not psm_Vars.ActiveTrassa Is Nothing Then krt = psm_Vars.ActiveTrassa.TypeComm
        Dim mret As New List(Of String)
        ' Telephone duct and cable duct each read their own catalog object in psm_Vars rather than
        ' an entry of cat_cols.
        If (krt = "Телефонная канализация") Then
            Dim trs As ColodCatalog = psm_Vars.db_Vallevo_catalogTEL
            For i = 0 To trs.Colods.Count - 1
                mret.Add(trs.Colods(i).TypeCol)
            Next
            ' Setting trs to Nothing only drops this local reference; the catalog stays in
            ' psm_Vars.
            trs = Nothing
        ElseIf (krt = "Кабельная канализация") Then
            Dim trs As ColodCatalog = psm_Vars.db_Vallevo_catalogKKN
            For i = 0 To trs.Colods.Count - 1
                mret.Add(trs.Colods(i).TypeCol)
            Next
            trs = Nothing
        ElseIf (krt = "Водопровод") Then
            ' Water main reads index 0 of cat_cols and the later branches read 1 and 2. cat_cols
            ' must therefore hold at least three catalogs whenever those network types occur.
            For i = 0 To psm_Vars.cat_cols(0).Colods.Count - 1
                mret.Add(psm_Vars.cat_cols(0).Colods(i).TypeCol)
            Next
        ElseIf krt = "Дождевая канализация" Or krt = "Дренаж" Then
            For i = 0 To psm_Vars.cat_cols(1).Colods.Count - 1
                mret.Add(psm_Vars.cat_cols(1).Colods(i).TypeCol)
            Next
        ElseIf krt = "Бытовая канализация" Then
            For i = 0 To psm_Vars.cat_cols(2).Colods.Count - 1
                mret.Add(psm_Vars.cat_cols(2).Colods(i).TypeCol)
            Next
        ElseIf krt = "Напорная канализация" Then
            For i = 0 To psm_Vars.cat_cols(2).Colods.Count - 1
                mret.Add(psm_Vars.cat_cols(2).Colods(i).TypeCol)
            Next
        End If
        Return mret
    End Function
    ' Display items as combobox
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Dim s As New List(Of String)
        ' mat holds the pipe material and is used only by the DIA case. It stays empty when the
        ' edited object is none of the recognised types.
        Dim mat As String = ""
        Dim ed() As EditorCommunic
        Dim ed1 As EditorCommunic

        ' The material is resolved before the Select because DIA can be edited on a single object
        ' or on a multi-selection.
        If UCase(context.PropertyDescriptor.Name) = "DIA" Then
            If IsArray(context.Instance) Then
                ' When several objects are selected, the grid passes an array as Instance. The
                ' first element's material is used, so the diameter list follows that object even
                ' if the others differ.
                ed = context.Instance
                mat = ed(0).Mater
            Else
                ' A single object may be either of two editor types; both expose Mater.
                If TypeOf (context.Instance) Is EditorCommunic Then
                    ed1 = context.Instance
                    mat = ed1.Mater
                ElseIf TypeOf (context.Instance) Is SetInitDataCommunic Then
                    Dim ed2 As SetInitDataCommunic
                    ed2 = context.Instance
                    mat = ed2.Mater
                    ed2 = Nothing
                End If
            End If
        End If

        ' The property name is upper-cased once and compared with each case label. Labels written
        ' as mixed-case text with .ToUpper and labels typed directly in capitals are both compared
        ' in upper case. A new literal label must therefore be typed in capitals or it will never
        ' match. The first matching case wins.
        Select Case UCase(context.PropertyDescriptor.Name)
            Case "Type_Otm".ToUpper
                s = New sValues("верх", "ось", "лоток", "низ").List
            Case "Oforml_BLK_MODE".ToUpper
                s = New sValues("Только в характерных точках", "Во всех местах изменения рельефа").List
            Case "Oforml_RND".ToUpper
                s = New sValues("до 0.1 м.", "до 0.5 м.", "до 0.01 м.").List
            Case "Oforml_SecDarwMode".ToUpper
                s = New sValues("под углом 90 гр.", "под реальным углом").List
            Case "TrbTypeProkl".ToUpper
                ' The lists for laying type, slope type and laying method are assigned as
                ' ready-made lists rather than built here.
                s = TC_TP_LIST
            Case "TrbTypeUkl".ToUpper
                s = TC_TU_LIST
            Case "TrbMtdProkl".ToUpper
                s = TC_MP_
            Case "FIXATORPIKET"
                ' From here on, the loaders receive s, and the result is whatever s holds
                ' afterwards. One loader can serve several properties; LOAD_LEFT_RIGHT, for
                ' example, serves both FIXATORPIKET and OUTSHAPKA.
                LOAD_LEFT_RIGHT(s)
            Case "TYPECOMM"
                ' Called with False here and with True for DEFTYPECOMM; that argument is the only
                ' difference between the two properties.
                psm_u_data.[function].LOAD_TYPECOMM(s, False)
            Case "MASX"
                LOAD_MASX(s)
            Case "MASY"
                LOAD_MASY(s)
            Case "INVERTMAKE"
                LOAD_INVERT(s)
            Case "FILTER_NAME_PIKET"
                LOAD_FILTERS(s)
            Case "KABELTYPE"
                LOAD_TYPE_KABEL(s)
            Case "OUTSHAPKA"
                LOAD_LEFT_RIGHT(s)
            Case "SHAPKANAME"
                LOAD_SHAP_NAME(s, False)
            Case "OnLineToBlackZem".ToUpper
                LOAD_YESNO(s)
            Case "eStatus".ToUpper
                s = New sValues("Проектируемый", "Существующий").List
            Case "ShowObj".ToUpper
                LOAD_YESNO(s)
            Case "euTypeCol".ToUpper
                ' Well types depend on the network type of the active route, not on the edited
                ' object.
                s = LOAD_TYPES_COLS()
            Case "eFixedDno".ToUpper
                LOAD_YESNO(s)
            Case "modeLoadTrgActiveTrs".ToUpper
                LOAD_YESNO(s)
            Case "GroupeSecName".ToUpper
                LOAD_GROUPE_NAME(s)

            Case "TOSN"
                LOAD_TYPE_OSN(s)
            Case "LIBSEC"
                LOAD_TYPE_SEC(s)
            Case "GIDROYESNO"
                LOAD_YESNO(s)
            Case "MODESELMTEXT"
                LOAD_YESNO(s)
            Case "CANLOADMAKETRG"
                LOAD_YESNO(s)
            Case "CANLOADMAKETRGP"
                LOAD_YESNO(s)
            Case "SECTYPE"
                ' Section types come from the edited section object itself, so the list can differ
                ' from one section to the next.
                s = (CType(context.Instance, psm_Universal_Sec)).SecTypes.List
            Case "UTCOUNT"
                LOAD_U_TCOUNT(s, CType(context.Instance, psm_Universal_Sec))
            Case "CATALOG"
                ' CATALOG and MATER both call LOAD_MATERIAL, passing True and False respectively.
                LOAD_MATERIAL(s, True)
            Case "EDIT_DIAMETR"
                ' Diameters are listed for the catalog name currently set on the edited SecTruba.
                ' Changing CATALOG therefore changes the diameters offered here the next time the
                ' list opens.
                Dim pr = CType(context.Instance, SecTruba)
                LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(s, pr.CATALOG, False)
            Case "DIA"
                ' Uses the material resolved before the Select. If mat is empty, the loader
                ' receives an empty catalog name.
                LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(s, mat, False)
            Case "ZalMode".ToUpper
                s = New sValues("от существующей земли", "от планируемой земли").List
            Case "grid_out".ToUpper
                LOAD_YESNO(s)
            Case "IS_UPD_SETI"
                LOAD_YESNO(s)

            Case "KranMode".ToUpper
                LOAD_POSMODE(s)
            Case "Oforml_ControlMode".ToUpper
                s = New sValues("по конструкции", "по трубе").List
            Case "SECSTATUS"
                ' Status and SHPER lists are read from members of the edited SecKanal.
                s = CType(context.Instance, SecKanal)._SecStats.List
            Case "SHPER"
                s = CType(context.Instance, SecKanal).pPers.List

            Case "OTYPE"
                ' Mark types are computed from the edited Otmetka.
                s = getTypesOtm(CType(context.Instance, Otmetka))
            Case "MATER"
                LOAD_MATERIAL(s, False)

            Case "MODELOADPIK"
                ' Each load mode offers a drawing file or an external source. The five variants
                ' differ only in the file extension named in the second option.
                s = New sValues("файл AutoCAD", "внешний источник (файлы: *.opsm)").List
            Case "MODELOADTRG"
                s = New sValues("файл AutoCAD", "внешний источник (файлы: *.tpsm)").List
            Case "MODELOADPIK_RED"
                s = New sValues("файл AutoCAD", "внешний источник (файлы: *.vpsm)").List
            Case "MODELOADTRG_RED"
                s = New sValues("файл AutoCAD", "внешний источник (файлы: *.rpsm)").List
            Case "MODELOADEXCOMM"
                s = New sValues("файл AutoCAD", "внешний источник (файлы: *.cpsm)").List

            Case "AUTOCALCPIKET"
                LOAD_YESNO(s)

            Case "FIXINSIZE"
                s = New sValues("не привязывать", "привязать по ширине и высоте", "привязать по ширине", "привязать по высоте").List

            Case "HSTATUS"
                s = New sValues("жилое", "нежилое").List
            Case "TYPEPOSIZO"
                s = New sValues("Снизу", "Сверху").List

            Case "SHOWCMD"
                LOAD_YESNO(s)

            Case "MAINNUMBERTRUB"
                ' The list comes from GetVisibleList on the edited section.
                s = CType(context.Instance, psm_Universal_Sec).GetVisibleList
            Case "ASMAIN"
                LOAD_YESNO(s)

            Case "PR_SEC_LOCAL_LIST"
                ' The local and all-sections lists come from the same call and differ only in the
                ' Boolean passed.
                s = ObjAcCmd.COMM_GET_SEC_LIST(False)
            Case "PR_SEC_ALL_LIST"
                s = ObjAcCmd.COMM_GET_SEC_LIST(True)

            Case "MODESETNAME"
                s = New sValues("Задано пользователем и помещается в слой", "Задано именем слоя оси сети", "Задано пользователем (не зависит от имени слоя оси сети)").List
            Case "QUALTYVIS"
                s = New sValues("низкое", "высокое").List
            Case "SHOWKOMMENT"
                LOAD_YESNO(s)
            Case "AUTOUPDATE"
                s = New sValues("Обновлять автоматически (при каждом изменении сети)", "Обновлять по команде с панели", "Не обновлять").List
            Case "Server_Lock".ToUpper
                LOAD_YESNO(s)
            Case "SIMETRIC"
                LOAD_YESNO(s)
            Case "DEFTYPECOMM"
                psm_u_data.[function].LOAD_TYPECOMM(s, True)
            Case "DEMUKLON"
                LOAD_EU(s)
            Case "OUTOTM"
                LOAD_OUT_OTM(s)
            Case "OUTPEROTM"
                LOAD_YESNO(s)
            Case "SHOWMAKETSEC"
                LOAD_YESNO(s)
            Case "TXTDUPDEL"
                LOAD_YESNO(s)
            Case "Kanal_Hatch".ToUpper
                LOAD_YESNO(s)
            Case "Piket_peres_Show".ToUpper
                LOAD_YESNO(s)
            Case "NamaGroupe".ToUpper
                ObjAcCmd.COMM_LOAD_GR_PROFILES(s)
            Case "OutPerPiket".ToUpper
                LOAD_YESNO(s)
            Case "OutPerPiket_txt".ToUpper
                LOAD_YESNO(s)

            Case "Oforml_DiaMaket".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_Dia_Acad".ToUpper
                LOAD_YESNO(s)

            Case "LoadAutoPeres".ToUpper
                LOAD_YESNO(s)
            Case "opMode".ToUpper
                s = New sValues("Вручную, от заданной точки", "По всей сети", "Только в местах поворотов сети").List
            Case "ForTets".ToUpper
                LOAD_YESNO(s)
            Case "isProfilCalc".ToUpper
                LOAD_YESNO(s)
            Case "isCalcProjectPeres".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_Vert_Line_red_Zem".ToUpper
                LOAD_YESNO(s)
            Case "Def_ShapkaName".ToUpper
                LOAD_SHAP_NAME(s, True)
            Case "Find_Hval".ToUpper
                LOAD_YESNO(s)
            Case "Ppu_Elem_Name".ToUpper
                ' Element names are read from psm_Vars.GlobalDB_ each time the drop-down opens.
                s = Load_PPU_ELE_Names_Catalog_From_psmDB(psm_Vars.GlobalDB_, 2)
            Case "Hk_FBS".ToUpper
                ' The heights are offered as strings, so the property receives text, not a number.
                s = New sValues("300", "600", "900", "1200").List
            Case "Otv_Vis".ToUpper
                LOAD_YESNO(s)
            Case "D_otv_list".ToUpper
                ' Branch diameters depend on the edited tee. The main-pipe diameters in the next
                ' case use the fixed catalog name Ст.тр.ППУ together with the same tee.
                LOAD_PPU_OTV_DIAMETRS(s, CType(context.Instance, Troinik_otvetvlenie))
            Case "Dmain_troinik".ToUpper
                LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME_OTV(s, "Ст.тр.ППУ", CType(context.Instance, Troinik_otvetvlenie))
            Case "PositionLog".ToUpper
                s = New sValues("Отвод вниз", "Отвод вверх", "Отвод параллельно влево", "Отвод параллельно вправо").List
            Case "format_uklon".ToUpper
                LOAD_FORMAT_UKLON(s)
            Case "format_posV".ToUpper
                LOAD_FORMAT_POS_V(s)
            Case "format_otmetka".ToUpper
                LOAD_FORMAT_OTMETKA(s)
            Case "POS_Tabl_Out".ToUpper
                LOAD_YESNO(s)
            Case "peresLock".ToUpper
                LOAD_YESNO(s)
            Case "Zaglushka".ToUpper
                s = New sValues("Нет", "В начале трассы", "В конце трассы", "В начале и в конце трассы").List
            Case "type_Connect".ToUpper
                s = New sValues("Как вентиль", "Как патрубок").List
            Case "Draw_Connect_PIKET".ToUpper
                s = New sValues("В профиле и в графе ""развернутый план""", "В профиле", "В графе ""развернутый план""").List
            Case "Out_PrPeres_CAD_SYSTEM".ToUpper
                LOAD_YESNO(s)
            Case "eFreeze".ToUpper
                s = New sValues("Привязать канал к трубе", "Канал не зависит от трубы", "Заморозить канал").List
            Case "PikOutMode".ToUpper
                s = New sValues("Пикеты", "Номера точек и колодцев").List
            Case "SelectUserTrassa".ToUpper
                LOAD_LIST_SUB_TRASSES(s)
            Case "MID_OUT".ToUpper
                LOAD_YESNO(s)
            Case "FrmMainTopMost".ToUpper
                LOAD_YESNO(s)
            Case "futMater".ToUpper
                s = New sValues("Сталь ГОСТ 10704-91", "ПНД", "Ж/б").List
            Case "gnbObrez".ToUpper
                LOAD_YESNO(s)
            Case "Source_Data_solution".ToUpper
                s = New sValues("Локальный сервер решений", "Облачный сервер решений").List
            Case "Edit_DobavkaLEN".ToUpper
                COMM_GET_CONNECT_LEN_LIST(s)
            Case "Oforml_piket_index".ToUpper
                s = New sValues("Надстрочный", "Подстрочный", "Перед выражением ПК").List
            Case "Oforml_OUT_PIKET_VALLEVO".ToUpper
                LOAD_YESNO(s)
            Case "AutoGNB".ToUpper
                LOAD_YESNO(s)
            Case "masOutShow".ToUpper
                LOAD_MAS_SEC(s)
            Case "Oforml_OUT_ZAL_TYPE".ToUpper
                s = New sValues("По низу трубы", "По низу траншеи").List
            Case "Oforml_OUT_UGOL".ToUpper
                LOAD_YESNO(s)
            Case "Auto_podborka_golrovina".ToUpper
                LOAD_YESNO(s)
            Case "SubTypeObj".ToUpper
                LOAD_SUB_TYPE_OBJ(s)
            Case "CodePage".ToUpper
                LOAD_CODE_PAGE(s)
            Case "Gnb_Ordinate".ToUpper
                s = New sValues("Везде", "Через каждые 3 метра", "В характерных точках плана сети").List
            Case "HorGridLine".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_STYLE_PERES".ToUpper
                s = New sValues("По ГОСТ 21.704-2011", "Нестандартный стиль").List
            Case "Oforml_OUT_PEREPAD".ToUpper
                LOAD_YESNO(s)
            Case "TRG_LOAD_MODE"
                LOAD_YESNO(s)
            Case "QueryNetMode".ToUpper
                s = New sValues("http", "https").List
            Case "QueryNetType".ToUpper
                s = New sValues("Новый формат запроса", "Старый формат запроса").List
            Case "Oforml_NumUgol".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_NumGNB".ToUpper
                s = New sValues("###.00в.скв.", "т.№ ###.00в.скв.", "№-(###.00в.скв.)").List
            Case "Draw_Gorlovina".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_Draw_PointsName".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_Out_Len".ToUpper
                LOAD_METHOD_LENS(s)
            Case "Oforml_Out_pik_mode".ToUpper
                LOAD_MODE_PIKET_OUT_LIST(s)
            Case "TypeConnect1".ToUpper
                LOAD_TYPE_CONNECTS(s)
            Case "TypeConnect2".ToUpper
                LOAD_TYPE_CONNECTS(s)
            Case "FndConnect1".ToUpper
                LOAD_YESNO(s)
            Case "FndConnect2".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_Out_Glubina_mode".ToUpper
                s = New sValues("От существующей и планируемой земли", "В приоритете от планируемой земли").List
            Case "AsBorderLotok".ToUpper
                LOAD_YESNO(s)
            Case "Q_VDS_mode".ToUpper
                s = New sValues("1. Q - Расчетный расход ", "2. Q + V-скорость", "3. Q + V + QN-пропускн. способность трубы", "4. Q + V + S-площадь сбора воды, га", "5. Все расчетные параметры").List
            Case "Obetonirovanie".ToUpper
                LOAD_YESNO(s)
            Case "Pokrytie".ToUpper
                ' Coverage and base choices reuse the class constants, so the stored text matches
                ' those constants exactly. The Pokrytie list includes TYPE_OSN_GZN.
                s = New sValues(TYPE_POK_ASF, TYPE_OSN_GZN, TYPE_POK_GRN, TYPE_POK_BRS).List
            Case "Osnovanie".ToUpper
                s = New sValues(TYPE_OSN_MNL, TYPE_OSN_PES).List
            Case "GET_AT_Z"
                LOAD_YESNO(s)
            Case "SHOWPEREPAD"
                LOAD_YESNO(s)
            Case "SHOWMATERNUM"
                LOAD_YESNO(s)
            Case "MODEANGPLAN"
                s = New List(Of String) From {"Внутренний", "Внешний"}
            Case "ModeLenFut".ToUpper
                s = New List(Of String) From {"По осям колодцев", "По стенкам колодцев"}
            Case "modeControlLen".ToUpper
                s = New List(Of String) From {"По осям колодцев", "По стенкам колодцев"}
            Case "Mash_X".ToUpper
                ' Mash_X reuses the MASX loader, so both properties offer the same values.
                LOAD_MASX(s)

            Case "LangName".ToUpper
                ' LGL is returned as it stands; no list is built.
                s = LGL
            Case "ShowZemPeres".ToUpper
                LOAD_YESNO(s)
            Case "OformlDataOnlyCol".ToUpper
                LOAD_YESNO(s)
            Case "Oforml_RedAsBlackOutPiket".ToUpper
                LOAD_YESNO(s)
            Case "AutoCalcBeam".ToUpper
                LOAD_YESNO(s)
            Case "Oforml__FormatAngel".ToUpper
                s = New List(Of String) From {"Целое число в градусах", "Точность до уголовой минуты"}
            Case "Oforml_Piket_otmOut".ToUpper
                LOAD_YESNO(s)
            Case "Purpose".ToUpper
                ' Purpose choices depend on the network type of the edited Trassa; GetListPurpose
                ' decides which values apply.
                s = GetListPurpose(CType(context.Instance, Trassa))

        End Select

        ' StandardValuesCollection accepts any ICollection, so the List(Of String) is passed to it
        ' directly.
        Dim ret As New TypeConverter.StandardValuesCollection(s)
        Return ret
    End Function
    ''' <summary>
    ''' Returns four fixed purpose values only for storm or domestic sewer routes; any other type
    ''' gives an empty list. If trs is Nothing, reading TypeComm throws. The Catch swallows that
    ''' exception and the empty list at the end is returned, so the drop-down shows no entries
    ''' instead of failing.
    ''' </summary>
    Function GetListPurpose(ByVal trs As Trassa) As List(Of String)
        Try
            If trs.TypeComm = "Дождевая канализация" Or trs.TypeComm = "Бытовая канализация" Then
                Return New List(Of String) From {"Ливневый сток", "Водовыпуск теплосети", "Выпуск с напорной канализации", "нет данных"}
            End If
        Catch ex As Exception

        End Try
        Return New List(Of String)
    End Function
End Class


End Namespace
