Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one role: name, Padre and Nivel, a price-change percentage, whether it sees all branches,
''' and who created and last updated it and when.
''' </summary>
Public Class TRegSegRol
    'Tabla de roles

    'Campos de la tabla

    '001  Rol_Id int(11) Yes
    '002  Nombre varchar(255) Yes
    '003  Padre int(11) Yes
    '004  Nivel int(11) Yes
    '005  Fec_Actualizacion datetime Yes
    '005b Porc_Cambio_Precio Double Yes
    '006   Ver_Todas_Sucursales bit(1) Yes
    '007   Rol_Fec_creacion datetime Yes
    '008   Usuario_Id_Crea	int(5) Yes
    '009   Usuario_Id_Actualiza	int(5) Yes

    Private _Rol_Id As Integer
    Private _Nombre As String
    Private _Padre As Integer
    Private _Nivel As Integer
    Private _Fec_Actualizacion As DateTime
    ''' <summary>
    ''' Porc_Cambio_Precio is a Double with no range check, and Initialize sets it to 0.
    ''' </summary>
    Private _Porc_Cambio_Precio As Double
    Private _Ver_Todas_Sucursales As Boolean
    ''' <summary>
    ''' Usuario_Id_Crea and Usuario_Id_Actualiza are listed as int(5) but held as full Integer.
    ''' </summary>
    Private _Usuario_Id_Actualiza As Integer
    Private _Usuario_Id_Crea As Integer
    Private _Rol_Fec_Creacion As DateTime

    'Propiedades de la tabla

    ' 001  Rol_Id int(11) Yes
    Public Property Rol_Id() As Integer
        Get
            Return _Rol_Id
        End Get
        Set(ByVal Value As Integer)
            _Rol_Id = Value
        End Set
    End Property
    ' 002  Nombre varchar(255) Yes
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    ' 003  Padre int(11) Yes
    Public Property Padre() As Integer
        Get
            Return _Padre
        End Get
        Set(ByVal Value As Integer)
            _Padre = Value
        End Set
    End Property
    ' 004  Nivel int(11) Yes
    Public Property Nivel() As Integer
        Get
            Return _Nivel
        End Get
        Set(ByVal Value As Integer)
            _Nivel = Value
        End Set
    End Property
    ' 005  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    ' 005b Porcentaje  para modificacion de precios.
    Public Property Porc_Cambio_Precio() As Double
        Get
            Return _Porc_Cambio_Precio
        End Get
        Set(ByVal Value As Double)
            _Porc_Cambio_Precio = Value
        End Set
    End Property
    ' 006 Ver_Todas_Sucursales bit(1) Yes
    Public Property Ver_Todas_Sucursales() As Boolean
        Get
            Return _Ver_Todas_Sucursales
        End Get
        Set(ByVal Value As Boolean)
            _Ver_Todas_Sucursales = Value
        End Set
    End Property

    '008   Usuario_Id_Crea	int(5) Yes
    Public Property Usuario_Id_Crea() As Integer
        Get
            Return _Usuario_Id_Crea
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id_Crea = Value
        End Set
    End Property
    '007  Rol_Fec_creacion datetime Yes
    Public Property Rol_Fec_Creacion() As DateTime
        Get
            Return _Rol_Fec_Creacion
        End Get
        Set(ByVal Value As DateTime)
            _Rol_Fec_Creacion = Value
        End Set
    End Property
    '009   Usuario_Id_Actualiza	int(5) Yes
    Public Property Usuario_Id_Actualiza() As Integer
        Get
            Return _Usuario_Id_Actualiza
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id_Actualiza = Value
        End Set
    End Property

    Public Sub Initialize()
        _Rol_Id = 0
        _Nombre = ""
        _Padre = 0
        _Nivel = 0
        ' This date comes from a string converted at run time, which compiles only with Option
        ' Strict Off.
        _Fec_Actualizacion = "1900/01/01"
        _Porc_Cambio_Precio = 0R
        _Ver_Todas_Sucursales = False
        ' Unlike Fec_Actualizacion above, this date is set from a date literal fixed at compile
        ' time, with no string conversion. Both give 1 January 1900.
        _Rol_Fec_Creacion = #1/1/1900#
        _Usuario_Id_Actualiza = 0
        _Usuario_Id_Crea = 0
    End Sub
End Class
End Namespace
