' Parses survey and mark text, converts marked levels into reference levels, chooses contrast
' colors and rounding from the loaded settings, and loads XML resources (settings, stamps, section
' libraries, databases, plans) stored in code page 1251 under folders derived from the assembly
' location. Many members read shared state in psm_Vars (psmSettings, ActiveTrassa,
' CURR_PLAN_ZAKAZ, the shared pen), so settings should be loaded through sys_Load_Settings before
' the color, rounding and server-path helpers are used; several of them fall back to fixed
' defaults while psmSettings is Nothing. Level text flows str_GetH → Str_GetPikets → SplitVariant
' and Str_GetPiketH → _CDBL, and folder names flow from _sys_GetAppPathWork into CreatePathSett,
' the loaders and ControlHash. Most loaders swallow exceptions and hand back an empty object or
' Nothing rather than throwing.
Imports System.Drawing
Imports System.IO
Imports obmevel.psm_knl.psm_Global
Imports psm_u_data


''' <summary>
''' Работа со строками и другие общие функции
''' </summary>
Public Class psm_function_system


    ''' <summary>
    ''' Reports item-by-item progress to the ToolStripProgressBar given at construction and to the
    ''' main form's status text; the bar is always rescaled to a 0..100 percent range, whatever the
    ''' item count.
    ''' </summary>
    Public Class psm_Service_Progress

        Dim CurrentVal As Integer = 0
        Dim _ProcCount As Integer = 1
        Dim _ProgControl As ToolStripProgressBar

        ''' <summary>
        ''' The bar passed here is the one every later OutCurrent_ call writes to, so it must
        ''' outlive this object; Proc_Count is only stored.
        ''' </summary>
        Public Sub New(ByRef control As ToolStripProgressBar, ByVal Proc_Count As Integer)
            _ProgControl = control
            _ProcCount = Proc_Count
        End Sub


        ''' <summary>
        ''' Does nothing until psm_acad_Global.Fmain_ exists, and nothing when max is zero or
        ''' negative, which also keeps the integer division below from dividing by zero. Any
        ''' exception from the form or bar is swallowed so that progress reporting never interrupts
        ''' the loading loop that calls it.
        ''' </summary>
        Public Sub OutCurrent_(ByVal val As Integer, ByVal max As Integer)
            If psm_acad_Global.Fmain_ Is Nothing Then Exit Sub
            If max > 0 Then
                Try
                    ' An empty object-type name is written back into the shared psm_Vars value as
                    ' "...", so later calls and other readers see the placeholder too.
                    If psm_Vars.CurrTypeObjLoad = "" Then psm_Vars.CurrTypeObjLoad = "..."
                    ' Maximum is forced to 100 on each call because Value is set as a percentage,
                    ' not as the raw item count.
                    _ProgControl.Maximum = 100
                    psm_acad_Global.Fmain_.procTxt.Text = "обработка объектов [" & psm_Vars.CurrTypeObjLoad & "] " & val.ToString & " из " & max
                    ' Integer division truncates: val=3, max=8 gives 300\8 = 37. If val exceeds
                    ' max (e.g. 9 of 8 gives 112), the value falls outside the bar's range, so
                    ' Value and the form refresh are skipped, although the label text above has
                    ' already been updated.
                    Dim l_val As Integer = 100 * val \ max
                    If l_val >= _ProgControl.Minimum And l_val <= _ProgControl.Maximum Then
                        _ProgControl.Value = 100 * val \ max
                        psm_acad_Global.Fmain_.ME_REFRESH()
                    End If
                Catch ex As Exception

                End Try

            End If

        End Sub

    End Class

    ''' <summary>
    ''' Win32 imports: SetParent changes a window's parent handle, GetDesktopWindow returns the
    ''' desktop handle, and the ANSI GetUserNameA and GetComputerNameA fill a caller-allocated
    ''' string buffer whose size is passed by reference; sys_GetComputerA relies on the last of
    ''' these.
    ''' </summary>
    Declare Auto Function SetParent Lib "user32.dll" Alias "SetParent" _
    (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr


    Declare Function GetDesktopWindow Lib "user32" () As Integer

    Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" _
    (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Declare Function GetComputerName Lib "Kernel32.dll" Alias "GetComputerNameA" _
            (ByVal lpBuffer As String, ByRef lpnSize As Integer) As Boolean


    ''' <summary>
    ''' One end of a plan picket as produced by PIKET_GET_ABC: index holds the text taken after a
    ''' "^" marker, and str is always left empty there.
    ''' </summary>
    Public Structure LOCAL_PIKET
        Public str As String
        Public index As String
    End Structure

    ''' <summary>
    ''' Result of PIKET_GET_ABC: A and B are the first and second "^"-marked indexes of the plan
    ''' text, С is the description text taken from it.
    ''' </summary>
    Public Structure PLAN_PIKET
        Public A As LOCAL_PIKET
        Public B As LOCAL_PIKET
        Public С As String
    End Structure

    ''' <summary>
    ''' Thin wrapper over String.Split; txt is passed ByRef but is never modified.
    ''' </summary>
    Public Shared Function SPLIT_STR(ByRef txt As String, ByVal sep As String) As String()
        Return txt.Split(sep)
    End Function

    ''' <summary>
    ''' нормализовать запись отметок-приведение номера отметки к 3-м символам. например:
    ''' 1,22-принимает вид->001,22
    ''' </summary>
    Public Shared Function NormalizeRec(ByVal rec As String, ByVal delim As String) As String
        ' Only the first tab-separated field is changed; within it the part after the first delim
        ' is converted with CInt and padded to three digits. Example with delim ",": "12,5<tab>a"
        ' → "12,005<tab>a". Anything after a second delim in the first field is dropped, and a
        ' missing delim or a non-numeric part throws and returns rec unchanged.
        Dim rs() As String = rec.Split(vbTab)
        Dim rec_0 As String = rs(0)
        Try
            Dim ss() As String = rec_0.Split(delim)
            ss(1) = Format(CInt(ss(1)), "000")
            ' Each field gets a trailing tab while rebuilding; the final Trim removes the last one
            ' and any leading or trailing spaces of the record.
            rec_0 = ss(0) & delim & ss(1) & vbTab
            Dim resRec As String = rec_0
            For i = 1 To rs.Length - 1 Step 1
                resRec = resRec & rs(i) & vbTab
            Next
            Return resRec.Trim
        Catch ex As Exception

            Return rec
        End Try
    End Function

    ''' <summary>
    ''' Если отметка-группы больше 3-х цифр то привести её к 3-м цифрам
    ''' например:   02,22-00Д--->02,22
    '''             124,22-00Д--->124,22
    ''' </summary>
    Public Shared Function UnNormalizeRec(ByVal rec As String, ByVal delim As String) As String

        ' Reverse of NormalizeRec: the part after the first delim goes through CInt and back to
        ' text, which drops leading zeros, e.g. "12,005" → "12,5". Text that CInt cannot read,
        ' such as a suffix with letters, makes the function return rec untouched.
        Dim rs() As String = rec.Split(vbTab)
        Dim rec_0 As String = rs(0)
        Try
            Dim ss() As String = rec_0.Split(delim)
            Dim unnResult As String = ss(1)
            ss(1) = CInt(ss(1)).ToString
            rec_0 = ss(0) & delim & ss(1) & vbTab
            Dim resRec As String = rec_0
            For i = 1 To rs.Length - 1 Step 1
                resRec = resRec & rs(i) & vbTab
            Next
            Return resRec.Trim
        Catch ex As Exception
            Return rec
        End Try
    End Function

    ''' <summary>
    ''' Collects the root names (for example "Z:\") of drives whose type is Network; an empty list
    ''' means none were found.
    ''' </summary>
    Public Shared Function GetNetDrivers() As List(Of String)
        Dim sRes As New List(Of String)

        Dim drives As DriveInfo() = DriveInfo.GetDrives()

        For Each drive As DriveInfo In drives
            If drive.DriveType = DriveType.Network Then
                sRes.Add(drive.Name)
            End If
        Next
        Return sRes
    End Function

    ''' <summary>
    ''' Returns 77 only when the hash read from RESOURCES\psm.stb in the work folder equals
    ''' psm_Vars.SRV_OTV; an empty SRV_OTV returns 0 at once, and a mismatch leaves the function's
    ''' default Integer value of 0, so callers can only tell 77 from 0.
    ''' </summary>
    Public Shared Function ControlHash() As Integer


        Dim fn As String = _sys_GetAppPathWork(True) + "\RESOURCES\psm.stb"
        If psm_Vars.SRV_OTV = "" Then
            ControlHash = 0
            Exit Function
        End If

        Dim hash_ As String = Global.psm_sys.ReadHash(fn)
        If hash_ = psm_Vars.SRV_OTV Then
            ControlHash = 77
            Exit Function
        Else

            Exit Function
        End If

    End Function




    ''' <summary>
    ''' Создать каталог-добавлено проверка на наличие метки недифференц(м!)
    ''' </summary>
    Public Shared Sub PSM_CREATE_DIRECTORY(ByVal Name As String)
        ' Names carrying the marker phrases "не найден" (case-insensitive through Str_FindSubStr)
        ' or "НЕ ВЫБРАН" (after ToUpper) are never turned into folders; any other name is created
        ' with all missing parent folders, and an existing folder is left as is.
        If Str_FindSubStr(Name, "не найден") Then
            Exit Sub
        Else
            If Name.ToUpper.IndexOf("НЕ ВЫБРАН") > -1 Then
                Exit Sub
            End If
        End If
        FileIO.FileSystem.CreateDirectory(Name)
    End Sub

    ''' <summary>
    ''' Value marking an invalid or missing level, read from the loaded settings; -999.0 is used
    ''' while psmSettings is Nothing. StdVal_SetHval stores it when input is not a number.
    ''' </summary>
    Public Shared Function HErrVAl() As Double
        Try
            If psmSettings IsNot Nothing Then HErrVAl = psm_Vars.psmSettings.BAD_VAL Else HErrVAl = -999.0
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Companion upper bound from settings, with 500.0 as the fallback while psmSettings is
    ''' Nothing.
    ''' </summary>
    Public Shared Function HErrVAl_UP() As Double
        Try
            If psmSettings IsNot Nothing Then HErrVAl_UP = psm_Vars.psmSettings.BAD_VAL_UP Else HErrVAl_UP = 500.0
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function sys_GetComputerA() As String

        ' A 25-character buffer of spaces is handed to GetComputerNameA, which writes the name
        ' followed by a null character and updates nBufferSize.
        Dim stmp As String = New String(" "c, 25)
        Dim nBufferSize As Integer = 25
        Dim res As Integer = GetComputerName(stmp, nBufferSize)

        Try
            ' The name is everything before the first null; if no null was written, InStr returns
            ' 0, Left receives -1 and throws, and "default_comp" is returned instead.
            Return Left(stmp, InStr(stmp, vbNullChar) - 1)
        Catch ex As Exception
            Return "default_comp"
        End Try
    End Function



    ''' <summary>
    ''' Keeps the caller's bitmap when its size already matches SZ, otherwise disposes it and
    ''' replaces it through the ByRef argument, so the caller must not hold other references to the
    ''' old bitmap. Only a size with both sides zero or negative is refused up front; a size with a
    ''' single non-positive side reaches the Bitmap constructor, which throws, and then False is
    ''' returned with b possibly already disposed and set to Nothing.
    ''' </summary>
    Public Shared Function CreateOrGetBitmap(ByRef b As Bitmap, SZ As Point) As Boolean
        Try


            If SZ.X <= 0 And SZ.Y <= 0 Then
                Return False
            End If
            If b Is Nothing Then
                b = New Bitmap(SZ.X, SZ.Y)
            Else
                If b.Width <> SZ.X Or b.Height <> SZ.Y Then
                    b.Dispose()
                    b = Nothing
                    b = New Bitmap(SZ.X, SZ.Y)
                End If
            End If

            Return Not b Is Nothing
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Number format for lengths: two decimals when the rounding setting is "до 0.01 м.", one
    ''' decimal otherwise, including when settings cannot be read.
    ''' </summary>
    Public Shared Function F_LEN_PR() As String
        Try
            If psm_Vars.psmSettings.Oforml_RND = "до 0.01 м." Then
                Return "##0.00"
            End If
        Catch ex As Exception
        End Try
        Return "##0.0"
    End Function


    ''' <summary>
    ''' Chooses text color against the settings background: white only when all three channels are
    ''' at most 128, black otherwise. Example: background (100, 100, 200) has B above 128, so black
    ''' is returned. Missing settings give black.
    ''' </summary>
    Public Shared Function Fore_BW_Color() As Color
        Try
            If psmSettings Is Nothing Then Return Color.Black
        Catch ex As Exception
            Return Color.Black
        End Try
        Dim cl As Color = psm_Vars.psmSettings.foneBackColor
        If cl.R <= 128 And cl.G <= 128 And cl.B <= 128 Then
            Return Color.White
        Else
            Return Color.Black
        End If
    End Function


    ''' <summary>
    ''' Same threshold as Fore_BW_Color, but returns the shared Brushes.White or Brushes.Black
    ''' instances, which callers must not dispose; note that missing settings give white here,
    ''' unlike Fore_BW_Color.
    ''' </summary>
    Public Shared Function Fore_BW_Brush() As Brush
        If psmsettings Is Nothing Then Return Brushes.White
        Dim cl As Color = psm_Vars.psmsettings.foneBackColor

        If cl.R <= 128 And cl.G <= 128 And cl.B <= 128 Then
            Return Brushes.White
        Else
            Return Brushes.Black
        End If
    End Function

    ''' <summary>
    ''' Creates a new SolidBrush on each call, so the caller owns it and is responsible for
    ''' disposing it.
    ''' </summary>
    Public Shared Function GET_BRUSH_FONE() As Brush
        If psmsettings Is Nothing Then Return New SolidBrush(Color.White)

        Return New SolidBrush(psm_Vars.psmsettings.FoneBackColor)
    End Function


    ''' <summary>
    ''' Requires psm_Vars.psmsettings to be set. With w = 0 it returns the shared system pens, which
    ''' must not be disposed (_DisposePen would count that as an error); any other width creates a
    ''' new Pen owned by the caller, in the same black-or-white choice as Fore_BW_Color.
    ''' </summary>
    Public Shared Function Fore_BW_Pen(Optional w As Int32 = 0) As Pen
        Dim cl As Color = psm_Vars.psmsettings.FoneBackColor
        If w = 0 Then
            If cl.R <= 128 And cl.G <= 128 And cl.B <= 128 Then
                Return Pens.White
            Else
                Return Pens.Black
            End If
        Else
            Dim bwCl As Color
            If cl.R <= 128 And cl.G <= 128 And cl.B <= 128 Then
                bwCl = Color.White
            Else
                bwCl = Color.Black
            End If
            Return New Pen(bwCl, w)
        End If

    End Function

    Public Shared Function PIKET_GET_ABC(ByVal PlanMtext As String) As PLAN_PIKET
        Dim out As PLAN_PIKET
        Dim esName As String = ""
        Dim ss() As String

        ' The description is first taken as the text between the first and second ")"; plan text
        ' without ")" makes ss(1) throw and falls through to the comma-based extraction below.
        Try
            ss = PlanMtext.Split(")")
            esName = ss(1)
        Catch ex As Exception
            ' Comma fallback: if the third comma field starts with a digit, fields from the third
            ' on are joined, otherwise from the second on; the commas are dropped and Mid removes
            ' the first character. Example: "x,12,5 кабель" → third field "5 кабель" starts with a
            ' digit → "5 кабель" → " кабель".
            ss = PlanMtext.Split(",")
            Try
                If IsNumeric(Mid(ss(2), 1, 1)) Then
                    For j = 2 To ss.Length - 1 Step 1
                        esName = esName & ss(j)
                    Next
                    esName = Mid(esName, 2, Len(esName) - 1)
                Else
                    Try
                        For j = 1 To ss.Length - 1 Step 1
                            esName = esName & ss(j)
                        Next
                        esName = Mid(esName, 2, Len(esName) - 1)
                    Catch ex_ As Exception
                    End Try
                End If
            Catch ex_ As Exception
                ' Reached when there are fewer than three comma fields; joins from the second
                ' field on, with the same first-character removal, and leaves esName empty if that
                ' also fails.
                Try

                    For j = 1 To ss.Length - 1 Step 1
                        esName = esName & ss(j)
                    Next
                    esName = Mid(esName, 2, Len(esName) - 1)

                Catch ex__ As Exception
                End Try
            End Try
        End Try


        out.С = esName
        If out.С <> "" Then
            Try
                ' Split is case-sensitive while Str_FindSubStr is not, so the rewrite only happens
                ' when the phrase occurs exactly once in this exact case: "н/к футляра" plus the
                ' text after it replaces the whole description.
                If Str_FindSubStr(out.С, "футляре") Then
                    Dim ss_ As String() = Split(out.С, "футляре")
                    If ss_.Length = 2 Then
                        out.С = "н/к футляра" & ss_(1)
                    End If
                End If
                ' Keeps the text up to and including the single occurrence of "под ковер",
                ' dropping anything that follows.
                If Str_FindSubStr(out.С, "под ковер") Then
                    Dim ss_ As String() = Split(out.С, "под ковер")
                    If ss_.Length = 2 Then
                        out.С = ss_(0) & "под ковер"
                    End If
                End If
            Catch ex As Exception
            End Try

        End If


        ' Index fields are strings, so -1 is stored as the text "-1" and stays when the plan text
        ' has too few "^" markers. Example: "a^K1^b^K2^c" gives A.index "K1" (field 1) and B.index
        ' "K2" (field 3).
        out.A.index = -1
        out.B.index = -1
        Try
            out.A.index = PlanMtext.Split("^")(1)
        Catch ex As Exception
        End Try
        Try
            out.B.index = PlanMtext.Split("^")(3)
        Catch ex As Exception
        End Try
        out.A.str = ""
        out.B.str = ""

        Return out
    End Function

    ''' <summary>
    ''' Trims a picket label txt depending on which end INDEX_PIK names; the ends are the first two
    ''' UpIndexes with "^" removed and trimmed, and nothing changes unless both are non-empty.
    ''' Example txt "12,5 (3,4) труба": matching A gives "(3,4) труба"; matching B gives "12,5
    ''' труба", the bracketed part removed. Comparisons ignore case, and a txt without "(" or ")" is
    ''' left unchanged.
    ''' </summary>
    Public Shared Sub Raspredelenie_PIKET(ByVal INDEX_PIK As String, ByVal UpIndexes As List(Of String), ByRef txt As String)
        Dim A_ As String = ""
        Dim B_ As String = ""
        Try
            A_ = UpIndexes(0).Replace("^", "").Trim
        Catch ex As Exception
        End Try
        Try
            B_ = UpIndexes(1).Replace("^", "").Trim
        Catch ex As Exception
        End Try

        If A_ <> "" And B_ <> "" Then
            If INDEX_PIK.ToUpper = A_.ToUpper Then
                Try
                    txt = "(" & txt.Split("(")(1)
                Catch ex As Exception
                End Try
            ElseIf INDEX_PIK.ToUpper = B_.ToUpper Then
                Try
                    txt = txt.Split("(")(0) & txt.Split(")")(1)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the "^"-separated field equal to index (trimmed, case-insensitive), takes the part
    ''' after the first "+" of the following field and keeps digits and separators, stopping one
    ''' character after the first "." or ",". Example: "…^K1^ПК2+15,37 м^…" with index "K1" gives
    ''' "15,3" and returns "+15,3". Not found, no following field or no "+" all return "".
    ''' </summary>
    Public Shared Function getLocal_lenByIndex(index As String, txt As String) As String
        Dim reslen As String = ""
        Dim ss() As String = txt.Split("^")
        Dim fnd As Boolean = False
        Try
            For j = 0 To ss.Length - 1 Step 1
                If ss(j).Trim.ToUpper = index.Trim.ToUpper Then
                    Dim sss As String = ss(j + 1).Split("+")(1).Trim

                    For i = 0 To sss.Length - 1 Step 1
                        Dim c As Boolean = sss(i) = "." Or sss(i) = ","
                        If IsNumeric(sss(i)) Or c Then
                            reslen = reslen & sss(i)
                        End If
                        ' The check comes before fnd is set, so exactly one character after the
                        ' separator is examined before the loop ends.
                        If fnd Then Exit For
                        If c Then
                            fnd = True
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If reslen <> "" Then
            Return "+" & reslen
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Joins the pieces from StartIndex onward, each followed by a space, so a non-empty result
    ''' always ends with a space; a StartIndex past the last piece gives "", and a negative one
    ''' throws and returns txt.
    ''' </summary>
    Public Shared Function getSubtext(ByVal txt As String, ByVal subtxt As String, ByVal StartIndex As Integer) As String
        Try
            Dim ss() As String = txt.Split(subtxt)
            If ss IsNot Nothing Then
                Dim res As String = ""
                For js = StartIndex To ss.Length - 1 Step 1
                    res = res & ss(js) & " "
                Next
                Return res
            Else
                Return txt
            End If
        Catch ex As Exception
            Return txt
        End Try
    End Function
    ''' <summary>
    ''' Builds &lt;work folder&gt;\PROJECTS\OUT_PROFILE\&lt;active drawing name&gt;, using
    ''' "чертеж_плана_без_имени" for an unnamed drawing; the folder is not created here, and "c:" is
    ''' returned on any error.
    ''' </summary>
    Public Shared Function OUT_ROOT_FOLDER_PROFILES() As String
        Try
            Dim AppPath As String = _sys_GetAppPathWork(True)
            Dim STN As String = psm_Vars.__GetOnlyNameActiveDocument()
            If STN = "" Then STN = "чертеж_плана_без_имени"

            OUT_ROOT_FOLDER_PROFILES = AppPath & "\PROJECTS\OUT_PROFILE\" & STN
        Catch ex As Exception
            OUT_ROOT_FOLDER_PROFILES = "c:"
        End Try
    End Function

    ''' <summary>
    ''' Привести строку к Double
    ''' </summary>
    Public Shared Function _CDBL(ByVal val As String) As Double
        ' Tries the text with commas turned into dots first and, if the current culture rejects
        ' that, with dots turned into commas, so "1,5" and "1.5" both read as 1.5 under either
        ' decimal convention. The second attempt is not guarded: text that is not a number in
        ' either form throws to the caller.
        Dim ds As String = Replace(val, ",", ".")
        Try
            _CDBL = CDbl(ds)
        Catch ex As Exception
            ds = Replace(val, ".", ",")
            _CDBL = CDbl(ds)

        End Try

    End Function


    ''' <summary>
    ''' Функция отображения messageBox в стиле Профиля
    ''' </summary>
    Public Shared Function psm_Msg_Box(ByVal StrMsg As String,
                                       Optional mStyle As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                       Optional Title As String = "ПС Профиль") As MsgBoxResult

        ' Wraps MsgBox so every message uses the application's default title unless another is
        ' given.
        Return MsgBox(StrMsg, mStyle, Title)

    End Function


    ''' <summary>
    ''' Получить путь к приложению
    ''' </summary>
    Public Shared Function GetAppPath() As String
        ' Scans back from the end of the assembly path to the last directory separator and keeps
        ' everything before it; on Windows the result is upper-cased so later case-sensitive
        ' comparisons and Replace calls match.
        Dim AppPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim i As Long = AppPath.Length - 1
        While AppPath.Substring(i, 1) <> IO.Path.DirectorySeparatorChar
            i = i - 1
        End While
        AppPath = AppPath.Substring(0, i)
        If IO.Path.DirectorySeparatorChar = "\"c Then AppPath = AppPath.ToUpper
        Return AppPath
    End Function

    ''' <summary>
    ''' Получить Path для файла
    ''' </summary>
    Public Shared Function sys_GetPath_ByFullName(ByVal FullName As String) As String
        ' Returns everything before the last "\", e.g. "C:\a\b.txt" → "C:\a"; a name without "\"
        ' drives i to -1 and Substring throws.
        Dim AppPath As String = FullName
        Dim i As Long = AppPath.Length - 1
        While AppPath.Substring(i, 1) <> "\"
            i = i - 1
        End While
        Return AppPath.Substring(0, i)
    End Function

    ''' <summary>
    ''' Получить имя папки по имени файла (не проверяет его наличие в папке)
    ''' </summary>
    Public Shared Function sys_GetFolder(ByVal FN As String) As String
        ' Same scan as sys_GetPath_ByFullName; the file itself need not exist.
        Dim AppPath As String = FN
        Dim i As Long = AppPath.Length - 1
        While AppPath.Substring(i, 1) <> "\"
            i = i - 1
        End While
        Return AppPath.Substring(0, i)
    End Function


    ''' <summary>
    ''' Загрузить настройки Штампов
    ''' </summary>
    Public Shared Function sys_load_oShtamps() As psm_Kernel.osnStamps
        ' Reads RESOURCES\psm_sht.xml from the work folder in code page 1251; a parse failure
        ' shows a message and returns the still-empty collection. When the file is missing, a
        ' single stamp named "Штамп1" is added and ostmp.Save() is called before returning it.
        Dim AppPath As String = _sys_GetAppPathWork(True) & "\RESOURCES\psm_sht.xml"
        Dim ostmp As New psm_Kernel.osnStamps
        If System.IO.File.Exists(AppPath) Then
            Try
                Dim xml As String =
                    System.IO.File.ReadAllText(AppPath, System.Text.Encoding.GetEncoding(1251))
                ostmp = psm_Kernel.osnStamps.FromXmlString(xml)
            Catch ex As Exception
                psm_Msg_Box("ошибка в загрузки файла штампов")
            End Try
        Else
            'fake
            Dim ost As New psm_Kernel.OsnStamp
            ost.Name = "Штамп1"
            ostmp.Add(ost)
            ostmp.Save()
        End If
        Return ostmp
    End Function


    ''' <summary>
    ''' The code page comes from settings when loaded, else 1251; unlike most loaders here, any
    ''' failure returns Nothing instead of an empty object, so callers must check for it.
    ''' </summary>
    Public Shared Function Load_Shapky(ByVal xml_fileName As String) As psm_Kernel.Shaps
        Dim shps As New psm_Kernel.Shaps
        Try
            Dim codePage As Int32 = 1251
            If psmSettings IsNot Nothing Then
                codePage = psmSettings.GetCodePage
            End If
            Dim xml As String =
                System.IO.File.ReadAllText(xml_fileName, System.Text.Encoding.GetEncoding(codePage))

            shps = psm_Kernel.Shaps.FromXmlString(xml)
            Return shps
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Определить рабочий каталог ПС
    ''' </summary>
    Public Shared Function _sys_GetAppPathWork(Optional ByVal ReplText As Boolean = True) As String
        ' Shares the path scan of GetAppPath; with ReplText the known "\MLOCAL\…" and "\MREMOTE\…"
        ' subfolders are cut out wherever they occur, so the work folder becomes their parent,
        ' e.g. "C:\PSM\MLOCAL\AC\psm.dll" → "C:\PSM". With ReplText False the assembly's own
        ' folder is kept, which get_psm_ac_Name uses to find sibling DLLs.
        Dim AppPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim i As Long = AppPath.Length - 1
        While AppPath.Substring(i, 1) <> IO.Path.DirectorySeparatorChar
            i = i - 1
        End While
        ' Upper-cased so that the case-sensitive Replace calls below match; where the separator is
        ' "/" (a case-sensitive file system, no "\MLOCAL\AC" to remove) the case is kept.
        AppPath = AppPath.Substring(0, i)
        If IO.Path.DirectorySeparatorChar = "\"c Then AppPath = AppPath.ToUpper
        If ReplText Then
            AppPath = Replace(AppPath, "\MLOCAL\AC", "")
            AppPath = Replace(AppPath, "\MREMOTE\AC", "")
            AppPath = Replace(AppPath, "\MLOCAL\OLD", "")
            AppPath = Replace(AppPath, "\MREMOTE\OLD", "")
            AppPath = Replace(AppPath, "\MLOCAL\ZW", "")
            AppPath = Replace(AppPath, "\MREMOTE\ZW", "")
            AppPath = Replace(AppPath, "\MLOCAL\BC", "")
            AppPath = Replace(AppPath, "\MREMOTE\BC", "")
            AppPath = Replace(AppPath, "\MLOCAL\NC", "")
            AppPath = Replace(AppPath, "\MREMOTE\NC", "")
            AppPath = Replace(AppPath, "\MLOCAL\GS", "")
            AppPath = Replace(AppPath, "\MREMOTE\GS", "")
        End If
        Return AppPath
    End Function


    ''' <summary>
    ''' Проверить, создать каталог настроек и вернуть его
    ''' </summary>
    Public Shared Function CreatePathSett() As String
        ' Ensures <work folder>\SETTINGS\ exists and returns it with a trailing backslash so
        ' callers append file names directly; a failed creation is ignored and the path is still
        ' returned.
        Dim NewSett As New psm_Kernel.Settings
        Dim AppPath As String = _sys_GetAppPathWork(True) & "\SETTINGS\"
        If Not System.IO.Directory.Exists(AppPath) Then
            Try
                System.IO.Directory.CreateDirectory(AppPath)
            Catch ex As Exception
            End Try
        End If
        Return AppPath
    End Function

    ''' <summary>
    ''' Reads only the first line of SETTINGS\def_stt.txt, an alternative settings file path. An
    ''' empty file yields Nothing, which VB's = operator treats as equal to "", so sys_Load_Settings
    ''' still falls back to the default file; a missing file returns "".
    ''' </summary>
    Public Shared Function Get_Def_Path_Settings()
        Try
            Dim AppPath As String = _sys_GetAppPathWork(True) & "\SETTINGS\"
            Dim defPathtxt As String = AppPath & "def_stt.txt"
            Dim str As String = System.IO.File.ReadLines(defPathtxt).ElementAtOrDefault(0)
            Return str

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Загрузить файл настроек
    ''' </summary>
    Public Shared Function sys_Load_Settings(a As String) As psm_Kernel.Settings
        ' Picks the settings file named in def_stt.txt or SETTINGS\psm_stt.xml and deserializes it
        ' from code page 1251. On any read or parse failure, the fresh Settings object carrying
        ' the chosen file name is returned instead; on success the deserialized object replaces
        ' it, and its file name is not set here.
        Dim AppPath As String
        Dim NewSett As New psm_Kernel.Settings
        AppPath = CreatePathSett()
        If Not AppPath = "" Then
            Dim sstfn As String = Get_Def_Path_Settings()
            If sstfn = "" Then
                NewSett._FileSttName = AppPath & "psm_stt.xml"
            Else
                NewSett._FileSttName = sstfn
            End If

            Try
                Dim xml As String =
System.IO.File.ReadAllText(NewSett.FileSttName, System.Text.Encoding.GetEncoding(1251))
                NewSett = psm_Kernel.Settings.FromXmlString(xml)
            Catch ex As Exception

            End Try
        End If
        Return NewSett
    End Function


    ''' <summary>
    ''' Loads every *.xml in the settings folder except psm_stt.xml (name compared
    ''' case-insensitively), stamping each result with its own file path; unreadable or unparsable
    ''' files are skipped, so the list may be shorter than the file count.
    ''' </summary>
    Public Shared Function sys_Load_Settings_Other() As List(Of psm_Kernel.Settings)
        Dim dirPath As String = CreatePathSett()
        Dim allFiles As String() = System.IO.Directory.GetFiles(dirPath, "*.xml")
        Dim resSetts As New List(Of psm_Kernel.Settings)

        If dirPath = "" Then Return resSetts

        Dim otherStt As String = "psm_stt.xml".ToUpper
        For Each fn As String In allFiles
            Dim onlyName As String = System.IO.Path.GetFileName(fn)
            If onlyName.ToUpper <> otherStt Then
                Try
                    Dim xml As String =
                        System.IO.File.ReadAllText(fn, System.Text.Encoding.GetEncoding(1251))
                    Dim stt As psm_Kernel.Settings = psm_Kernel.Settings.FromXmlString(xml)
                    If Not stt Is Nothing Then
                        stt._FileSttName = fn
                        resSetts.Add(stt)
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        Return resSetts
    End Function

    ''' <summary>
    ''' Загрузить файл БД
    ''' </summary>
    Public Shared Function sys_Load_DB(ByVal fileName As String) As psm_db
        ' Returns an empty psm_db when the file cannot be read or parsed, so callers cannot tell a
        ' missing file from an empty database.
        Dim NewDB As New psm_db
        Try
            Dim xml As String =
              System.IO.File.ReadAllText(fileName, System.Text.Encoding.GetEncoding(1251))
            NewDB = psm_db.FromXmlString(xml)
        Catch ex As Exception
        End Try
        Return NewDB
    End Function

    ''' <summary>
    ''' Same pattern as sys_Load_DB: an empty Communics collection on any failure.
    ''' </summary>
    Public Shared Function sys_Load_ExComms(ByVal FileName As String) As psm_Kernel.Communics
        Dim resExComs As New psm_Kernel.Communics
        Try
            Dim xml As String =
              System.IO.File.ReadAllText(FileName, System.Text.Encoding.GetEncoding(1251))
            resExComs = psm_Kernel.Communics.FromXmlString(xml)
        Catch ex As Exception
        End Try
        Return resExComs
    End Function



    ''' <summary>
    ''' Загрузить статистику пользователей
    ''' </summary>
    Public Shared Function sys_Load_Statistic() As userStat.UserStatistic
        ' The per-user statistics path comes from the settings outside the Try, so settings must
        ' be loaded first. A missing or unparsable file yields a new statistic carrying the
        ' current user name, so Nothing is never returned.
        Dim AppPath As String = psm_Vars.psmSettings.GET_PATH_CURRENT_USER_FOR_STAT() & "\psm_stat.xml"
        Dim us As userStat.UserStatistic = Nothing
        Try

            Dim xml As String =
                    System.IO.File.ReadAllText(AppPath, System.Text.Encoding.GetEncoding(1251))
            us = psm_User.functions.FromXmlUseStat(xml)
        Catch ex As Exception
        End Try
        If us Is Nothing Then
            us = New userStat.UserStatistic
            us.UserName = psm_User.functions.sys_GetUser()
        End If

        Return us
    End Function


    ''' <summary>
    ''' Загрузить локальная библиотека сечений
    ''' </summary>
    Public Shared Function sys_Lib_Load() As psm_knl.Sec_Clsses.Libs
        Dim lb_ As New psm_knl.Sec_Clsses.Libs
        Try

            ' The file named by a default-constructed Libs is opened for reading first, so a
            ' missing or locked file fails here and reaches the message box; that message includes
            ' the exception text, and the default Libs is returned.
            Dim fs As New System.IO.FileStream(lb_.FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim xml As String =
                            System.IO.File.ReadAllText(lb_.FileName, System.Text.Encoding.GetEncoding(1251))
            lb_ = psm_knl.Sec_Clsses.Libs.FromXmlString(xml)
            If fs IsNot Nothing Then
                fs.Close()
            End If
        Catch ex As Exception
            psm_Msg_Box("Ошибка загрузки файла библиотеки сечений. " & vbCr & "Описание ошибки " & vbNewLine & ex.Message, vbOKOnly, "ПС Профиль")
        End Try
        Return lb_

    End Function

    ''' <summary>
    ''' Загрузить локальная библиотека сечений, при определенным fileName
    ''' </summary>
    Public Shared Function sys_Lib_Load(ByVal FileName As String) As psm_knl.Sec_Clsses.Libs
        ' Explicit-path overload: failures are silent and return the default Libs.
        Dim lb_ As New psm_knl.Sec_Clsses.Libs
        Try

            Dim xml As String =
                            System.IO.File.ReadAllText(FileName, System.Text.Encoding.GetEncoding(1251))
            lb_ = psm_knl.Sec_Clsses.Libs.FromXmlString(xml)


        Catch ex As Exception
        End Try
        Return lb_

    End Function

    ''' <summary>
    ''' Загрузить локальная библиотека сечений, при определенным fileName
    ''' </summary>
    Public Shared Function sys_Lib_Load_remote() As psm_knl.Sec_Clsses.Libs
        ' Reads from the fileNameRemote path of a default-constructed Libs; failures are silent
        ' and return that default object.
        Dim lb_ As New psm_knl.Sec_Clsses.Libs
        Try
            Dim xml As String =
                    System.IO.File.ReadAllText(lb_.fileNameRemote, System.Text.Encoding.GetEncoding(1251))
            lb_ = psm_knl.Sec_Clsses.Libs.FromXmlString(xml)
        Catch ex As Exception
        End Try
        Return lb_

    End Function
    ''' <summary>
    ''' Builds ROOT_PUBLIC_SERVER\&lt;order&gt;\&lt;OrgID&gt;\&lt;plan GUID&gt; with no checks;
    ''' sys_SetPublicPath builds the same path but returns "" for an unselected order or an empty
    ''' GUID.
    ''' </summary>
    Public Shared Function GET_FOLDER_FILE_CONTAINER(ZakName As String) As String

        Dim GUID As String = psm_acad_Global.ObjAcfNet.GET_GUID_FILE_PLAN
        Return psmSettings.ROOT_PUBLIC_SERVER & "\" & ZakName & "\" & Global.psm_sys.OrgID.ToString & "\" & GUID

    End Function

    ''' <summary>
    ''' Returns "" when the order name contains "НЕ ВЫБРАН" after upper-casing, when the current
    ''' plan has no GUID, or on any error; ActiveDWGName does not affect the result.
    ''' </summary>
    Public Shared Function sys_SetPublicPath(ByVal ZakName As String, ByVal ActiveDWGName As String) As String
        Try
            If ZakName.ToUpper.IndexOf("НЕ ВЫБРАН") = -1 Then
                Dim GUID As String = psm_acad_Global.ObjAcfNet.GET_GUID_FILE_PLAN
                If GUID = "" Then
                    Return ""
                Else
                    Return psm_Vars.psmSettings.ROOT_PUBLIC_SERVER & "\" & ZakName & "\" & Global.psm_sys.OrgID.ToString & "\" & GUID
                End If

            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Registers Register_Data_Unit as a line of Info.txt in
    ''' ROOT_PUBLIC_SERVER\&lt;order&gt;\&lt;OrgID&gt;\. An existing file is scanned line by line
    ''' and the value is appended only if no whole line matches it ignoring case; appending starts
    ''' with a newline, so the file never ends with one. A missing file is created, together with
    ''' its folder, unless the path contains "НЕ ВЫБРАН". I/O errors propagate to the caller.
    ''' </summary>
    Public Shared Sub Save_Info_File_plan(ByVal Register_Data_Unit As String, ByVal ZakName As String)

        If ZakName = "" Then Exit Sub
        Dim AppPath As String = psm_Vars.psmSettings.ROOT_PUBLIC_SERVER & "\" & ZakName & "\" & Global.psm_sys.OrgID.ToString & "\"
        Dim fn As String = AppPath & "Info.txt"
        If System.IO.File.Exists(fn) Then
            Dim sss As String() = System.IO.File.ReadAllLines(fn, System.Text.Encoding.GetEncoding(1251))
            For Each s_ As String In sss
                If s_.ToUpper = Register_Data_Unit.ToUpper Then
                    Return
                End If
            Next
            System.IO.File.AppendAllText(fn, vbNewLine & Register_Data_Unit, System.Text.Encoding.GetEncoding(1251))
        Else
            If AppPath.ToUpper.IndexOf("НЕ ВЫБРАН") = -1 Then
                If Not System.IO.Directory.Exists(AppPath) Then
                    System.IO.Directory.CreateDirectory(AppPath)
                End If
                If System.IO.Directory.Exists(AppPath) Then
                    System.IO.File.WriteAllText(fn, Register_Data_Unit, System.Text.Encoding.GetEncoding(1251))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' folder must end with a separator because "Info.txt" is appended directly. Each line
    ''' contributes only its text before the first tab, and the HashSet uses the default
    ''' case-sensitive comparer, so duplicates differing only in case both stay even though
    ''' Save_Info_File_plan compares ignoring case. A missing or unreadable file returns Nothing.
    ''' </summary>
    Public Shared Function Load_Info_File_plan(ByVal folder As String) As HashSet(Of String)
        Dim AppPath As String = folder
        Dim fn As String = AppPath & "Info.txt"
        Dim pp As String() = Nothing
        If System.IO.File.Exists(fn) Then
            Try
                pp = System.IO.File.ReadAllLines(fn, System.Text.Encoding.GetEncoding(1251))
            Catch ex As Exception
            End Try
        End If
        If pp Is Nothing Then Return Nothing
        Dim res As New HashSet(Of String)
        For Each s As String In pp

            res.Add(s.Split(vbTab)(0))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Загрузить кешированный план (не открвт для доступа)
    ''' </summary>
    Public Shared Function psm_Server_Solution_load(ByVal fileName As String, ByVal asPSL As Boolean) As psm_Kernel.Trassa
        Dim NewT As New psm_Kernel.Trassa
        Try
            Dim xml As String =
                    System.IO.File.ReadAllText(fileName, System.Text.Encoding.GetEncoding(1251))
            ' A name containing ".PSL" in any case is treated as compressed and passed through
            ' GZipCompress in Decompress mode before parsing.
            Dim compress As Boolean = fileName.ToUpper.IndexOf(".PSL") <> -1
            If compress Then
                xml = xml.GZipCompress(IO.Compression.CompressionMode.Decompress, System.Text.Encoding.GetEncoding(1251))
                NewT = NewT.FromXmlString(xml)
                If NewT IsNot Nothing Then
                    ' After a successful load of the .PSL, a sibling file with the same name and
                    ' .XML extension is deleted; the text comparison makes "plan.psl" map to
                    ' "plan.XML".
                    Dim fnxml As String = Replace(fileName, ".PSL", ".XML", Compare:=CompareMethod.Text)
                    If System.IO.File.Exists(fnxml) Then
                        System.IO.File.Delete(fnxml)
                    End If
                End If
            Else
                NewT = NewT.FromXmlString(xml)
                xml = xml.GZipCompress(IO.Compression.CompressionMode.Compress, System.Text.Encoding.GetEncoding(1251))
                Dim fnPSL As String = Replace(fileName, ".XML", ".PSL", Compare:=CompareMethod.Text)
                ' A plain XML plan is stored again beside itself as ".PSL"; the XML file is not
                ' removed here. Any failure returns Nothing.
                NewT.SaveXML(fnPSL, True)
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return NewT
    End Function

    ''' <summary>
    ''' Mode 0 tests containment (the string gets shorter when SubStr is removed), 1 prefix, 2
    ''' suffix, 3 equality, 4 equality after trimming Str only; any other mode returns False. Both
    ''' strings are upper-cased by default, so matching ignores case. Nothing in either argument
    ''' returns False, and a suffix test with SubStr longer than Str makes Mid throw, which also
    ''' returns False.
    ''' </summary>
    Public Shared Function Str_FindSubStr(ByVal Str As String, ByVal SubStr As String, Optional modeUp As Boolean = True, Optional modeFnd As Int32 = 0) As Boolean
        If Str Is Nothing Or SubStr Is Nothing Then Return False
        If modeUp Then
            Str = UCase(Str)
            SubStr = UCase(SubStr)
        End If
        Try

            If modeFnd = 0 Then
                Return Str.Length > Replace(Str, SubStr, "").Length
            ElseIf modeFnd = 1 Then
                Return Mid(Str, 1, SubStr.Length) = SubStr
            ElseIf modeFnd = 2 Then
                Return Mid(Str, Str.Length - SubStr.Length + 1, SubStr.Length) = SubStr
            ElseIf modeFnd = 3 Then
                Return Str = SubStr
            ElseIf modeFnd = 4 Then
                Return Trim(Str) = SubStr
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For a circle of radius R and chord length AB, returns half the chord and the distance from
    ''' the centre to the chord: R=5, AB=8 gives (4, 3). A chord longer than 2R makes Sqrt return
    ''' NaN.
    ''' </summary>
    Public Function GetDxDyByLenHorda(ByVal R As Double, ByVal AB As Double) As psm_Kernel.piket
        Dim ii As New psm_Kernel.piket(AB / 2, Math.Sqrt(R * R - (AB / 2) * (AB / 2)))
        Return ii
    End Function
    ''' <summary>
    ''' Returns R times atan(y/x) of the pair above: R=5, AB=8 gives atan(3/4) ≈ 0.6435, so about
    ''' 3.2175. Instance method, with an Object result since no type is declared.
    ''' </summary>
    Public Function GetLenArcByHorda(ByVal R As Double, ByVal AB As Double)
        Dim piket_ As psm_Kernel.piket = GetDxDyByLenHorda(R, AB)
        Try
            Dim alf As Double = Math.Atan(piket_.y / piket_.x)
            Return R * alf
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Splits a length ALen along a slope given in percent: with k = procent/100, x = ALen/√(k²+1)
    ''' and y = ALen·k/√(k²+1). Example: 50% and 10 gives x ≈ 8.944, y ≈ 4.472. y comes from a
    ''' square root, so a negative slope still gives a positive y.
    ''' </summary>
    Public Shared Function GetDxDyByProcentUklon(ByVal procent As Double, ByVal ALen As Double) As psm_Kernel.piket
        Dim ProcentVal As Double = procent / 100
        Dim x As Double = Math.Sqrt((ALen * ALen) / (ProcentVal * ProcentVal + 1))
        Dim y As Double = Math.Sqrt(ALen * ALen - x * x)

        Dim ii As New psm_Kernel.piket(x, y)
        Return ii
    End Function


    Public Shared Function str_GetS(ByVal str As String, ByRef s As psm_Kernel.descrS, ByVal ErrMsg As String) As Boolean
        'поиск 
        '273
        'd=273 или d=273x16


        str = Replace(str, "х", "x")
        ' Spaces around "=" are removed so the "d=" test and Replace below match "d =" as well;
        ' the earlier Replace turns a look-alike letter х into the Latin x used as the separator.
        str = Replace(str, "d =", "d=")
        Dim x As Double = 0
        Dim y As Double = 0
        Dim k As Integer = 1
        ' With "d=", text of the form "N x D" reads N as the pipe count and D (through str_GetN,
        ' in mm) as a square size in metres: "d=2x273" gives tCount 2 and Size (0.273, 0.273).
        ' Without an "x", Split(...)(1) throws and the inner Catch reads the whole text as one
        ' diameter.
        If Str_FindSubStr(str, "d=") Then
            str = Trim(Replace(str, "d=", ""))
            Try
                'в строке выражение x - ищем 273х16
                Try

                    x = Trim(str.Split("x")(0))
                    y = Global.psm_sys.str_GetN(str.Split("x")(1)) / 1000
                    s.Size = New psm_Kernel.piket(y, y)
                    s.tCount = CInt(_CDBL(x))
                Catch ex As Exception
                    'внутр диаметр
                    x = Global.psm_sys.str_GetN(str) / 1000
                    s.Size = New psm_Kernel.piket(x, x)
                End Try


            Catch ex As Exception
            End Try
        Else
            ' Without "d=", "W x H" in millimetres becomes a rectangular size in metres: "600x400"
            ' → (0.6, 0.4); anything else leaves Size unchanged.
            Try
                x = Trim(str.Split("x")(0)) / 1000
                y = Trim(str.Split("x")(1)) / 1000
                s.Size = New psm_Kernel.piket(x, y)
            Catch ex As Exception
            End Try
        End If


        ' Fallback only when no size is set yet: every digit in the text is concatenated and read
        ' as millimetres, e.g. "Ду 150 мм" → 0.15 × 0.15. If s already carried a Size on entry,
        ' this is skipped and True is returned even when nothing was parsed.
        If s.Size Is Nothing Then
            Dim STR_W As String = ""
            Dim STR_N As String = ""
            For i = 1 To str.Length Step 1
                Dim sTmp As String = Mid(str, i, 1)
                If IsNumeric(sTmp) Then
                    STR_N = STR_N & sTmp
                Else
                    STR_W = STR_W & sTmp
                End If
            Next

            If IsNumeric(STR_N) Then
                s.Size = New psm_Kernel.piket(CDbl(STR_N) / 1000, CDbl(STR_N) / 1000)
            End If
        End If

        If ErrMsg <> "" And s.Size Is Nothing Then psm_Msg_Box(ErrMsg)

        Return Not (s.Size Is Nothing)
    End Function


    ''' <summary>
    ''' Returns the first delimiter that splits str into exactly two pieces, or "-" when none does.
    ''' Example with {"-", " ", "  "}: "12,50-13,10" → "-", "12,50 13,10" → " ". A text with no
    ''' delimiter gets "-", which still yields a single piece.
    ''' </summary>
    Public Shared Function SplitVariant(ByVal str As String, ByVal arrdecim As String()) As String

        For i = 0 To arrdecim.Length - 1 Step 1
            Dim res() As String = str.Split(arrdecim(i))
            If res IsNot Nothing Then
                If res.Length = 2 Then
                    Return arrdecim(i)
                End If
            End If
        Next
        Return "-"
    End Function

    ''' <summary>
    ''' Only the first two pieces are used, as H1 and H2; further pieces are ignored, and a piece
    ''' that Str_GetPiketH cannot read leaves that level unchanged, so callers clear p.H1 and p.H2
    ''' first (see str_GetH).
    ''' </summary>
    Public Shared Sub Str_GetPikets(ByVal Str As String, ByRef p As psm_Kernel.piket)
        Str = Trim(Str)
        Dim arr() As String = {"-", " ", "  "}
        Dim dec As String = SplitVariant(Str, arr)
        Dim res() As String = Str.Split(dec)
        Try


            For i = 0 To res.Length - 1 Step 1
                Dim d As psm_Kernel.descrH
                d = Str_GetPiketH(res(i))
                If d IsNot Nothing And i = 0 Then p.H1 = d
                If d IsNot Nothing And i = 1 Then p.H2 = d
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' попытка определить пикет в строке
    ''' 0,20 - черный грунт
    ''' 15,63 - от.тр. 1,2
    ''' -----------------
    ''' 15,63 - в.тр. (или 15,63-1м - в 1м от пков до тр) 1,2 
    ''' </summary>
    Public Shared Function Str_GetPiketH(ByVal str As String) As psm_Kernel.descrH
        ' Left-pads the text with zeros so that the first "," or "." sits at the fourth character:
        ' "5.20" → "005.20", "15.63" → "015.63". Only the first separator is considered, and one
        ' already at the fourth position or later is left as is.
        Dim s1 As String = ""
        'Конвертировать восстан
        For i = 1 To str.Length Step 1
            Dim c As String = Mid(str, i, 1)
            If c = "," Or c = "." Then
                If i = 2 Then
                    str = "00" & str
                    Exit For
                End If
                If i = 3 Then
                    str = "0" & str
                    Exit For
                End If
            End If
        Next


        ' The scan looks only for "."; up to three digits before it and two after are joined with
        ' "," for _CDBL. The description is the text after those two decimals up to the next
        ' digit, trimmed: "15.63 в.тр. 1.2" → 15.63 with "в.тр.". An empty description becomes "не
        ' опред.", and a "." not surrounded by digits makes the scan continue to the next one.
        For j = 0 To str.Length - 1 Step 1
            If str(j) = "." Then
                If j - 3 >= 0 Then
                    If IsNumeric(str(j - 3)) Then s1 = s1 & str(j - 3)
                    If IsNumeric(str(j - 2)) Then s1 = s1 & str(j - 2)
                    If IsNumeric(str(j - 1)) Then s1 = s1 & str(j - 1)
                End If
                s1 = s1 & ","

                ' Fewer than two characters after the "." means no decimals are taken, so "12."
                ' yields "012," before the numeric check.
                If j + 2 <= str.Length - 1 Then
                    If IsNumeric(str(j + 1)) Then s1 = s1 & str(j + 1)
                    If IsNumeric(str(j + 2)) Then s1 = s1 & str(j + 2)
                End If
                Dim js As Integer
                Dim s As String = ""
                For js = j + 3 To str.Length - 1 Step 1
                    If IsNumeric(str(js)) Then Exit For
                    s = s & str(js)
                Next
                s = Trim(s)
                If IsNumeric(s1) Then
                    If s <> "" Then
                        Return New psm_Kernel.descrH(_CDBL(s1), s)
                    Else
                        Return New psm_Kernel.descrH(_CDBL(s1), "не опред.")

                    End If
                End If
            End If
        Next
        Return Nothing
    End Function


    Public Shared Function str_GetH(ByVal str As String, ByRef p As psm_Kernel.piket, ByVal ErrMsg As String) As Boolean
        ' Both levels are cleared first so stale values from an earlier parse cannot make the
        ' check below succeed; one parsed level is enough for True.
        p.H1 = Nothing
        p.H2 = Nothing
        Str_GetPikets(str, p)
        If p.H1 IsNot Nothing Or p.H2 IsNot Nothing Then
            Return True
        Else
            If ErrMsg <> "" Then psm_Msg_Box(ErrMsg)
            Return False
        End If
    End Function


    ''' <summary>
    ''' Преобразовать %%D-->д и т.д. (процентдиаметр
    ''' </summary>
    Public Shared Function str_repl_pr(ByVal s As String) As String
        Dim res As String = s

retry:

        ' Replaces "%%" followed by three digits with the character whose code those digits form,
        ' e.g. "%%065" → "A". After each replacement the scan restarts from the beginning because
        ' the string has shrunk by four characters and the loop bounds no longer hold.
        For i = 1 To res.Length Step 1
            If Mid(res, i, 2) = "%%" Then
                Dim b As String = ""

                ' i is a 1-based Mid position, so res(i+1)…res(i+3) are the three characters right
                ' after "%%"; each digit is appended to b, building the code as text.
                Dim StrFnd As Boolean = str_isByte(res(i + 1), b) And str_isByte(res(i + 2), b) And str_isByte(res(i + 3), b)
                If StrFnd Then
                    ' CByte(b) reads the three collected digits as one number, and str_DelSubStr
                    ' replaces the five characters "%%ddd" with that character.
                    res = str_DelSubStr(res, i, 5, CByte(b))
                    GoTo retry
                End If
            End If
        Next

        Return res
    End Function
    ''' <summary>
    ''' Converts one character with CByte and appends its numeric value to code, which the caller
    ''' accumulates across calls; a non-digit throws inside CByte and returns False.
    ''' </summary>
    Public Shared Function str_isByte(ByVal s As String, ByRef code As String) As Boolean
        Try
            code = code & CByte(s)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces Count characters from the 1-based start with Chr(InsUCode). Example: "ab%%065c",
    ''' start 3, Count 5 → "ab" &amp; "A" &amp; "c" = "abAc".
    ''' </summary>
    Public Shared Function str_DelSubStr(ByVal s As String, ByVal start As Integer, ByVal Count As Integer, ByVal InsUCode As Byte) As String
        If start = 1 Then Return Chr(InsUCode) & Mid(s, Count + 1, Len(s) - Count)
        Return Mid(s, 1, start - 1) & Chr(InsUCode) & Mid(s, start + Count, s.Length - start - Count + 1)
    End Function

    ''' <summary>
    ''' Проверить и установить данные
    ''' </summary>
    ''' <param name="withAddChar">добавлено ввод 11/11 как 11,11</param>
    Public Shared Function StdVal_SetHval(ByVal sVal As String, ByRef setVal As Double, Optional ByVal withAddChar As Boolean = True, Optional OutMsg As Boolean = True) As Boolean
        ' Both "." and "," become ","; with withAddChar, "/", "ю" and "б" are also accepted as
        ' separators, so "11/11" reads as 11.11.
        sVal = Replace(sVal, ".", ",")
        If withAddChar Then
            sVal = Replace(sVal, "/", ",")
            sVal = Replace(sVal, "ю", ",") 'русская 1-2 буквы
            sVal = Replace(sVal, "б", ",")
        End If

        ' The first two passes collapse runs of up to four separators into one: ",,,," → ",," →
        ' ",". IsNumeric then decides; on failure setVal becomes HErrVAl() and a message is shown
        ' unless OutMsg is False.
        sVal = Replace(sVal, ",,", ",")
        sVal = Replace(sVal, ",,", ",")
        sVal = Replace(sVal, ",,,", ",")
        sVal = Replace(sVal, ",,,,", ",")
        If IsNumeric(sVal) Then
            setVal = _CDBL(sVal)
            Return True
        Else
            setVal = HErrVAl()
            If OutMsg Then
                psm_Msg_Box("Введённое значение не является числом.")
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts only numbers greater than or equal to zero; on False, setVal keeps its previous
    ''' value.
    ''' </summary>
    Public Shared Function StdVal_SetAbsNumeric(ByVal sVal As String, ByRef setVal As Double) As Boolean
        sVal = Replace(sVal, ".", ",")
        If IsNumeric(sVal) Then

            Dim s As Double = _CDBL(sVal)
            If s >= 0 Then
                setVal = s
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' An empty FormatVal gives Format's general number form.
    ''' </summary>
    Public Shared Function StdVal_ToString(ByVal Val As Double, Optional ByVal FormatVal As String = "") As String
        Return Format(Val, FormatVal)
    End Function


    ''' <summary>
    ''' Вернуть истинную отметку (с учётом указанной в отметке-тип расположения дна трубы
    ''' </summary>
    ''' <param name="GabaritH">габарит трубы в мм</param>
    Public Shared Function StdVal_HTruba(ByVal val As psm_Kernel.descrH, ByVal GabaritH As Integer, ByVal sStenka As Double) As Double
        ' GabaritH is in mm, so /2000 is half the height in metres; sStenka /1000 is the wall in
        ' metres. Checks run in order and the first substring match wins; an unmatched type
        ' returns 0. Example: H 100.50, gabarit 500, "в.тр." → 100.25; "лот." with wall 10 →
        ' 100.76.
        If Str_FindSubStr(val.type, "в.тр.") Then
            StdVal_HTruba = val.H - GabaritH / 2000
        ElseIf Str_FindSubStr(val.type, "об.тр.") Then
            StdVal_HTruba = val.H - sStenka / 1000 + GabaritH / 2000
        ElseIf Str_FindSubStr(val.type, "о.тр.") Then
            StdVal_HTruba = val.H
        ElseIf Str_FindSubStr(val.type, "лот.") Then
            StdVal_HTruba = val.H + sStenka / 1000 + GabaritH / 2000 ' верх!
        ElseIf Str_FindSubStr(val.type, "н.тр.") Then
            StdVal_HTruba = val.H + GabaritH / 2000 ' низ
        ElseIf Str_FindSubStr(val.type, "н.к.") Then
            StdVal_HTruba = val.H + GabaritH / 2000 ' низ
        ElseIf Str_FindSubStr(val.type, "в.к.") Then
            StdVal_HTruba = val.H - GabaritH / 2000
        End If
    End Function

    Public Shared Function CrossHIntervals(ByVal p1 As psm_Kernel.piket, p2 As psm_Kernel.piket, ByRef retDist As Double, ByRef HOut As Double) As Boolean

        ' Each pair of levels is reordered into a [min, max] interval so the overlap test does not
        ' depend on whether H1 or H2 is higher; all four H descriptors must be non-null.
        Dim p1_1 As New psm_Kernel.piket(0, 0, New psm_Kernel.descrH(Math.Min(p1.H1.H, p1.H2.H), "не определен"), New psm_Kernel.descrH(Math.Max(p1.H1.H, p1.H2.H), "не определен"), Nothing, Nothing)
        Dim p2_1 As New psm_Kernel.piket(0, 0, New psm_Kernel.descrH(Math.Min(p2.H1.H, p2.H2.H), "не определен"), New psm_Kernel.descrH(Math.Max(p2.H1.H, p2.H2.H), "не определен"), Nothing, Nothing)

        Dim cond1 As Boolean = p1_1.H1.H >= p2_1.H1.H And p1_1.H1.H <= p2_1.H2.H
        Dim cond2 As Boolean = p1_1.H2.H >= p2_1.H1.H And p1_1.H2.H <= p2_1.H2.H

        Dim cond3 As Boolean = p2_1.H1.H >= p1_1.H1.H And p2_1.H1.H <= p1_1.H2.H
        Dim cond4 As Boolean = p2_1.H2.H >= p1_1.H1.H And p2_1.H2.H <= p1_1.H2.H


        ' Intervals overlap when any endpoint of one lies inside the other, touching ends
        ' included: [10, 12] and [11, 15] overlap, and then retDist and HOut are left untouched.
        Dim Res As Boolean = cond1 Or cond2 Or cond3 Or cond4

        ' For separate intervals the distances use the original H1 and H2 order, and HOut depends
        ' on psm_Vars.ActiveTrassa, which must be set here. Example, not a block: p1 (10, 12), p2
        ' (14, 16) → dist1 6, dist2 2 → HOut 12 + 1 = 13, retDist 2.
        If Not Res Then
            Dim dist1 As Double = Math.Abs(p1.H1.H - p2.H2.H)
            Dim dist2 As Double = Math.Abs(p1.H2.H - p2.H1.H)
            If psm_Vars.ActiveTrassa.isBlockKabKanaliz Then
                If dist1 > dist2 Then
                    HOut = p1.H2.H - dist2 / 2
                Else
                    HOut = p2.H2.H - dist2 / 2
                End If
            Else
                If dist1 > dist2 Then
                    HOut = p1.H2.H + dist2 / 2
                Else
                    HOut = p2.H2.H + dist1 / 2
                End If
            End If

            retDist = Math.Min(dist1, dist2)
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Вернуть истинную отметку (с учётом указанной в отметке-тип расположения дна трубы
    ''' </summary>
    ''' <param name="GabaritH">габарит трубы в мм</param>
    Public Shared Function StdVal_HKanal(ByVal val As psm_Kernel.descrH, ByVal GabaritH As Integer, ByVal tk As Integer, ByVal tp As Integer) As Double
        ' Thicknesses tk and tp and GabaritH are in mm; unlike StdVal_HTruba, the full gabarit is
        ' used, and every type is shifted to the level an "н.к." mark gives directly. Example:
        ' 99.80 with "п.к." and tk 150 → 99.65. An unmatched type returns 0.
        If Str_FindSubStr(val.type, "н.щ.п.") Then
            StdVal_HKanal = val.H + tp / 1000
        ElseIf Str_FindSubStr(val.type, "н.б.п.") Then
            StdVal_HKanal = val.H + tp / 1000
        ElseIf Str_FindSubStr(val.type, "н.к.") Then
            StdVal_HKanal = val.H ' низ
        ElseIf Str_FindSubStr(val.type, "п.к.") Then
            StdVal_HKanal = val.H - tk / 1000
        ElseIf Str_FindSubStr(val.type, "в.к.") Then
            StdVal_HKanal = val.H - GabaritH / 1000
        End If
    End Function
    ''' <summary>
    ''' Вернуть истинную отметку (с учётом указанной в отметке-тип расположения дна трубы
    ''' </summary>
    ''' <param name="GabaritH">габарит трубы в мм</param>
    Public Shared Function SetVal_Original_Kanal(ByVal Originalval As psm_Kernel.descrH, ByVal stdHVal As Double, ByVal GabaritH As Integer, ByVal tk As Integer, ByVal tp As Integer) As Double

        ' Inverse of StdVal_HKanal for the same type, so a round trip restores the mark: 99.65
        ' with "п.к." and tk 150 → 99.80. An unmatched type returns 0.
        If Str_FindSubStr(Originalval.type, "н.щ.п.") Then
            SetVal_Original_Kanal = stdHVal - tp / 1000
        ElseIf Str_FindSubStr(Originalval.type, "н.б.п.") Then
            SetVal_Original_Kanal = stdHVal - tp / 1000
        ElseIf Str_FindSubStr(Originalval.type, "н.к.") Then
            SetVal_Original_Kanal = stdHVal ' низ
        ElseIf Str_FindSubStr(Originalval.type, "п.к.") Then
            SetVal_Original_Kanal = stdHVal + tk / 1000
        ElseIf Str_FindSubStr(Originalval.type, "в.к.") Then
            SetVal_Original_Kanal = stdHVal + GabaritH / 1000
        End If
    End Function

    Public Shared Function Str_find_Key_Shapka(ByVal txt As String, ByRef retKey As String, ByRef retH As Double) As Boolean
        ' Text without ":" is used whole as the key; with ":", the part before it is the key and
        ' the part after is parsed as the level.
        retKey = txt
        If Str_FindSubStr(txt, ":") Then
            Try

                retKey = txt.Split(":")(0)
                Dim s As String = txt.Split(":")(1)

                Dim decSep As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                ' Both "," and "." are mapped to the current culture's decimal separator before
                ' CDbl, so "Отметка:12.5" and "Отметка:12,5" both give 12.5. A parse failure
                ' leaves retH unchanged, while retKey may already be set.
                Dim res As String = s.Replace(",", decSep).Replace(".", decSep)
                retH = CDbl(res)
            Catch ex As Exception
            End Try
        End If
        Dim fnd As Boolean
        ' The key counts as known only when it equals one of psm_constants.SH_KEY, ignoring case
        ' (mode 3).
        For i = 0 To psm_constants.SH_KEY.Length - 1 Step 1
            If Str_FindSubStr(psm_constants.SH_KEY(i), retKey, True, 3) Then
                fnd = True
                Exit For
            End If
        Next
        Return fnd
    End Function
    Public Shared Function SetCodeForSelectorH(ByVal Htype As String) As String

        ' Matching is by substring in the order below, so the first listed type contained in Htype
        ' decides; unknown types return Nothing. Several types share a code, and SetPiketHByCode
        ' maps each code back to only one of them, so "л.к." → "4" → "п.к.".
        Htype = Trim(Htype)
        If Str_FindSubStr(Htype, "в.к.") Then
            Return "0 or 1"
        ElseIf Str_FindSubStr(Htype, "в.тр.") Then
            Return "0 or 1"
        ElseIf Str_FindSubStr(Htype, "о.тр.") Then
            Return "2"
        ElseIf Str_FindSubStr(Htype, "лот.") Then
            Return "7 or 3"
        ElseIf Str_FindSubStr(Htype, "н.тр.") Then
            Return "3 or 5"
        ElseIf Str_FindSubStr(Htype, "н.к.") Then
            Return "3 or 5"
        ElseIf Str_FindSubStr(Htype, "п.к.") Then
            Return "4"
        ElseIf Str_FindSubStr(Htype, "л.к.") Then
            Return "4"
        ElseIf Str_FindSubStr(Htype, "в.щ.п.") Then
            Return "3 or 5"
        ElseIf Str_FindSubStr(Htype, "в.б.п.") Then
            Return "3 or 5"
        ElseIf Str_FindSubStr(Htype, "н.щ.п.") Then
            Return "6"
        ElseIf Str_FindSubStr(Htype, "н.б.п.") Then
            Return "6"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Codes "0" to "7" map to one type text each; any other text, including combined forms such as
    ''' "0 or 1", returns "".
    ''' </summary>
    Public Shared Function SetPiketHByCode(ByVal CodeH As String) As String
        If CodeH = "0" Then
            Return "в.к."
        ElseIf CodeH = "1" Then
            Return "в.тр."
        ElseIf CodeH = "2" Then
            Return "о.тр."
        ElseIf CodeH = "3" Then
            Return "н.тр."
        ElseIf CodeH = "4" Then
            Return "п.к."
        ElseIf CodeH = "5" Then
            Return "н.к."
        ElseIf CodeH = "6" Then
            Return "н.б.п."
        ElseIf CodeH = "7" Then
            Return "лот."
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' True only when the settings code page text contains "1257", the Windows Baltic code page;
    ''' missing settings give False.
    ''' </summary>
    Public Shared Function isLangLitva() As Boolean
        Dim litva As String = ""
        If psmSettings IsNot Nothing Then
            If psmSettings.CodePage.ToUpper.IndexOf("1257") <> -1 Then
                litva = "LITVA"
            End If
        End If
        Return litva = "LITVA"
    End Function

    Public Shared Function getTypesOtm(ByVal otm As psm_Kernel.Otmetka) As List(Of String)
        Dim isTruba As Boolean = False
        ' isTruba stays False if reading the communication's flags throws. isRect is tested first,
        ' so a rectangular communication gets the two-item list even when the mark is set for
        ' pipes only.
        Dim e As psm_Kernel.Communic = otm.Active_ExComm
        Try
            isTruba = e.isTruba Or otm.forOnlyTrub
        Catch ex As Exception
        End Try

        Dim islitva As Boolean = isLangLitva()
        ' The Lithuanian lists hold the same types in the same order, each passed through
        ' TypePiket_RUS_TO_LIT.
        If islitva Then
            If e.isRect Then
                Return New psm_Kernel.sValues(psm_constants.TypePiket_RUS_TO_LIT("в.к."),
                               psm_constants.TypePiket_RUS_TO_LIT("н.к.")).List
            ElseIf isTruba Then
                Return New psm_Kernel.sValues(psm_constants.TypePiket_RUS_TO_LIT("в.тр."),
                                              psm_constants.TypePiket_RUS_TO_LIT("о.тр."),
                                              psm_constants.TypePiket_RUS_TO_LIT("н.тр."),
                                              psm_constants.TypePiket_RUS_TO_LIT("лот.")
                                               ).List
            Else
                Return New psm_Kernel.sValues(psm_constants.TypePiket_RUS_TO_LIT("в.к."),
                                               psm_constants.TypePiket_RUS_TO_LIT("п.к."),
                                               psm_constants.TypePiket_RUS_TO_LIT("н.к."),
                                               psm_constants.TypePiket_RUS_TO_LIT("н.б.п.")
                                               ).List
            End If
        Else
            If e.isRect Then
                Return New psm_Kernel.sValues("в.к.",
                               "н.к.").List
            ElseIf isTruba Then
                Return New psm_Kernel.sValues("в.тр.",
                                              "о.тр.",
                                              "н.тр.",
                                              "лот."
                                               ).List
            Else
                Return New psm_Kernel.sValues("в.к.",
                                               "п.к.",
                                               "н.к.",
                                               "н.б.п."
                                               ).List
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns dist unchanged when settings are missing or the rounding mode is not recognised. For
    ''' "до 0.5 м." the fractional part is bucketed: below 0.25 down, below 0.75 to .5, otherwise
    ''' up, e.g. 12.3 → 12.5, 12.8 → 13, -0.2 → 0. The other modes use Math.Round, which rounds
    ''' halves to even by default.
    ''' </summary>
    Public Shared Function NUM_ROUND_TYPE(ByVal dist As Double) As Double
        If psmSettings Is Nothing Then Return dist
        If psm_Vars.psmSettings.Oforml_RND = "до 0.5 м." Then
            Dim i As Int32 = Math.Floor(dist)
            Dim d As Double = dist - i
            If d < 0.25 Then Return i
            If d >= 0.25 And d < 0.75 Then Return i + 0.5
            If d >= 0.75 Then Return i + 1
        ElseIf psm_Vars.psmSettings.Oforml_RND = "до 0.1 м." Then
            Dim dd As Double = Math.Round(dist, 1)
            Return dd
        ElseIf psm_Vars.psmSettings.Oforml_RND = "до 0.01 м." Then
            Dim dd As Double = Math.Round(dist, 2)
            Return dd
        Else
            Return dist
        End If

    End Function

    Public Shared Function sys_msgWarnYesNo(ByVal Text As String) As Boolean
        ' Defaults to No (second button) and shows on the default desktop; True only when the user
        ' picks Yes.
        Dim dlg As DialogResult = MessageBox.Show(Text, "Профиль", System.Windows.Forms.MessageBoxButtons.YesNo,
                               MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2,
                                                   MessageBoxOptions.DefaultDesktopOnly, False)
        Return dlg = Windows.Forms.DialogResult.Yes
    End Function

    ''' <summary>
    ''' определение угла
    ''' </summary>
    Public Shared Function arg(ByVal p1 As psm_Kernel.piket, ByVal p2 As psm_Kernel.piket, ByVal p3 As psm_Kernel.piket) As Double
        ' With a = |p1p2|, b = |p2p3| and c = |p1p3|, returns (c² − a² − b²)/(2ab), the negated
        ' cosine of the angle at p2 by the law of cosines. Example: p1 (1,0), p2 (0,0), p3 (0,1) →
        ' 0; p3 (−1,0) → 1. Coincident points give NaN or Infinity, since Double division does not
        ' throw.
        Dim lenP1P2 As Double = Math.Sqrt((p1.x - p2.x) * (p1.x - p2.x) + (p1.y - p2.y) * (p1.y - p2.y))
        Dim lenP2P3 As Double = Math.Sqrt((p2.x - p3.x) * (p2.x - p3.x) + (p2.y - p3.y) * (p2.y - p3.y))
        Dim lenP1P3 As Double = Math.Sqrt((p1.x - p3.x) * (p1.x - p3.x) + (p1.y - p3.y) * (p1.y - p3.y))
        Try
            Dim res As Double = (lenP1P3 * lenP1P3 - lenP1P2 * lenP1P2 - lenP2P3 * lenP2P3) / (2 * lenP1P2 * lenP2P3)
            Return res
        Catch ex As Exception
            Return 0.0
        End Try
    End Function
    ''' <summary>
    ''' Uses acos(x) = π/2 − atan(x/√(1−x²)): x = 0 → π/2, x = 0.5 → π/3, x = −1 → π through
    ''' atan(−∞). Values that round to 1 at four decimals return 0 to avoid dividing by zero, and
    ''' |x| &gt; 1 gives NaN.
    ''' </summary>
    Public Shared Function ArcCos(ByVal x As Double) As Double
        Dim cos As Double = 1
        On Error Resume Next
        If Math.Round(x, 4) = cos Then
            ArcCos = 0
        Else
            ArcCos = System.Math.PI / 2 - System.Math.Atan(x / Math.Sqrt(-x * x + 1))
        End If
    End Function


    ''' <summary>
    ''' Получить текущую дату и время скомпанованное для имени файла
    ''' </summary>
    Public Shared Function CURR_TIME_FOR_FILENAME() As String
        Dim r As DateTime = Now
        ' Year, then two-digit month, day, hour (24-hour), minute and second, then three-digit
        ' milliseconds, joined by underscores; fixed widths make names sort chronologically as
        ' text.
        Return r.Year.ToString & "_" & String.Format("{0:00}", r.Month) & "_" & String.Format("{0:00}", r.Day) & "_" & String.Format("{0:00}", r.Hour) & "_" & String.Format("{0:00}", r.Minute) & "_" & String.Format("{0:00}", r.Second) & "_" & String.Format("{0:000}", r.Millisecond)
    End Function

    ''' <summary>
    ''' Путь к папке пользователя на сервере
    ''' </summary>
    Public Shared Function GET_MY_ZAKAZ_FOLDER() As String
        ' ROOT_PUBLIC_SERVER\<current order>\<user name>; settings must be loaded.
        Return psm_Vars.psmSettings.ROOT_PUBLIC_SERVER & "\" & psm_Vars.CURR_PLAN_ZAKAZ & "\" & psm_User.functions.sys_GetUser
    End Function

    Public Shared Function GET_ZAKAZ_ROOT() As String
        ' Same root without the user part, ending in "\".
        Return psm_Vars.psmSettings.ROOT_PUBLIC_SERVER & "\" & psm_Vars.CURR_PLAN_ZAKAZ & "\"
    End Function

    ''' <summary>
    ''' Получить все папки пользователей
    ''' </summary>
    Public Shared Function GET_ALL_USER_FOLDERS() As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        ' Returns the full paths of the immediate subfolders of the order root, or Nothing when
        ' the root is missing or unreadable.
        Dim pa As String = psm_function_system.GET_ZAKAZ_ROOT
        Try
            Dim ss As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = FileIO.FileSystem.GetDirectories(pa)
            Return ss

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Вернуть спецификацию диаметров автоматически
    ''' </summary>
    Public Shared Function Auto_default_SpecifDiametrs(ByVal diams As String, ByVal delim As String) As String
        ' Counts how often each diameter occurs and formats "d=" groups. Example: "100;100;50"
        ' with ";" → "d=2x100+50". counter is passed ByRef and loses each counted diameter, so the
        ' repeated "100" counts 0 the second time and is skipped. A result of exactly "0" and any
        ' failure, including an empty list (Replace with an empty value, or Mid with length −1,
        ' throws), return "".
        Try
            Dim counter As String = diams & delim
            Dim spe() As String = diams.Split(delim)
            Dim res As String = ""
            For i = 0 To spe.Length - 1 Step 1
                Dim koldia As Integer = Str_GetCountDia(counter, spe(i), delim)
                If koldia > 0 Then
                    If koldia = 1 Then
                        res = res & spe(i) & "+"
                    Else
                        res = res & koldia & "x" & spe(i) & "+"
                    End If
                End If
            Next
            res = Mid(res, 1, res.Length - 1)
            If res = "0" Then Return ""
            res = "d=" & res
            Return res
        Catch ex As Exception
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Counts dia by how much removing it shortens sdiams: "100;100;50;" minus "100" loses 6
    ''' characters, 6/3 = 2. sdiams is rewritten with every occurrence of dia removed, which the
    ''' caller relies on to skip repeats.
    ''' </summary>
    Public Shared Function Str_GetCountDia(ByRef sdiams As String, ByVal dia As String, ByVal delim As String) As Integer

        Try

            Dim StrLen1 As Int32 = sdiams.Length
            Dim clearStr As String = sdiams.Replace(dia, "")
            Dim StrLen2 As Int32 = clearStr.Length
            sdiams = sdiams.Replace(delim & delim, delim)
            Dim kolSimv As Int32 = StrLen1 - StrLen2
            sdiams = sdiams.Replace(dia, "")


            Return kolSimv / dia.Length
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Вернуть спецификацию диаметров автоматически
    ''' </summary>
    Public Shared Function Auto_default_SpecifDiametrs_001(ByVal diams As String, ByVal delim As String) As String
        ' Same counting as Auto_default_SpecifDiametrs, but the result is prefixed with "∅"
        ' instead of "d=".
        Try
            Dim counter As String = diams & delim
            Dim spe() As String = diams.Split(delim)
            Dim res As String = ""
            For i = 0 To spe.Length - 1 Step 1
                Dim koldia As Integer = Str_GetCountDia(counter, spe(i), delim)
                If koldia > 0 Then
                    If koldia = 1 Then
                        res = res & spe(i) & "+"
                    Else
                        res = res & koldia & "x" & spe(i) & "+"
                    End If
                End If
            Next
            res = Mid(res, 1, res.Length - 1)
            If res = "0" Then Return ""
            res = "∅" & res
            Return res
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reconfigures and returns the single shared psm_Vars.global_BlackPen, so each call changes
    ''' the color and width of every pen reference obtained earlier; the caller must not dispose it.
    ''' </summary>
    Public Shared Function SetPen(ByVal c As Color, ByVal w As Single) As Pen
        psm_Vars.global_BlackPen.Color = c
        psm_Vars.global_BlackPen.Width = w
        Return psm_Vars.global_BlackPen
    End Function
    ''' <summary>
    ''' Any exception from Dispose, such as a Nothing pen or a shared system pen from Fore_BW_Pen,
    ''' is counted in ErrDeletePensCount instead of being thrown.
    ''' </summary>
    Public Shared Sub _DisposePen(ByRef p As Pen)
        Try
            p.Dispose()
        Catch ex As Exception
            psm_Vars.ErrDeletePensCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Zeroes the four pen counters that _DisposePen and _IncVar maintain.
    ''' </summary>
    Public Shared Sub ResetCountTest()
        psm_Vars.DeletePensCount = 0
        psm_Vars.CreatePensCount = 0
        psm_Vars.ErrDeletePensCount = 0
        psm_Vars.CallDeletePensCount = 0
    End Sub
    ''' <summary>
    ''' Increments the counter only when settings psmTest is 1; if settings are missing, the
    ''' exception is ignored and var is left unchanged.
    ''' </summary>
    Public Shared Sub _IncVar(ByRef var As Int32)
        Dim b As Boolean = False
        Try
            If psm_Vars.psmSettings.psmTest = 1 Then var = var + 1
        Catch ex As Exception
        End Try

    End Sub
    Public Shared Function get_psm_ac_Name(ByVal CAD_SUFF As String) As String
        ' The default psm_<suffix>.dll sits in the assembly's own folder (path not stripped),
        ' while the version file is read from the stripped work folder.
        Dim fileName As String = _sys_GetAppPathWork(False) & "\psm_" & CAD_SUFF & ".dll"
        Dim fileNameDef As String = fileName
        Try
            Dim loadXMFN As String = _sys_GetAppPathWork(True) & "\AC_LOADER\ac_load_ver.txt"
            Dim v_mess As String = FileIO.FileSystem.ReadAllText(loadXMFN)
            Try
                ' Only the text before the first carriage return is used, and Trim drops spaces
                ' around it; a non-empty value v selects psm_<suffix>_<v>.dll. If that file is
                ' missing, a message is shown and Nothing is returned. A missing or unreadable
                ' version file returns the default name.
                Dim pps As String() = v_mess.Split(Chr(13))
                v_mess = pps(0)
            Catch ex As Exception
            End Try
            v_mess = Trim(v_mess)
            If v_mess <> "" Then
                fileName = _sys_GetAppPathWork(False) & "\psm_" & CAD_SUFF & "_" & v_mess & ".dll"
                If FileIO.FileSystem.FileExists(fileName) Then
                    Return fileName
                Else
                    If FileIO.FileSystem.FileExists(fileName) Then
                        Return fileName
                    Else
                        psm_Msg_Box("файл " & fileName & vbNewLine & " не найден.", MsgBoxStyle.Critical)
                        Return Nothing
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return fileNameDef
    End Function

    ''' <summary>
    ''' 1-сверху
    ''' 0-на линии
    ''' -1-снизу
    ''' </summary>
    Public Shared Function PntStatus1(ByVal LP1 As psm_Kernel.piket, ByVal LP2 As psm_Kernel.piket, ByVal P As psm_Kernel.piket) As Int32
        ' z is the cross product of LP1→LP2 and LP1→P: positive when P lies to the left of the
        ' direction LP1→LP2. Rounding to one decimal makes |z| < 0.05 count as on the line; since
        ' z equals the segment length times the distance, the tolerance shrinks as the segment
        ' grows. Example: (0,0)→(10,0) with P (3,2) → z 20 → 1.
        Dim z As Double = (LP2.x - LP1.x) * (P.y - LP1.y) - (LP2.y - LP1.y) * (P.x - LP1.x)
        If Math.Round(z, 1) > 0 Then Return 1
        If Math.Round(z, 1) < 0 Then Return -1
        Return 0
    End Function

    Public Shared Function acad_convert_color(ByVal acadColor As Int32) As Color
        ' Maps integer color indices to Drawing colors; several share one color (15, 16 and 24
        ' give Brown). Index 7 and any unlisted index fall back to Fore_BW_Color, so they follow
        ' the background setting, and 77 uses psm_Vars.PIC_INDICATE_COLOR.
        If acadColor = -1 Then Return Color.Black
        If acadColor = 1 Then Return Color.Red
        If acadColor = 2 Then Return Color.Yellow
        If acadColor = 3 Then Return Color.Lime
        If acadColor = 4 Then Return Color.FromArgb(0, 255, 255) 'Color.Aqua
        If acadColor = 5 Then Return Color.Blue
        If acadColor = 6 Then Return Color.FromArgb(255, 128, 255) 'Color.Magenta
        If acadColor = 7 Then Return Fore_BW_Color()
        If acadColor = 27 Then Return Color.SaddleBrown
        If acadColor = 16 Then Return Color.Brown
        If acadColor = 15 Then Return Color.Brown
        If acadColor = 24 Then Return Color.Brown
        If acadColor = 30 Then Return Color.Orange
        If acadColor = 40 Then Return Color.FromArgb(255, 191, 0)
        If acadColor = 8 Then Return Color.Gray
        If acadColor = 106 Then Return Color.DarkGreen
        If acadColor = 94 Then Return Color.DarkGreen
        If acadColor = 254 Then Return Color.Gray
        If acadColor = 77 Then Return CType(psm_Vars.PIC_INDICATE_COLOR, Drawing.Color)
        If acadColor = 14 Then Return Color.SandyBrown
        If acadColor = 255 Then Return Color.White
        Return Fore_BW_Color()
    End Function

End Class
