' Holds one article line of a sponsor-coupon promotion: its own Id, the Emp_Id and promotion keys,
' an article identifier and name as strings, a multiplier factor and an update stamp. The
' properties store whatever they are given, and Initialize resets all seven fields to 0, "" or
' 1900-01-01.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Article line of a sponsor-coupon promotion. There is no Initialize, so Articulo_Id and
''' Articulo_Nombre stay Nothing and Fec_Actualizacion stays 0001-01-01 until assigned.
''' </summary>
Public Class TRegPromocionPatrocinadorCuponArticulo

#Region "Propiedades"

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Articulo_Id As String
    ''' <summary>
    ''' Kept as a String, so it is compared as text: "007" and "7" are different values here.
    ''' </summary>
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given. Zero and negative factors are not rejected here.
    ''' </summary>
    Private _Factor_Multiplicador As Double
    Public Property Factor_Multiplicador() As Double
        Get
            Return _Factor_Multiplicador
        End Get
        Set(ByVal Value As Double)
            _Factor_Multiplicador = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

#End Region

    ' Members part 011 (TPromocionPatrocinadorCuponArticulo) reads and writes.
    Public Sub Initialize()
        ' Initialize only assigns values. Articulo_Id and Articulo_Nombre become "" rather than
        ' Nothing, so string calls on them no longer throw after the reset.
        _Id = 0
        _Emp_Id = 0
        _Promocion_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        ' Reset to 0, so any amount multiplied by this factor gives 0 until the factor is set.
        _Factor_Multiplicador = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
