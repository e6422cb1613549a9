' Holds one record's values as private fields behind public read/write properties, and no getter
' or setter validates, converts or links one field to another. Callers fill the object through the
' properties and read it back the same way. Initialize, the only method, resets every field to a
' fixed default so a reused instance starts from a known state. Until Initialize runs, the fields
' keep the language defaults instead: Nothing for strings and 0001-01-01 for dates, rather than
' the empty strings and 1900-01-01 that Initialize sets.
Namespace WELVAVEX.AccesoTablas
Public Class TRegMovimiento
    ''' <summary>
    ''' Integer identifiers start at 0 both by language default and after Initialize, so 0 is the
    ''' value a caller can test to see that an id was never assigned.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Mov_Id As Integer
    Private _Tipo_Id As Integer
    Private _Usuario_Id As Integer
    Private _Suc_Destino As Integer
    Private _Bodega_Destino As Integer
    Private _Tipo_Ajuste As Integer
    ''' <summary>
    ''' Seven Date fields. Initialize sets each one to 1900-01-01, but an instance that never called
    ''' Initialize holds Date.MinValue (0001-01-01), so code that tests for an unset date has to
    ''' know which of the two paths produced the object.
    ''' </summary>
    Private _Fecha As Date
    Private _Fecha_Aplicado As Date
    Private _Fecha_Anulado As Date
    Private _Fecha_Despachado As Date
    Private _Fecha_Impreso As Date
    Private _Fecha_Ingreso As Date
    Private _Fecha_Recibido As Date
    ''' <summary>
    ''' Amounts are kept as binary Double with no rounding here, so a value such as 0.1 is not
    ''' stored exactly. The three amounts are independent: setting Subtotal leaves Total and
    ''' Precio_Total unchanged.
    ''' </summary>
    Private _Subtotal As Double
    Private _Total As Double
    Private _Precio_Total As Double
    Private _Comentario As String
    Private _Estado As String
    ''' <summary>
    ''' Flags default to False by language rule and again after Initialize, so False cannot tell an
    ''' explicit choice apart from an untouched field.
    ''' </summary>
    Private _Utilizado As Boolean
    Private _Interbodega As Boolean
    Private _Aplicar_Consignacion As Boolean
    ''' <summary>
    ''' These three user ids are stored separately from Usuario_Id, so assigning one never fills
    ''' another. Like the other ids, each reads 0 until it is set.
    ''' </summary>
    Private _Usuario_Aplica As Integer
    Private _Usuario_Anula As Integer
    Private _Usuario_Recibe As Integer
    Private _Estado_Interfaz As String
    Private _Orden_Id As Integer
    Private _Calc_Costo_Promedio As Boolean
    ''' <summary>
    ''' Only its setter and Initialize write this field, so it holds whatever text the last caller
    ''' stored until a reset clears it.
    ''' </summary>
    Private _MsgError As String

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

    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Public Property Mov_Id As Integer
        Get
            Return _Mov_Id
        End Get
        Set(value As Integer)
            _Mov_Id = value
        End Set
    End Property

    Public Property Tipo_Id As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(value As Integer)
            _Tipo_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Suc_Destino As Integer
        Get
            Return _Suc_Destino
        End Get
        Set(value As Integer)
            _Suc_Destino = value
        End Set
    End Property

    Public Property Bodega_Destino As Integer
        Get
            Return _Bodega_Destino
        End Get
        Set(value As Integer)
            _Bodega_Destino = value
        End Set
    End Property
    Public Property Tipo_Ajuste As Integer
        Get
            Return _Tipo_Ajuste
        End Get
        Set(value As Integer)
            _Tipo_Ajuste = value
        End Set
    End Property

    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Fecha_Aplicado As Date
        Get
            Return _Fecha_Aplicado
        End Get
        Set(value As Date)
            _Fecha_Aplicado = value
        End Set
    End Property

    Public Property Fecha_Anulado As Date
        Get
            Return _Fecha_Anulado
        End Get
        Set(value As Date)
            _Fecha_Anulado = value
        End Set
    End Property

    Public Property Fecha_Despachado As Date
        Get
            Return _Fecha_Despachado
        End Get
        Set(value As Date)
            _Fecha_Despachado = value
        End Set
    End Property

    Public Property Fecha_Impreso As Date
        Get
            Return _Fecha_Impreso
        End Get
        Set(value As Date)
            _Fecha_Impreso = value
        End Set
    End Property

    Public Property Fecha_Ingreso As Date
        Get
            Return _Fecha_Ingreso
        End Get
        Set(value As Date)
            _Fecha_Ingreso = value
        End Set
    End Property

    Public Property Fecha_Recibido As Date
        Get
            Return _Fecha_Recibido
        End Get
        Set(value As Date)
            _Fecha_Recibido = value
        End Set
    End Property

    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(value As Double)
            _Subtotal = value
        End Set
    End Property

    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property

    Public Property Precio_Total As Double
        Get
            Return _Precio_Total
        End Get
        Set(value As Double)
            _Precio_Total = value
        End Set
    End Property

    Public Property Comentario As String
        Get
            Return _Comentario
        End Get
        Set(value As String)
            _Comentario = value
        End Set
    End Property

    Public Property Estado As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property
    Public Property Utilizado As Boolean
        Get
            Return _Utilizado
        End Get
        Set(value As Boolean)
            _Utilizado = value
        End Set
    End Property

    Public Property Interbodega As Boolean
        Get
            Return _Interbodega
        End Get
        Set(value As Boolean)
            _Interbodega = value
        End Set
    End Property

    Public Property Aplicar_Consignacion As Boolean
        Get
            Return _Aplicar_Consignacion
        End Get
        Set(value As Boolean)
            _Aplicar_Consignacion = value
        End Set
    End Property


    Public Property Usuario_Aplica As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Usuario_Anula As Integer
        Get
            Return _Usuario_Anula
        End Get
        Set(value As Integer)
            _Usuario_Anula = value
        End Set
    End Property
    Public Property Usuario_Recibe As Integer
        Get
            Return _Usuario_Recibe
        End Get
        Set(value As Integer)
            _Usuario_Recibe = value
        End Set
    End Property

    Public Property Estado_Interfaz() As String
        Get
            Return _Estado_Interfaz
        End Get
        Set(value As String)
            _Estado_Interfaz = value
        End Set
    End Property
    Public Property Orden_Id As Integer
        Get
            Return _Orden_Id
        End Get
        Set(value As Integer)
            _Orden_Id = value
        End Set
    End Property
    Public Property Calc_Costo_Promedio() As Boolean
        Get
            Return _Calc_Costo_Promedio
        End Get
        Set(value As Boolean)
            _Calc_Costo_Promedio = value
        End Set
    End Property

    Public Property MsgError() As String
        Get
            Return _MsgError
        End Get
        Set(value As String)
            _MsgError = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all 31 fields of this same instance without creating a new object, so any other
    ''' reference to it sees the defaults at once. Because the properties do not keep fields
    ''' consistent with each other, a caller that sets only a few properties after this call leaves
    ''' every other field at the value assigned here.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Mov_Id = 0
        _Tipo_Id = 0
        _Usuario_Id = 0
        _Suc_Destino = 0
        _Bodega_Destino = 0
        _Tipo_Ajuste = 0
        ' The string literal becomes a Date through Visual Basic's implicit String-to-Date
        ' conversion at run time, giving midnight on 1 January 1900. The same reset value is
        ' repeated for all seven date fields.
        _Fecha = "1900/01/01"
        _Fecha_Aplicado = "1900/01/01"
        _Fecha_Anulado = "1900/01/01"
        _Fecha_Despachado = "1900/01/01"
        _Fecha_Impreso = "1900/01/01"
        _Fecha_Ingreso = "1900/01/01"
        _Fecha_Recibido = "1900/01/01"
        _Subtotal = 0
        _Total = 0
        _Precio_Total = 0
        ' Strings are reset to "" rather than left as Nothing, so a caller can read their Length
        ' or compare them without first checking for Nothing.
        _Comentario = ""
        _Estado = ""
        _Utilizado = False
        _Interbodega = False
        _Aplicar_Consignacion = False
        _Usuario_Aplica = 0
        _Usuario_Anula = 0
        _Usuario_Recibe = 0
        ' This is the only string field whose reset value is not empty. Code that treats "" as
        ' unset will see "NA" here instead.
        _Estado_Interfaz = "NA"
        _Orden_Id = 0
        _Calc_Costo_Promedio = False
        ' String.Empty has the same value as the "" literals above.
        _MsgError = String.Empty
    End Sub
End Class
End Namespace
