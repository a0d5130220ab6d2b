' Holds project data for a POS estimate on a route. It has general properties edited in a property
' grid, the characteristic points HarPnts and the sections UCHS built from them. POS_CALC turns
' each neighbouring pair of points into one posUchastok, so HarPnts must be filled first.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.ComponentModel

Namespace psm_pos
<Serializable()>
Public Class posTrassa
    Inherits sys_filter_propertyBase
    Dim _posZak, _posTypeComm As String
    Dim _posKStren, _posPostSval, _posTimeSval As Double
    Dim _posAutor As String
    ''' <summary>
    ''' Filled by POS_CALC, which never clears it, so each call appends another set of sections.
    ''' </summary>
    Public UCHS As New List(Of posUchastok)
    Public Ords As piket
    Public HarPnts As New arrPikets
    Public AXE As piket
    Sub New()

    End Sub

    ''' <summary>
    ''' n points give n - 1 sections, e.g. 4 points give 3; with fewer than 2 points the loop does
    ''' not run.
    ''' </summary>
    Public Sub POS_CALC()
        Dim trsAxe As piket = psm_Vars.ActiveTrassa.ms
        With HarPnts
            Dim eKHVod As Double = 0
            For i As Integer = 0 To .Count - 2
                Dim p As New posUchastok()
                Dim up_prev As piket = .Item(i)
                Dim up_curr As piket = .Item(i + 1)
                ' ProfilAXE holds the point object from HarPnts itself, so setting base links that
                ' shared point to the next one.
                p.ProfilAXE = up_prev
                p.ProfilAXE.base = up_curr
                UCHS.Add(p)
            Next
        End With
    End Sub

    ''' <summary>
    ''' The leading space in " Общие" sorts this category ahead of the others in an alphabetically
    ''' sorted property grid.
    ''' </summary>
    <DisplayName("Составил")>
    <Description("ФИО исполнителя проекта ПОС")>
    <Category(" Общие")>
    Public Property posAutor As String
        Get
            Return _posAutor
        End Get
        Set(value As String)
            _posAutor = value
        End Set
    End Property

    <DisplayName("Шифр")>
    <Description("Шифр заказа")>
    <Category(" Общие")>
    Public Property posZakaz As String
        Get
            Return _posZak
        End Get
        Set(value As String)
            _posZak = value
        End Set
    End Property

    <DisplayName("Коммуникация")>
    <Description("Тип проектируемой коммуникации")>
    <Category(" Общие")>
    Public Property posTypeComm As String
        Get
            Return _posTypeComm
        End Get
        Set(value As String)
            _posTypeComm = value
        End Set
    End Property

    <DisplayName("Коэффициент стесненности")>
    <Description("Коэффициент стесненности")>
    <Category(" Общие")>
    Public Property posKStren As Double
        Get
            Return _posKStren
        End Get
        Set(value As Double)
            _posKStren = value
        End Set
    End Property

    <DisplayName("Пост. свалка, км.")>
    <Description("Расстояние до постоянной свалки, км.")>
    <Category(" Общие")>
    Public Property posPostSval As Double
        Get
            Return _posPostSval
        End Get
        Set(value As Double)
            _posPostSval = value
        End Set
    End Property

    ''' <summary>
    ''' A text property over a Double field. CDbl parses with the current culture and throws on
    ''' non-numeric text, which leaves the stored value unchanged.
    ''' </summary>
    <DisplayName("Врем. свалка км.")>
    <Description("Расстояние до временной свалки, км.")>
    <Category(" Общие")>
    Public Property posTimeSval As String
        Get
            Return CStr(_posTimeSval)
        End Get
        Set(value As String)
            _posTimeSval = CDbl(value)
        End Set
    End Property


End Class
End Namespace
