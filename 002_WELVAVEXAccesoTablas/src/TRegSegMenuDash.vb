' Holds one menu entry: integer ids, a Padre number, position and order numbers, two names, three
' URL strings, an image string, a Boolean flag and an update date. Properties copy values in and
' out with no checks. Initialize gives each of the thirteen fields a zero, empty or fixed-date
' value. The class only carries Padre as a number and builds no structure from it.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSegMenuDash
    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Padre As Integer
    Private _Posicion As Integer
    Private _Nombre As String
    Private _Nombre_Corto As String
    Private _Url As String
    Private _Url_Busqueda As String
    Private _Url_Detalle As String
    ''' <summary>
    ''' This field is exposed through the property Validar_Detalle, whose name has an extra
    ''' underscore. Code that maps columns or properties by name must use the property's spelling,
    ''' not the field's.
    ''' </summary>
    Private _ValidarDetalle As Boolean
    Private _Imagen As String
    Private _Orden As Integer
    Private _Fec_Actualizacion As Date

    Property Modulo_Id As Integer
        Get
            Return _Modulo_Id
        End Get
        Set
            _Modulo_Id = Value
        End Set
    End Property

    Property Menu_Id As Integer
        Get
            Return _Menu_Id
        End Get
        Set
            _Menu_Id = Value
        End Set
    End Property

    Property Padre As Integer
        Get
            Return _Padre
        End Get
        Set
            _Padre = Value
        End Set
    End Property

    Property Posicion As Integer
        Get
            Return _Posicion
        End Get
        Set
            _Posicion = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set
            _Nombre = Value
        End Set
    End Property

    Property Nombre_Corto As String
        Get
            Return _Nombre_Corto
        End Get
        Set
            _Nombre_Corto = Value
        End Set
    End Property

    Property Url As String
        Get
            Return _Url
        End Get
        Set
            _Url = Value
        End Set
    End Property

    Property Url_Busqueda As String
        Get
            Return _Url_Busqueda
        End Get
        Set
            _Url_Busqueda = Value
        End Set
    End Property

    Property Imagen As String
        Get
            Return _Imagen
        End Get
        Set
            _Imagen = Value
        End Set
    End Property

    Property Orden As Integer
        Get
            Return _Orden
        End Get
        Set
            _Orden = Value
        End Set
    End Property
    Property Url_Detalle As String
        Get
            Return _Url_Detalle
        End Get
        Set
            _Url_Detalle = Value
        End Set
    End Property
    Property Validar_Detalle As Boolean
        Get
            Return _ValidarDetalle
        End Get
        Set
            _ValidarDetalle = Value
        End Set
    End Property

    Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set
            _Fec_Actualizacion = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets the fields in property order rather than field order, ending with Url_Detalle, the
    ''' flag and the date. The flag gets the Integer 0, which converts to False, and the date is
    ''' parsed from "1900/01/01". Every string ends up as "" instead of Nothing.
    ''' </summary>
    Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Padre = 0
        _Posicion = 0
        _Nombre = ""
        _Nombre_Corto = ""
        _Url = ""
        _Url_Busqueda = ""
        _Imagen = ""
        _Orden = 0
        _Url_Detalle = ""
        _ValidarDetalle = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class

End Namespace
