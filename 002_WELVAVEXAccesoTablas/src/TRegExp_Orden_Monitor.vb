Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one order row for a monitoring screen. It has no constructor of its own, so a new instance
''' starts with type defaults: Nothing strings, Date.MinValue dates and TimeSpan.Zero timers. No
''' setter validates its value.
''' </summary>
Public Class TRegExp_Orden_Monitor
    ''' <summary>
    ''' Orden_Grupo and Eco_Venta_Id are Long. Copying either into an Integer fails above
    ''' 2,147,483,647.
    ''' </summary>
    Private _Orden_Grupo As Long
    Private _Eco_Venta_Id As Long
    Private _Orden_Tipo_Entrega As String
    Private _Ubicacion_Id As String
    Private _Cliente_Nombre As String
    Private _Items As Integer
    Private _Total As Double                          ' TOTAL
    Private _Fecha_Registro As Date                            ' Fecha Registro
    Private _Fecha_Activar As Date                            ' Fecha Activar
    Private _Fecha_Ruta As Date                            ' Fecha Ruta
    Private _Fecha_Terminada As Date                            ' Fecha Terminada
    Private _Orden_Num_SubOrdenes As Integer                 ' SubOrdenes Generadas
    Private _Orden_Ecommerce As Boolean                 ' Ecommerce
    ''' <summary>
    ''' The three timers are never set by Initialize, so they stay TimeSpan.Zero or keep their last
    ''' assigned value.
    ''' </summary>
    Private _Tiempo_Actual As TimeSpan          ' Tiempo actual
    Private _Tiempo_Estimado As TimeSpan          ' Tiempo Estimado
    Private _Tiempo_Medio As TimeSpan          ' Tiempo Medio

    '
    ' Propiedades
    '
    Public Property Orden_Grupo() As Long
        Get
            Return _Orden_Grupo
        End Get
        Set(value As Long)
            _Orden_Grupo = value
        End Set
    End Property
    '
    '   Propiedad para Eco_Venta_Id
    '
    Public Property Eco_Venta_Id() As Long                  ' Id
        Get
            Return _Eco_Venta_Id
        End Get
        Set(value As Long)               ' Id
            _Eco_Venta_Id = value                 ' Id
        End Set
    End Property
    '
    '   Propiedad para _Orden_Tipo_Entrega
    '
    Public Property Orden_Tipo_Entrega() As String
        Get
            Return _Orden_Tipo_Entrega
        End Get
        Set(value As String)
            _Orden_Tipo_Entrega = value
        End Set
    End Property
    '
    '   Propiedad para _Ubicacion_Id 
    '
    Public Property Ubicacion_Id() As String                  ' Id
        Get
            Return _Ubicacion_Id
        End Get
        Set(value As String)               ' Id
            _Ubicacion_Id = value                 ' Id
        End Set
    End Property
    '
    '   Propiedad para _Cliente_Nombre
    '
    Public Property Cliente_Nombre() As String
        Get
            Return _Cliente_Nombre
        End Get
        Set(value As String)
            _Cliente_Nombre = value
        End Set
    End Property
    '
    '   Propiedad para _Items
    '
    Public Property Items() As Integer
        Get
            Return _Items
        End Get
        Set(value As Integer)
            _Items = value
        End Set
    End Property
    '
    '   Propiedad para _Total 
    '
    Public Property Total() As Double                 ' Total
        Get
            Return _Total
        End Get
        Set(value As Double)              ' Total
            _Total = value                ' Total
        End Set
    End Property
    '
    '   Propiedad para _Fecha_Registro
    '
    Public Property Fecha_Registro() As Date               ' Fecha de Registro
        Get
            Return _Fecha_Registro
        End Get
        Set(value As Date)               ' Fecha de Registro
            _Fecha_Registro = value                 ' Fecha de Registro
        End Set
    End Property
    '
    '   Propiedad para _Fecha_Activar
    '
    Public Property Fecha_Activar() As Date               ' Fecha de Activar
        Get
            Return _Fecha_Activar
        End Get
        Set(value As Date)               ' Fecha de Activar
            _Fecha_Activar = value                 ' Fecha de Activar
        End Set
    End Property
    '
    '   Propiedad para _Fecha_Ruta
    '
    Public Property Fecha_Ruta() As Date               ' Fecha de Ruta
        Get
            Return _Fecha_Ruta
        End Get
        Set(value As Date)               ' Fecha de Ruta
            _Fecha_Ruta = value                 ' Fecha de Ruta
        End Set
    End Property
    '
    '   Propiedad para _Fecha_Terminada
    '
    Public Property Fecha_Terminada() As Date               ' Fecha de Terminada
        Get
            Return _Fecha_Terminada
        End Get
        Set(value As Date)               ' Fecha de Terminada
            _Fecha_Terminada = value                 ' Fecha de Terminada
        End Set
    End Property
    '
    '   Propiedad para _Orden_Num_SubOrdenes
    '
    Public Property Orden_Num_SubOrdenes() As Integer
        Get
            Return _Orden_Num_SubOrdenes
        End Get
        Set(value As Integer)
            _Orden_Num_SubOrdenes = value
        End Set
    End Property
    '
    '   Propiedad para _Orden_Ecommerce
    '
    Public Property Orden_Ecommerce() As Boolean                 ' Ecommerce
        Get
            Return _Orden_Ecommerce
        End Get
        Set(value As Boolean)              ' Ecommerce
            _Orden_Ecommerce = value                ' Ecommerce
        End Set
    End Property
    '
    'Propiedad para _Tiempo_Actual
    '
    Public Property Tiempo_Actual() As TimeSpan
        Get
            Return _Tiempo_Actual
        End Get
        Set(value As TimeSpan)
            _Tiempo_Actual = value
        End Set
    End Property
    '
    'Propiedad para _Tiempo_Estimado
    '
    Public Property Tiempo_Estimado() As TimeSpan
        Get
            Return _Tiempo_Estimado
        End Get
        Set(value As TimeSpan)
            _Tiempo_Estimado = value
        End Set
    End Property
    '
    'Propiedad para _Tiempo_Medio
    '
    Public Property Tiempo_Medio() As TimeSpan
        Get
            Return _Tiempo_Medio
        End Get
        Set(value As TimeSpan)
            _Tiempo_Medio = value
        End Set
    End Property
    '
    ' Procedimiento para inicializar las variables
    Public Sub Initialize()


        ' Resets only these six fields. Orden_Grupo, Eco_Venta_Id, Items, Total, Fecha_Activar,
        ' Orden_Num_SubOrdenes, Orden_Ecommerce and the timers keep their current values.
        _Orden_Tipo_Entrega = ""
        _Ubicacion_Id = ""
        _Cliente_Nombre = ""
        ' The string is converted to a Date at run time, which needs Option Strict Off.
        ' Fecha_Activar is not reset, so on a fresh instance it still reads Date.MinValue while
        ' these dates read 1900-01-01.
        _Fecha_Registro = "1900/01/01"
        _Fecha_Ruta = "1900/01/01"
        _Fecha_Terminada = "1900/01/01"

    End Sub

End Class

End Namespace
