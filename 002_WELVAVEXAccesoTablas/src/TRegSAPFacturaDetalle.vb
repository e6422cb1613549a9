' Holds one detail line of a TRegSAPFacturaEncabezado as plain read/write properties, each backed
' by one private field, with no validation or computed values. Lines are collected in the header's
' Detalle list and keep no reference back to it; Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id
' and Documento repeat the header's own key fields. Nothing here copies those keys from the header
' or keeps them in step, so they match only if whoever builds the line sets them. A new instance
' starts with 0, False or Nothing in every field.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSAPFacturaDetalle

    ''' <summary>
    ''' A line has no object link to its header, so equal values in these key fields are the only
    ''' connection between the two.
    ''' </summary>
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

    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get

        Set(ByVal Value As Integer)
            _Caja_Id = Value
        End Set
    End Property
    Dim _Caja_Id As Integer

    ''' <summary>
    ''' Factura_Id is a String, while the other key ids are Integer. It reads as Nothing until set,
    ''' so comparisons on it must allow for Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' NumLinea is stored as given and starts at 0. Nothing here checks that it is unique or
    ''' consecutive within a header's Detalle list.
    ''' </summary>
    Public Property NumLinea() As Integer
        Get
            Return _NumLinea
        End Get

        Set(ByVal Value As Integer)
            _NumLinea = Value
        End Set
    End Property
    Dim _NumLinea As Integer

    ''' <summary>
    ''' Cuenta_Conta and the five Centro_Costo fields are free strings kept exactly as assigned,
    ''' with no trimming, length limit or format check.
    ''' </summary>
    Public Property Cuenta_Conta() As String
        Get
            Return _Cuenta_Conta
        End Get

        Set(ByVal Value As String)
            _Cuenta_Conta = Value
        End Set
    End Property
    Dim _Cuenta_Conta As String

    Public Property Centro_Costo() As String
        Get
            Return _Centro_Costo
        End Get

        Set(ByVal Value As String)
            _Centro_Costo = Value
        End Set
    End Property
    Dim _Centro_Costo As String


    ''' <summary>
    ''' Centro_Costo2 to Centro_Costo5 are independent of one another, so any of them can be set
    ''' while an earlier one stays Nothing.
    ''' </summary>
    Public Property Centro_Costo2() As String
        Get
            Return _Centro_Costo2
        End Get

        Set(ByVal Value As String)
            _Centro_Costo2 = Value
        End Set
    End Property
    Dim _Centro_Costo2 As String

    Public Property Centro_Costo3() As String
        Get
            Return _Centro_Costo3
        End Get

        Set(ByVal Value As String)
            _Centro_Costo3 = Value
        End Set
    End Property
    Dim _Centro_Costo3 As String

    Public Property Centro_Costo4() As String
        Get
            Return _Centro_Costo4
        End Get

        Set(ByVal Value As String)
            _Centro_Costo4 = Value
        End Set
    End Property
    Dim _Centro_Costo4 As String


    Public Property Centro_Costo5() As String
        Get
            Return _Centro_Costo5
        End Get

        Set(ByVal Value As String)
            _Centro_Costo5 = Value
        End Set
    End Property
    Dim _Centro_Costo5 As String
    ''' <summary>
    ''' Monto is a Double with no sign or range check. Credito is a separate flag, and the class
    ''' never negates Monto because of it, so 100 with Credito True and 100 with Credito False
    ''' differ only in the flag.
    ''' </summary>
    Public Property Monto() As Double
        Get
            Return _Monto
        End Get

        Set(ByVal Value As Double)
            _Monto = Value
        End Set
    End Property
    Dim _Monto As Double

    Public Property Credito() As Boolean
        Get
            Return _Credito
        End Get

        Set(ByVal Value As Boolean)
            _Credito = Value
        End Set
    End Property
    Dim _Credito As Boolean

    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get

        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property
    Dim _Descripcion As String

    ''' <summary>
    ''' Requiere_Impuesto and Impuesto_Exento are set independently, and the class does not check
    ''' that they agree.
    ''' </summary>
    Public Property Requiere_Impuesto() As Boolean
        Get
            Return _Requiere_Impuesto
        End Get

        Set(ByVal Value As Boolean)
            _Requiere_Impuesto = Value
        End Set
    End Property
    Dim _Requiere_Impuesto As Boolean

    Public Property Impuesto_Exento() As String
        Get
            Return _Impuesto_Exento
        End Get

        Set(ByVal Value As String)
            _Impuesto_Exento = Value
        End Set
    End Property
    Dim _Impuesto_Exento As String

    ''' <summary>
    ''' Orden is a plain Integer starting at 0. Nothing in these classes sorts the Detalle list by
    ''' it.
    ''' </summary>
    Public Property Orden() As Integer
        Get
            Return _Orden
        End Get

        Set(ByVal Value As Integer)
            _Orden = Value
        End Set
    End Property
    Dim _Orden As Integer

    ''' <summary>
    ''' Tipo_Cuenta has no counterpart in TRegSAPNotasCxCDetalle, so code that maps both line types
    ''' alike must handle this field separately.
    ''' </summary>
    Public Property Tipo_Cuenta() As Integer
        Get
            Return _Tipo_Cuenta
        End Get

        Set(ByVal Value As Integer)
            _Tipo_Cuenta = Value
        End Set
    End Property
    Dim _Tipo_Cuenta As Integer


End Class
End Namespace
