' Holds one detail line of a delivery assignment as a plain mutable record. It keeps recipient and
' address text, a queue position and status, distance and duration as text, load weight and
' volume, vehicle type, four timestamps, e-commerce and order ids, and two separate coordinate
' pairs. Every field is exposed through a read/write property that stores and returns the value
' unchanged. Initialize resets all twenty-five fields so an instance can be reused before being
' filled again.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

Public Class TRegExp_Entrega_Repartidor_Detalle

#Region " Atributos "

    ''' <summary>
    ''' Declared Long, so unlike the Integer ids in this record it accepts values above
    ''' 2,147,483,647.
    ''' </summary>
    Private _Entrega_Consecutivo As Long
    ''' <summary>
    ''' Integer, so the detail number is limited to the range -2,147,483,648 to 2,147,483,647 even
    ''' though the consecutive it accompanies is a Long.
    ''' </summary>
    Private _Entrega_Consecutivo_Detalle As Integer
    Private _Entrega_Nombre As String
    Private _Entrega_Direccion As String
    Private _Entrega_Localidad As String
    Private _Entrega_Telefono As String
    Private _Entrega_Observaciones As String
    ''' <summary>
    ''' Coordinates are held as Decimal, which keeps exactly the decimal digits it is given. For
    ''' example, 19.432608 reads back as 19.432608 instead of a binary floating-point approximation.
    ''' </summary>
    Private _Entrega_Latitud As Decimal
    Private _Entrega_Longitud As Decimal
    ''' <summary>
    ''' Plain Integer with no range check, so any value, including negatives, is stored as given;
    ''' after Initialize it is 0.
    ''' </summary>
    Private _Entrega_Posicion_Cola As Integer
    Private _Entrega_Estatus As String
    ''' <summary>
    ''' Distance and duration are free text, not numbers, so whatever units or formatting the caller
    ''' supplies are stored as is. Nothing in this class can add or compare them numerically.
    ''' </summary>
    Private _Entrega_Total_Distancia As String
    Private _Entrega_Total_Duracion As String
    ''' <summary>
    ''' Weight and volume use Decimal like the coordinates, so fractional quantities such as 12.5
    ''' are kept exactly.
    ''' </summary>
    Private _Entrega_Peso_Total As Decimal
    Private _Entrega_Cubicaje_Total As Decimal
    Private _Entrega_Tipo_Vehiculo As String
    ''' <summary>
    ''' These four timestamps read 1900-01-01 00:00:00 after Initialize. A new instance that skips
    ''' Initialize holds Date's default of 1 January 0001 instead, so the two states are
    ''' distinguishable.
    ''' </summary>
    Private _Entrega_Fecha_Ingreso As Date
    Private _Entrega_Fecha_Inicio As Date
    Private _Entrega_Fecha_Fin As Date
    Private _Entrega_Fecha_Pausa As Date
    Private _Suc_Id_eCommerce As Integer
    Private _Eco_Venta_Id As Integer
    Private _Orden_Id As Integer
    ''' <summary>
    ''' The confirmation pair is independent of _Entrega_Latitud and _Entrega_Longitud. Setting one
    ''' pair never changes the other, and both pairs start at 0 after Initialize.
    ''' </summary>
    Private _Entrega_Latitud_Confirmacion As Decimal
    Private _Entrega_Longitud_Confirmacion As Decimal

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Getter and setter pass the Long straight through, so any value in the full Long range
    ''' round-trips unchanged.
    ''' </summary>
    Public Property Entrega_Consecutivo() As Long
        Get
            Return _Entrega_Consecutivo
        End Get
        Set(ByVal valor As Long)
            _Entrega_Consecutivo = valor
        End Set
    End Property
    Public Property Entrega_Consecutivo_Detalle() As Integer
        Get
            Return _Entrega_Consecutivo_Detalle
        End Get
        Set(ByVal valor As Integer)
            _Entrega_Consecutivo_Detalle = valor
        End Set
    End Property
    Public Property Entrega_Nombre() As String
        Get
            Return _Entrega_Nombre
        End Get
        Set(ByVal valor As String)
            _Entrega_Nombre = valor
        End Set
    End Property
    Public Property Entrega_Direccion() As String
        Get
            Return _Entrega_Direccion
        End Get
        Set(ByVal valor As String)
            _Entrega_Direccion = valor
        End Set
    End Property
    Public Property Entrega_Localidad() As String
        Get
            Return _Entrega_Localidad
        End Get
        Set(ByVal valor As String)
            _Entrega_Localidad = valor
        End Set
    End Property
    Public Property Entrega_Telefono() As String
        Get
            Return _Entrega_Telefono
        End Get
        Set(ByVal valor As String)
            _Entrega_Telefono = valor
        End Set
    End Property
    Public Property Entrega_Observaciones() As String
        Get
            Return _Entrega_Observaciones
        End Get
        Set(ByVal valor As String)
            _Entrega_Observaciones = valor
        End Set
    End Property
    Public Property Entrega_Latitud() As Decimal
        Get
            Return _Entrega_Latitud
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Latitud = valor
        End Set
    End Property
    Public Property Entrega_Longitud() As Decimal
        Get
            Return _Entrega_Longitud
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Longitud = valor
        End Set
    End Property
    Public Property Entrega_Posicion_Cola() As Integer
        Get
            Return _Entrega_Posicion_Cola
        End Get
        Set(ByVal valor As Integer)
            _Entrega_Posicion_Cola = valor
        End Set
    End Property
    Public Property Entrega_Estatus() As String
        Get
            Return _Entrega_Estatus
        End Get
        Set(ByVal valor As String)
            _Entrega_Estatus = valor
        End Set
    End Property
    Public Property Entrega_Total_Distancia() As String
        Get
            Return _Entrega_Total_Distancia
        End Get
        Set(ByVal valor As String)
            _Entrega_Total_Distancia = valor
        End Set
    End Property
    Public Property Entrega_Peso_Total() As Decimal
        Get
            Return _Entrega_Peso_Total
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Peso_Total = valor
        End Set
    End Property
    Public Property Entrega_Cubicaje_Total() As Decimal
        Get
            Return _Entrega_Cubicaje_Total
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Cubicaje_Total = valor
        End Set
    End Property
    Public Property Entrega_Tipo_Vehiculo() As String
        Get
            Return _Entrega_Tipo_Vehiculo
        End Get
        Set(ByVal valor As String)
            _Entrega_Tipo_Vehiculo = valor
        End Set
    End Property
    Public Property Entrega_Fecha_Ingreso() As Date
        Get
            Return _Entrega_Fecha_Ingreso
        End Get
        Set(ByVal valor As Date)
            _Entrega_Fecha_Ingreso = valor
        End Set
    End Property
    Public Property Entrega_Fecha_Inicio() As Date
        Get
            Return _Entrega_Fecha_Inicio
        End Get
        Set(ByVal valor As Date)
            _Entrega_Fecha_Inicio = valor
        End Set
    End Property
    Public Property Entrega_Fecha_Fin() As Date
        Get
            Return _Entrega_Fecha_Fin
        End Get
        Set(ByVal valor As Date)
            _Entrega_Fecha_Fin = valor
        End Set
    End Property
    Public Property Entrega_Fecha_Pausa() As Date
        Get
            Return _Entrega_Fecha_Pausa
        End Get
        Set(ByVal valor As Date)
            _Entrega_Fecha_Pausa = valor
        End Set
    End Property
    Public Property Entrega_Total_Duracion() As String
        Get
            Return _Entrega_Total_Duracion
        End Get
        Set(ByVal valor As String)
            _Entrega_Total_Duracion = valor
        End Set
    End Property
    Public Property Suc_Id_eCommerce() As Integer
        Get
            Return _Suc_Id_eCommerce
        End Get
        Set(ByVal valor As Integer)
            _Suc_Id_eCommerce = valor
        End Set
    End Property
    Public Property Eco_Venta_Id() As Integer
        Get
            Return _Eco_Venta_Id
        End Get
        Set(ByVal valor As Integer)
            _Eco_Venta_Id = valor
        End Set
    End Property
    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(ByVal valor As Integer)
            _Orden_Id = valor
        End Set
    End Property
    ''' <summary>
    ''' Same Decimal pass-through as Entrega_Latitud, kept in its own field so the delivery point
    ''' and the confirmation point can differ.
    ''' </summary>
    Public Property Entrega_Latitud_Confirmacion() As Decimal
        Get
            Return _Entrega_Latitud_Confirmacion
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Latitud_Confirmacion = valor
        End Set
    End Property
    Public Property Entrega_Longitud_Confirmacion() As Decimal
        Get
            Return _Entrega_Longitud_Confirmacion
        End Get
        Set(ByVal valor As Decimal)
            _Entrega_Longitud_Confirmacion = valor
        End Set
    End Property
#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Resets every field: numeric fields to 0, text to empty strings and the four dates to
    ''' 1900-01-01. The date values are string literals converted to Date implicitly at run time,
    ''' which compiles only with Option Strict Off.
    ''' </summary>
    Public Sub Initialize()

        _Entrega_Consecutivo = 0
        _Entrega_Consecutivo_Detalle = 0
        _Entrega_Cubicaje_Total = 0
        _Entrega_Direccion = ""
        _Entrega_Estatus = ""
        ' "1900-01-01" is read as year 1900, month 1, day 1, giving 1900-01-01 00:00:00. Code that
        ' checks whether a date was set must compare against this value, because after Initialize
        ' the field never equals Date.MinValue.
        _Entrega_Fecha_Fin = "1900-01-01"
        _Entrega_Fecha_Ingreso = "1900-01-01"
        _Entrega_Fecha_Inicio = "1900-01-01"
        _Entrega_Fecha_Pausa = "1900-01-01"
        ' Latitude and longitude start at 0 (the point 0,0), so an unfilled record cannot be told
        ' apart from one genuinely placed there by the value alone.
        _Entrega_Latitud = 0
        _Entrega_Localidad = ""
        _Entrega_Longitud = 0
        _Entrega_Nombre = ""
        _Entrega_Observaciones = ""
        _Entrega_Peso_Total = 0
        _Entrega_Posicion_Cola = 0
        _Entrega_Telefono = ""
        _Entrega_Tipo_Vehiculo = ""
        _Entrega_Total_Distancia = ""
        _Entrega_Total_Duracion = ""
        _Eco_Venta_Id = 0
        _Orden_Id = 0
        _Suc_Id_eCommerce = 0
        _Entrega_Longitud_Confirmacion = 0
        _Entrega_Latitud_Confirmacion = 0

    End Sub

#End Region

End Class

End Namespace
