' Holds one pricing policy for a company. It carries a name, category and subcategory ids, start
' and end dates, a formula type, an amount or percentage to apply and a rounding type. It also
' carries an order value, source and destination price labels, a branch list string, the last
' calculation date and a user id. Every property is a plain public get/set pair with no checks, so
' the record holds exactly what was stored. Initialize sets ids and amounts to 0, text to empty
' strings and all three dates to 1 January 1900.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioPolitica

#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _Politica_Id As Integer
    Private _Politica_Nombre As String
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    ''' <summary>
    ''' The start and end dates are independent fields. Nothing here requires the start to come
    ''' before the end, so an inverted range is stored as given.
    ''' </summary>
    Private _Politica_Fecha_Inicio As Date
    Private _Politica_Fecha_Final As Date
    ''' <summary>
    ''' Plain Integer id with no range check. This class does not interpret it.
    ''' </summary>
    Private _Precio_Tipo_Formula_Id As Integer
    ''' <summary>
    ''' Decimal amount to apply. The per-article amount in TRegPrecioPoliticaArticulo is a Double,
    ''' so moving a value between the two needs a conversion.
    ''' </summary>
    Private _Politica_Porcentaje_Monto_Aplicar As Decimal
    Private _Tipo_Redondeo_Id As Integer
    Private _Politica_Orden As Integer
    ''' <summary>
    ''' Origin and destination are free strings, so any text is accepted.
    ''' </summary>
    Private _Politica_Precio_Origen As String
    Private _Politica_Precio_Destino As String
    ''' <summary>
    ''' All branches are held in one string, exposed through the property named sucursales. Any
    ''' splitting or parsing of it is up to callers.
    ''' </summary>
    Private _Politica_sucursales As String
    Private _Ult_Calculo As Date
    Private _Politica_Usuario As Integer

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Politica_Id() As Integer
        Get
            Return _Politica_Id
        End Get
        Set(ByVal value As Integer)
            _Politica_Id = value
        End Set
    End Property

    Property Politica_Nombre() As String
        Get
            Return _Politica_Nombre
        End Get
        Set(ByVal value As String)
            _Politica_Nombre = value
        End Set
    End Property

    Property Categoria_Id() As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(ByVal value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Property SubCategoria_Id() As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property


    Property Politica_Fecha_Inicio() As Date
        Get
            Return _Politica_Fecha_Inicio
        End Get
        Set(ByVal value As Date)
            _Politica_Fecha_Inicio = value
        End Set
    End Property

    Property Politica_Fecha_Final() As Date
        Get
            Return _Politica_Fecha_Final
        End Get
        Set(ByVal value As Date)
            _Politica_Fecha_Final = value
        End Set
    End Property

    Property Precio_Tipo_Formula_Id() As Integer
        Get
            Return _Precio_Tipo_Formula_Id
        End Get
        Set(ByVal value As Integer)
            _Precio_Tipo_Formula_Id = value
        End Set
    End Property


    Property Politica_Porcentaje_Monto_Aplicar() As Decimal
        Get
            Return _Politica_Porcentaje_Monto_Aplicar
        End Get
        Set(ByVal value As Decimal)
            _Politica_Porcentaje_Monto_Aplicar = value
        End Set
    End Property

    Property Tipo_Redondeo_Id() As Integer
        Get
            Return _Tipo_Redondeo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Redondeo_Id = value
        End Set
    End Property

    Property Politica_Usuario() As Integer
        Get
            Return _Politica_Usuario
        End Get
        Set(ByVal value As Integer)
            _Politica_Usuario = value
        End Set
    End Property

    Property Politica_Orden() As Integer
        Get
            Return _Politica_Orden
        End Get
        Set(ByVal value As Integer)
            _Politica_Orden = value
        End Set
    End Property

    Property Politica_Precio_Origen() As String
        Get
            Return _Politica_Precio_Origen
        End Get
        Set(ByVal value As String)
            _Politica_Precio_Origen = value
        End Set
    End Property


    Property Politica_Precio_Destino() As String
        Get
            Return _Politica_Precio_Destino
        End Get
        Set(ByVal value As String)
            _Politica_Precio_Destino = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _Politica_sucursales. The property name drops the Politica_ prefix, so code
    ''' that matches properties to fields by name must allow for it.
    ''' </summary>
    Property sucursales() As String
        Get
            Return _Politica_sucursales
        End Get
        Set(ByVal value As String)
            _Politica_sucursales = value
        End Set
    End Property

    Property Ult_Calculo() As Date
        Get
            Return _Ult_Calculo
        End Get
        Set(ByVal value As Date)
            _Ult_Calculo = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Resets every field, including the three dates. A policy read back after a reset shows 1
    ''' January 1900 rather than the Date default of year 1.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Politica_Id = 0
        _Politica_Nombre = ""
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        ' The string literals are converted to Date at run time by VB's implicit conversion, which
        ' requires Option Strict Off. This slash form differs from the dash form used in
        ' TRegPrecioArticuloXSucursal.
        _Politica_Fecha_Inicio = "1900/01/01"
        _Politica_Fecha_Final = "1900/01/01"
        _Precio_Tipo_Formula_Id = 0
        _Politica_Porcentaje_Monto_Aplicar = 0
        _Tipo_Redondeo_Id = 0
        _Politica_Orden = 0
        _Politica_Precio_Origen = ""
        _Politica_Precio_Destino = ""
        _Politica_sucursales = ""
        _Politica_Usuario = 0
        _Ult_Calculo = "1900/01/01"
    End Sub

End Class
End Namespace
