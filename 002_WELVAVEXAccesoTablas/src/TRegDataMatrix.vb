' Keeps the outcome of one DataMatrix scan as a mutable record in which every public property
' reads or writes its own private field directly, with no checks, conversion or side effects. New
' gives each field a starting value, so a caller can fill in just the fields a scan produces and
' read the rest as empty text, zero or False. No code here ties one field to another, so flags
' such as EsValido, OcurrieronErrores, Vencido or Por_Vencer keep whatever was last assigned, and
' keeping them consistent falls to the caller.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Result of reading one scanned DataMatrix code. It holds the decoded values (GTIN, expiry,
''' serial, lot), item and count data, and the flags set while checking it. Unlike the other records
''' it sets its defaults in New, so every instance starts in that state without an Initialize call.
''' </summary>
Public Class TRegDataMatrix

    ''' <summary>
    ''' The text fields start as empty strings rather than Nothing, so they can be tested with = ""
    ''' or Length without a null check until a setter stores Nothing.
    ''' </summary>
    Private _GTIN As String
    ''' <summary>
    ''' DateTime is a value type and can never hold Nothing, so an expiry that was never read can be
    ''' told apart only by the start value set in New.
    ''' </summary>
    Private _Fecha_Expiracion As DateTime
    Private _Numero_Serie As String
    Private _Id_Lote As String
    Private _Lote As String
    ''' <summary>
    ''' The item key is text here, as it is in TRegDescuentoVentaArticuloExcluido, so keys from the
    ''' two records compare as strings.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Info_Interna As String
    Private _Articulo_Descripcion As String
    ''' <summary>
    ''' Count and stock quantities here and in Existencia_Suelto are Long and start at 0.
    ''' </summary>
    Private _Conteo_Id As Long
    Private _Conteo_Cantidad As Long
    Private _Conteo_Existencia As Long
    Private _Conteo_Tipo As String
    ''' <summary>
    ''' Conteo_Lote_Existe and Conteo_Lote_Escaneado are separate fields and no code links them, so
    ''' any of the four combinations can be stored.
    ''' </summary>
    Private _Conteo_Lote_Existe As Boolean
    Private _Conteo_Lote_Escaneado As Boolean
    ''' <summary>
    ''' EsValido and OcurrieronErrores both start False, with MsjError empty. A new instance is
    ''' neither valid nor in error until the check sets one of them.
    ''' </summary>
    Private _EsValido As Boolean
    Private _OcurrieronErrores As Boolean
    Private _MsjError As String
    ''' <summary>
    ''' Articulo_Lote is a flag, separate from the Lote text, and setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Private _Articulo_Lote As Boolean
    ''' <summary>
    ''' Tiene_Suelto, Existencia_Suelto and Es_Suelto are each stored independently, so a True flag
    ''' with a zero quantity, or the reverse, is not prevented.
    ''' </summary>
    Private _Tiene_Suelto As Boolean
    Private _Existencia_Suelto As Long
    ''' <summary>
    ''' Formato is text here, while TRegFormatoDataMatrix.Id_Formato and
    ''' TRegFE_Identificacion_Tributaria.Formato are Integers.
    ''' </summary>
    Private _Formato As String
    Private _Activo As Boolean
    Private _Es_Suelto As Boolean
    ''' <summary>
    ''' Day counts are Integers that start at 0. Por_Vencer, Vencido and Vence all start False.
    ''' </summary>
    Private _Dias_Devolver_CEDI As Integer
    Private _Dias_Devolver_Proveedor As Integer
    ''' <summary>
    ''' Nothing limits the sign of this count, so a negative number of days can be stored.
    ''' </summary>
    Private _Dias_Para_Vencimiento As Integer
    ''' <summary>
    ''' None of these expiry flags is derived from Fecha_Expiracion or the day counts in this class;
    ''' each holds whatever was assigned to it.
    ''' </summary>
    Private _Por_Vencer As Boolean
    Private _Vencido As Boolean
    Private _Vence As Boolean
    Private _Dias_Validar_Vence As Integer

    ''' <summary>
    ''' The setter stores the value as given, with no trimming and no length or check-digit test,
    ''' and it accepts Nothing, which replaces the empty default.
    ''' </summary>
    Public Property GTIN As String
        Get
            Return _GTIN
        End Get
        Set(value As String)
            _GTIN = value
        End Set
    End Property

    ''' <summary>
    ''' Any DateTime is accepted here, including DateTime.MinValue, and the getter returns the 1900
    ''' starting value unchanged rather than translating it.
    ''' </summary>
    Public Property Fecha_Expiracion As DateTime
        Get
            Return _Fecha_Expiracion
        End Get
        Set(value As DateTime)
            _Fecha_Expiracion = value
        End Set
    End Property

    Public Property Numero_Serie As String
        Get
            Return _Numero_Serie
        End Get
        Set(value As String)
            _Numero_Serie = value
        End Set
    End Property

    Public Property Lote As String
        Get
            Return _Lote
        End Get
        Set(value As String)
            _Lote = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Info_Interna As String
        Get
            Return _Info_Interna
        End Get
        Set(value As String)
            _Info_Interna = value
        End Set
    End Property

    Public Property Articulo_Descripcion As String
        Get
            Return _Articulo_Descripcion
        End Get
        Set(value As String)
            _Articulo_Descripcion = value
        End Set
    End Property

    Public Property Conteo_Id As Long
        Get
            Return _Conteo_Id
        End Get
        Set(value As Long)
            _Conteo_Id = value
        End Set
    End Property

    Public Property Conteo_Cantidad As Long
        Get
            Return _Conteo_Cantidad
        End Get
        Set(value As Long)
            _Conteo_Cantidad = value
        End Set
    End Property

    Public Property Conteo_Existencia As Long
        Get
            Return _Conteo_Existencia
        End Get
        Set(value As Long)
            _Conteo_Existencia = value
        End Set
    End Property

    Public Property Conteo_Tipo As String
        Get
            Return _Conteo_Tipo
        End Get
        Set(value As String)
            _Conteo_Tipo = value
        End Set
    End Property

    Public Property Conteo_Lote_Existe As Boolean
        Get
            Return _Conteo_Lote_Existe
        End Get
        Set(value As Boolean)
            _Conteo_Lote_Existe = value
        End Set
    End Property

    Public Property Conteo_Lote_Escaneado As Boolean
        Get
            Return _Conteo_Lote_Escaneado
        End Get
        Set(value As Boolean)
            _Conteo_Lote_Escaneado = value
        End Set
    End Property

    ''' <summary>
    ''' Setting EsValido does not clear OcurrieronErrores or MsjError, so after a re-check a caller
    ''' must set all three to avoid a record that reads as both valid and in error.
    ''' </summary>
    Public Property EsValido As Boolean
        Get
            Return _EsValido
        End Get
        Set(value As Boolean)
            _EsValido = value
        End Set
    End Property

    Public Property OcurrieronErrores As Boolean
        Get
            Return _OcurrieronErrores
        End Get
        Set(value As Boolean)
            _OcurrieronErrores = value
        End Set
    End Property

    ''' <summary>
    ''' Setting MsjError does not set OcurrieronErrores, so a message can exist while the error flag
    ''' is still False.
    ''' </summary>
    Public Property MsjError As String
        Get
            Return _MsjError
        End Get
        Set(value As String)
            _MsjError = value
        End Set
    End Property

    Public Property Articulo_Lote As Boolean
        Get
            Return _Articulo_Lote
        End Get
        Set(value As Boolean)
            _Articulo_Lote = value
        End Set
    End Property

    Public Property Tiene_Suelto As Boolean
        Get
            Return _Tiene_Suelto
        End Get
        Set(value As Boolean)
            _Tiene_Suelto = value
        End Set
    End Property

    Public Property Existencia_Suelto As Long
        Get
            Return _Existencia_Suelto
        End Get
        Set(value As Long)
            _Existencia_Suelto = value
        End Set
    End Property

    Public Property Formato As String
        Get
            Return _Formato
        End Get
        Set(value As String)
            _Formato = value
        End Set
    End Property

    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Es_Suelto As Boolean
        Get
            Return _Es_Suelto
        End Get
        Set(value As Boolean)
            _Es_Suelto = value
        End Set
    End Property

    Public Property Dias_Devolver_CEDI As Integer
        Get
            Return _Dias_Devolver_CEDI
        End Get
        Set(value As Integer)
            _Dias_Devolver_CEDI = value
        End Set
    End Property

    Public Property Dias_Devolver_Proveedor As Integer
        Get
            Return _Dias_Devolver_Proveedor
        End Get
        Set(value As Integer)
            _Dias_Devolver_Proveedor = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the day count does not recompute Por_Vencer, Vencido or Vence; those flags must be
    ''' set separately.
    ''' </summary>
    Public Property Dias_Para_Vencimiento As Integer
        Get
            Return _Dias_Para_Vencimiento
        End Get
        Set(value As Integer)
            _Dias_Para_Vencimiento = value
        End Set
    End Property

    Public Property Por_Vencer As Boolean
        Get
            Return _Por_Vencer
        End Get
        Set(value As Boolean)
            _Por_Vencer = value
        End Set
    End Property

    Public Property Vencido As Boolean
        Get
            Return _Vencido
        End Get
        Set(value As Boolean)
            _Vencido = value
        End Set
    End Property

    Public Property Vence As Boolean
        Get
            Return _Vence
        End Get
        Set(value As Boolean)
            _Vence = value
        End Set
    End Property

    Public Property Dias_Validar_Vence As Integer
        Get
            Return _Dias_Validar_Vence
        End Get
        Set(value As Integer)
            _Dias_Validar_Vence = value
        End Set
    End Property

    ''' <summary>
    ''' Every field is assigned in declaration order. The numeric and Boolean assignments repeat the
    ''' runtime's own zero and False defaults, while the String assignments are what turn Nothing
    ''' into empty text and the date assignment replaces DateTime.MinValue.
    ''' </summary>
    Public Sub New()
        _GTIN = ""
        ' The date is parsed from text. 1900-01-01 is the starting expiry, so a check for an unset
        ' expiry must compare against it, not DateTime.MinValue.
        _Fecha_Expiracion = CDate("1900-01-01")
        _Numero_Serie = ""
        _Id_Lote = ""
        _Lote = ""
        _Articulo_Id = ""
        _Info_Interna = ""
        _Articulo_Descripcion = ""
        _Conteo_Id = 0
        _Conteo_Cantidad = 0
        _Conteo_Existencia = 0
        _Conteo_Tipo = ""
        _Conteo_Lote_Existe = False
        _Conteo_Lote_Escaneado = False
        _EsValido = False
        _OcurrieronErrores = False
        _MsjError = ""
        _Articulo_Lote = False
        _Tiene_Suelto = False
        _Existencia_Suelto = 0
        _Formato = ""
        ' Activo starts True, the only flag that does. Every other Boolean in this record starts
        ' False.
        _Activo = True
        _Es_Suelto = False
        _Dias_Devolver_CEDI = 0
        _Dias_Devolver_Proveedor = 0
        _Dias_Para_Vencimiento = 0
        _Por_Vencer = False
        _Vencido = False
        _Vence = False
        _Dias_Validar_Vence = 0
    End Sub

#Region "Metodos"

#End Region


End Class
End Namespace
