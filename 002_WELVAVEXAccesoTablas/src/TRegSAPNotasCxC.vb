' Holds the header of one NotasCxC record and its lines, using the same plain-property pattern as
' TRegSAPFacturaEncabezado plus Asiento_id and Comentario. Detalle holds TRegSAPNotasCxCDetalle
' rows. Lines repeat Emp_Id, TipoDoc_id, Suc_Id, Cadena_id and Documento, but copying those values
' is left to whoever builds the lines; the lines have no Caja_Id or Factura_Id at all. Nothing
' here validates, converts or computes any value.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas

Public Class TRegSAPNotasCxC
    ''' <summary>
    ''' The empty constructor leaves Integers at 0, Strings and Detalle as Nothing, and both dates
    ''' at DateTime.MinValue. A list must be assigned to Detalle before rows can be added.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get

        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Dim _Emp_Id As Integer

    Public Property TipoDoc_id() As Integer
        Get
            Return _TipoDoc_id
        End Get

        Set(ByVal Value As Integer)
            _TipoDoc_id = Value
        End Set
    End Property
    Dim _TipoDoc_id As Integer

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get

        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Dim _Suc_Id As Integer

    Public Property Cadena_id() As Integer
        Get
            Return _Cadena_id
        End Get

        Set(ByVal Value As Integer)
            _Cadena_id = Value
        End Set
    End Property
    Dim _Cadena_id As Integer

    ''' <summary>
    ''' Asiento_id is an Integer here, but Asiento_Id on TRegSAPNotasCxCDetalle is a String, so
    ''' matching a header to its lines needs a conversion. For example, header value 42 equals line
    ''' value "42" only after something like 42.ToString().
    ''' </summary>
    Public Property Asiento_id() As Integer
        Get
            Return _Asiento_id
        End Get

        Set(ByVal Value As Integer)
            _Asiento_id = Value
        End Set
    End Property
    Dim _Asiento_id As Integer

    ''' <summary>
    ''' Caja_Id and Factura_Id exist only on this header, since TRegSAPNotasCxCDetalle has no fields
    ''' for them. Code working from a row alone must fetch these values from the header.
    ''' </summary>
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get

        Set(ByVal Value As Integer)
            _Caja_Id = Value
        End Set
    End Property
    Dim _Caja_Id As Integer


    Public Property Factura_Id() As String
        Get
            Return _Factura_Id
        End Get

        Set(ByVal Value As String)
            _Factura_Id = Value
        End Set
    End Property
    Dim _Factura_Id As String

    Public Property Documento() As String
        Get
            Return _Documento
        End Get

        Set(ByVal Value As String)
            _Documento = Value
        End Set
    End Property
    Dim _Documento As String

    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get

        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property
    Dim _Cliente_Id As Integer

    Public Property Cliente_Codigo_Interfaz() As String
        Get
            Return _Cliente_Codigo_Interfaz
        End Get

        Set(ByVal Value As String)
            _Cliente_Codigo_Interfaz = Value
        End Set
    End Property
    Dim _Cliente_Codigo_Interfaz As String

    ''' <summary>
    ''' The two dates are stored independently, with no ordering check, and read as
    ''' DateTime.MinValue until set.
    ''' </summary>
    Public Property Factura_Fecha() As DateTime
        Get
            Return _Factura_Fecha
        End Get

        Set(ByVal Value As DateTime)
            _Factura_Fecha = Value
        End Set
    End Property
    Dim _Factura_Fecha As DateTime

    Public Property Factura_Vencimiento() As DateTime
        Get
            Return _Factura_Vencimiento
        End Get

        Set(ByVal Value As DateTime)
            _Factura_Vencimiento = Value
        End Set
    End Property
    Dim _Factura_Vencimiento As DateTime

    Public Property Moneda_id() As Integer
        Get
            Return _Moneda_id
        End Get

        Set(ByVal Value As Integer)
            _Moneda_id = Value
        End Set
    End Property
    Dim _Moneda_id As Integer

    ''' <summary>
    ''' Moneda_Codigo_Interfaz and Vendedor_Codigo_Interfaz sit beside their Integer ids with no
    ''' lookup or consistency check between each pair.
    ''' </summary>
    Public Property Moneda_Codigo_Interfaz() As String
        Get
            Return _Moneda_Codigo_Interfaz
        End Get

        Set(ByVal Value As String)
            _Moneda_Codigo_Interfaz = Value
        End Set
    End Property
    Dim _Moneda_Codigo_Interfaz As String

    Public Property Vendedor_Id() As Integer
        Get
            Return _Vendedor_Id
        End Get

        Set(ByVal Value As Integer)
            _Vendedor_Id = Value
        End Set
    End Property
    Dim _Vendedor_Id As Integer

    Public Property Vendedor_Codigo_Interfaz() As String
        Get
            Return _Vendedor_Codigo_Interfaz
        End Get

        Set(ByVal Value As String)
            _Vendedor_Codigo_Interfaz = Value
        End Set
    End Property
    Dim _Vendedor_Codigo_Interfaz As String

    ''' <summary>
    ''' Numero_Factura_SAP is an Integer that starts at 0, so an unset value looks the same as a
    ''' stored 0.
    ''' </summary>
    Public Property Numero_Factura_SAP() As Integer
        Get
            Return _Numero_Factura_SAP
        End Get

        Set(ByVal Value As Integer)
            _Numero_Factura_SAP = Value
        End Set
    End Property
    Dim _Numero_Factura_SAP As Integer

    ''' <summary>
    ''' Comentario is a free String kept as assigned and is Nothing until set.
    ''' TRegSAPFacturaEncabezado has no matching field.
    ''' </summary>
    Public Property Comentario() As String
        Get
            Return _Comentario
        End Get

        Set(ByVal Value As String)
            _Comentario = Value
        End Set
    End Property
    Dim _Comentario As String

    Public Property Codigo_Clase() As String
        Get
            Return _Codigo_Clase
        End Get

        Set(ByVal Value As String)
            _Codigo_Clase = Value
        End Set
    End Property
    Dim _Codigo_Clase As String

    ''' <summary>
    ''' The getter hands out the stored list itself and the setter keeps the caller's list, so
    ''' changes made through either reference are seen by both.
    ''' </summary>
    Public Property Detalle() As List(Of TRegSAPNotasCxCDetalle)
        Get
            Return _Detalle
        End Get

        Set(ByVal Value As List(Of TRegSAPNotasCxCDetalle))
            _Detalle = Value
        End Set
    End Property
    Dim _Detalle As List(Of TRegSAPNotasCxCDetalle)


    ''' <summary>
    ''' This pair mirrors the Factura header: an Integer flag-like field and a String number, stored
    ''' separately with nothing linking their values.
    ''' </summary>
    Public Property Factura_Devuelta() As Integer
        Get
            Return _Factura_Devuelta
        End Get

        Set(ByVal Value As Integer)
            _Factura_Devuelta = Value
        End Set
    End Property
    Dim _Factura_Devuelta As Integer

    Public Property Numero_Factura_Devuelta() As String
        Get
            Return _Numero_Factura_Devuelta
        End Get

        Set(ByVal Value As String)
            _Numero_Factura_Devuelta = Value
        End Set
    End Property
    Dim _Numero_Factura_Devuelta As String


End Class
End Namespace
