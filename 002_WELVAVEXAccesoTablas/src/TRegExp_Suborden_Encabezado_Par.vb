' Holds the header of one sub-order: company, branch, order and CC_ID ids, its total, a status id
' and status name, movement ids and three dates. Each property passes its value straight to its
' field. Initialize puts the record in a known state, with 1900-01-01 in every date instead of the
' Date default of 0001-01-01, and it also resets Padre_Id.
Imports System
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Suborden_Encabezado_Par

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Orden_Id As Integer
    Private _CC_ID As Integer
    Private _Suborden_Total As Double
    ''' <summary>
    ''' Status is kept twice, as the Estatus_Id code string and as the EstatusNombre text, and
    ''' nothing here keeps the two in step.
    ''' </summary>
    Private _Estatus_Id As String
    Private _Fec_Activar As Date
    Private _Fec_Despacho As Date
    Private _Mov_Bodega As Integer
    Private _Mov_Id As Integer
    Private _Fec_Imprime As Date
    Private _EstatusNombre As String


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property


    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(value As Integer)
            _Orden_Id = value
        End Set
    End Property


    Public Property CC_ID() As Integer
        Get
            Return _CC_ID
        End Get
        Set(value As Integer)
            _CC_ID = value
        End Set
    End Property


    Public Property Suborden_Total() As Double
        Get
            Return _Suborden_Total
        End Get
        Set(value As Double)
            _Suborden_Total = value
        End Set
    End Property


    Public Property Estatus_Id() As String
        Get
            Return _Estatus_Id
        End Get
        Set(value As String)
            _Estatus_Id = value
        End Set
    End Property


    Public Property Fec_Activar() As Date
        Get
            Return _Fec_Activar
        End Get
        Set(value As Date)
            _Fec_Activar = value
        End Set
    End Property


    Public Property Fec_Despacho() As Date
        Get
            Return _Fec_Despacho
        End Get
        Set(value As Date)
            _Fec_Despacho = value
        End Set
    End Property


    Public Property Mov_Bodega() As Integer
        Get
            Return _Mov_Bodega
        End Get
        Set(value As Integer)
            _Mov_Bodega = value
        End Set
    End Property


    Public Property Mov_Id() As Integer
        Get
            Return _Mov_Id
        End Get
        Set(value As Integer)
            _Mov_Id = value
        End Set
    End Property


    Public Property Fec_Imprime() As Date
        Get
            Return _Fec_Imprime
        End Get
        Set(value As Date)
            _Fec_Imprime = value
        End Set
    End Property


    Public Property EstatusNombre() As String
        Get
            Return _EstatusNombre
        End Get
        Set(value As String)
            _EstatusNombre = value
        End Set
    End Property


    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _CC_ID = 0
        _Suborden_Total = 0.0
        _Estatus_Id = ""
        ' A string is assigned to a Date field here, which relies on VB's implicit string-to-Date
        ' conversion and so on Option Strict being Off. The year-first form 1900/01/01 becomes 1
        ' January 1900.
        _Fec_Activar = ("1900/01/01")
        _Fec_Despacho = ("1900/01/01")
        _Mov_Bodega = 0
        _Mov_Id = 0
        _Fec_Imprime = ("1900/01/01")
        _EstatusNombre = ""
        ' VB gives the auto-implemented Padre_Id property declared below a hidden backing field
        ' named _Padre_Id, so this line resets that property even though no such field is written
        ' out.
        _Padre_Id = 0

    End Sub

    ''' <summary>The order this sub-order hangs from (a support order's parent).</summary>
    Public Property Padre_Id As Integer
End Class
End Namespace
