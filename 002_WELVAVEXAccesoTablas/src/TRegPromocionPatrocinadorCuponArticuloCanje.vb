' Holds one article linked to a promotion for coupon redemption, with its id and name, a maximum
' coupon amount and a last-update date, and Initialize returning every field to an empty value.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionPatrocinadorCuponArticuloCanje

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
    ''' Double, so the cap can hold fractions; nothing here rejects a negative or zero value.
    ''' </summary>
    Private _Monto_Maximo_Cupones As Double
    Public Property Monto_Maximo_Cupones() As Double
        Get
            Return _Monto_Maximo_Cupones
        End Get
        Set(ByVal Value As Double)
            _Monto_Maximo_Cupones = Value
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

    ' Members part 011 (TPromocionPatrocinadorCuponArticuloCanje) reads and writes.
    Public Sub Initialize()
        _Id = 0
        _Promocion_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Monto_Maximo_Cupones = 0
        ' Unlike the sibling classes, the literal goes through CDate explicitly, so this line
        ' compiles even with Option Strict On; the value is the same 1900/01/01 date.
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
