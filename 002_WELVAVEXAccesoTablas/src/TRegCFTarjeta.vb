' Carries one record as typed properties: Emp_Id, CF_Id and CF_Tarjeta_Id, a client id, holder
' contact text fields, four point counters, four CF amount and point settings, an update date and
' an optional DataSet of detail rows. Every property simply stores and returns its own backing
' field, and Initialize is the only method. The class has no constructor, so until Initialize runs
' the fields hold language defaults: Nothing for strings and the DataSet, zero for numbers, and
' the minimum Date. Callers fill the properties and read them back; nothing here reads the
' database or checks values.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegCFTarjeta

#Region "Variables Locales para las Propiedades"
    Private _Emp_Id As Int32
    ''' <summary>
    ''' CF_Id is 64-bit here but Int32 in TRegCFTarjetaActiva, so copying a value above
    ''' 2,147,483,647 into that class throws OverflowException.
    ''' </summary>
    Private _CF_Id As Int64
    Private _CF_Nombre As String
    ''' <summary>
    ''' The card id is text, so leading zeros and non-digit characters are kept exactly as given.
    ''' </summary>
    Private _CF_Tarjeta_Id As String
    Private _Cliente_Id As Int64
    Private _Tarjeta_Estado As String
    Private _Tarjeta_Nombre As String
    Private _Tarjeta_Cedula As String
    Private _Tarjeta_Apdo As String
    Private _Tarjeta_Direccion As String
    Private _Tarjeta_Email As String
    Private _Tarjeta_Celular As String
    Private _Tarjeta_Fax As String
    Private _Tarjeta_Telefono As String
    ''' <summary>
    ''' The four point counters are stored separately; no property combines them into a net total,
    ''' so any total must be computed by the caller.
    ''' </summary>
    Private _Tarjeta_Punto_Gl_Canjeado As Int64
    Private _Tarjeta_Punto_Gl_Ganado As Int64
    Private _Tarjeta_Punto_Lc_Canjeado As Int64
    Private _Tarjeta_Punto_Lc_Ganado As Int64
    ''' <summary>
    ''' CF_Monto_Minimo and CF_Punto_Costo are Double, while CF_Punto_Minimo and CF_Punto_Valor are
    ''' Int32.
    ''' </summary>
    Private _CF_Monto_Minimo As Double
    Private _CF_Punto_Costo As Double
    ''' <summary>
    ''' Assigning a fractional value to an Int32 property is an implicit conversion that rounds half
    ''' to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private _CF_Punto_Minimo As Int32
    Private _CF_Punto_Valor As Int32
    Private _Tarjeta_Fec_Actualizacion As Date
    ''' <summary>
    ''' Detalle keeps the reference it is given rather than a copy, so changes made to the DataSet
    ''' through another reference show up here as well.
    ''' </summary>
    Private _Detalle As DataSet
#End Region

#Region "Propiedades"
    Property Emp_Id() As Int32
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property CF_Id() As Long
        Get
            CF_Id = _CF_Id
        End Get
        Set(ByVal value As Long)
            _CF_Id = value
        End Set
    End Property
    Property CF_Nombre() As String
        Get
            CF_Nombre = _CF_Nombre
        End Get
        Set(ByVal value As String)
            _CF_Nombre = value
        End Set
    End Property

    Property CF_Tarjeta_Id() As String
        Get
            CF_Tarjeta_Id = _CF_Tarjeta_Id
        End Get
        Set(ByVal value As String)
            _CF_Tarjeta_Id = value
        End Set
    End Property

    Property Cliente_Id() As Long
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal value As Long)
            _Cliente_Id = value
        End Set
    End Property

    Property Tarjeta_Estado() As String
        Get
            Tarjeta_Estado = _Tarjeta_Estado
        End Get
        Set(ByVal value As String)
            _Tarjeta_Estado = value
        End Set
    End Property

    Property Tarjeta_Nombre() As String
        Get
            Tarjeta_Nombre = _Tarjeta_Nombre
        End Get
        Set(ByVal value As String)
            _Tarjeta_Nombre = value
        End Set
    End Property

    Property Tarjeta_Cedula() As String
        Get
            Tarjeta_Cedula = _Tarjeta_Cedula
        End Get
        Set(ByVal value As String)
            _Tarjeta_Cedula = value
        End Set
    End Property

    Property Tarjeta_Apdo() As String
        Get
            Tarjeta_Apdo = _Tarjeta_Apdo
        End Get
        Set(ByVal value As String)
            _Tarjeta_Apdo = value
        End Set
    End Property

    Property Tarjeta_Direccion() As String
        Get
            Tarjeta_Direccion = _Tarjeta_Direccion
        End Get
        Set(ByVal value As String)
            _Tarjeta_Direccion = value
        End Set
    End Property

    Property Tarjeta_Email() As String
        Get
            Tarjeta_Email = _Tarjeta_Email
        End Get
        Set(ByVal value As String)
            _Tarjeta_Email = value
        End Set
    End Property

    Property Tarjeta_Celular() As String
        Get
            Tarjeta_Celular = _Tarjeta_Celular
        End Get
        Set(ByVal value As String)
            _Tarjeta_Celular = value
        End Set
    End Property

    Property Tarjeta_Fax() As String
        Get
            Tarjeta_Fax = _Tarjeta_Fax
        End Get
        Set(ByVal value As String)
            _Tarjeta_Fax = value
        End Set
    End Property

    Property Tarjeta_Telefono() As String
        Get
            Tarjeta_Telefono = _Tarjeta_Telefono
        End Get
        Set(ByVal value As String)
            _Tarjeta_Telefono = value
        End Set
    End Property

    Property Tarjeta_Punto_Gl_Canjeado() As Long
        Get
            Tarjeta_Punto_Gl_Canjeado = _Tarjeta_Punto_Gl_Canjeado
        End Get
        Set(ByVal value As Long)
            _Tarjeta_Punto_Gl_Canjeado = value
        End Set
    End Property

    Property Tarjeta_Punto_Gl_Ganado() As Long
        Get
            Tarjeta_Punto_Gl_Ganado = _Tarjeta_Punto_Gl_Ganado
        End Get
        Set(ByVal value As Long)
            _Tarjeta_Punto_Gl_Ganado = value
        End Set
    End Property

    Property Tarjeta_Punto_Lc_Canjeado() As Long
        Get
            Tarjeta_Punto_Lc_Canjeado = _Tarjeta_Punto_Lc_Canjeado
        End Get
        Set(ByVal value As Long)
            _Tarjeta_Punto_Lc_Canjeado = value
        End Set
    End Property

    Property Tarjeta_Punto_Lc_Ganado() As Long
        Get
            Tarjeta_Punto_Lc_Ganado = _Tarjeta_Punto_Lc_Ganado
        End Get
        Set(ByVal value As Long)
            _Tarjeta_Punto_Lc_Ganado = value
        End Set
    End Property

    Property Tarjeta_Fec_Actualizacion() As Date
        Get
            Tarjeta_Fec_Actualizacion = _Tarjeta_Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Tarjeta_Fec_Actualizacion = value
        End Set
    End Property

    Property CF_Monto_Minimo() As Double
        Get
            CF_Monto_Minimo = _CF_Monto_Minimo
        End Get
        Set(ByVal value As Double)
            _CF_Monto_Minimo = value
        End Set
    End Property

    Property CF_Punto_Costo() As Double
        Get
            CF_Punto_Costo = _CF_Punto_Costo
        End Get
        Set(ByVal value As Double)
            _CF_Punto_Costo = value
        End Set
    End Property

    Property CF_Punto_Minimo() As Int32
        Get
            CF_Punto_Minimo = _CF_Punto_Minimo
        End Get
        Set(ByVal value As Int32)
            _CF_Punto_Minimo = value
        End Set
    End Property

    Property CF_Punto_Valor() As Int32
        Get
            CF_Punto_Valor = _CF_Punto_Valor
        End Get
        Set(ByVal value As Int32)
            _CF_Punto_Valor = value
        End Set
    End Property

    Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"
    ''' <summary>
    ''' Resets every backing field to a fixed empty state. Call it after New, because no constructor
    ''' does this. Call it again to reuse an instance for another record.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._CF_Id = 0
        Me._CF_Nombre = ""
        Me._CF_Tarjeta_Id = ""
        Me._Cliente_Id = 0
        Me._Tarjeta_Estado = ""
        Me._Tarjeta_Nombre = ""
        Me._Tarjeta_Cedula = ""
        Me._Tarjeta_Apdo = ""
        Me._Tarjeta_Direccion = ""
        Me._Tarjeta_Email = ""
        Me._Tarjeta_Celular = ""
        Me._Tarjeta_Fax = ""
        Me._Tarjeta_Telefono = ""
        Me._Tarjeta_Punto_Gl_Canjeado = 0
        Me._Tarjeta_Punto_Gl_Ganado = 0
        Me._Tarjeta_Punto_Lc_Canjeado = 0
        Me._Tarjeta_Punto_Lc_Ganado = 0
        ' The string literal is converted to a Date at run time through an implicit conversion
        ' that follows the current culture. It marks "no date" with a fixed placeholder instead of
        ' the minimum Date the field holds before Initialize.
        Me._Tarjeta_Fec_Actualizacion = "1900/01/01"
        Me._CF_Monto_Minimo = 0
        Me._CF_Punto_Costo = 0
        Me._CF_Punto_Minimo = 0
        Me._CF_Punto_Valor = 0
        ' The DataSet is detached, not cleared, so any other holder of the same object still sees
        ' its rows.
        Me._Detalle = Nothing
    End Sub


#End Region

End Class
End Namespace
