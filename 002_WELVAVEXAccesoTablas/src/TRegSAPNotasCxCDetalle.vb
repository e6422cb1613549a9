' Holds one detail row of a TRegSAPNotasCxC record as plain read/write properties, each backed by
' one private field, with no logic of its own. Rows live in the header's Detalle list and hold no
' reference back to it. They are tied to it only by equal values in Emp_Id, TipoDoc_id, Suc_Id,
' Cadena_id, Asiento_Id and Documento, which the class never fills or checks. Its layout matches
' TRegSAPFacturaDetalle, minus Caja_Id, Factura_Id and Tipo_Cuenta and plus Cadena_id and
' Asiento_Id.
Namespace WELVAVEX.AccesoTablas

Public Class TRegSAPNotasCxCDetalle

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

    ''' <summary>
    ''' Cadena_id is an Integer that starts at 0, so a row whose key was never copied from the
    ''' header holds 0 rather than Nothing.
    ''' </summary>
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
    ''' Asiento_Id is a String here while the header's Asiento_id is an Integer. A row holds Nothing
    ''' until set, and comparing it with the header needs the Integer turned into text first.
    ''' </summary>
    Public Property Asiento_Id() As String
        Get
            Return _Asiento_Id
        End Get

        Set(ByVal Value As String)
            _Asiento_Id = Value
        End Set
    End Property
    Dim _Asiento_Id As String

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
    ''' NumLinea starts at 0 and is not checked for uniqueness or sequence across the rows of one
    ''' header.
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

    Public Property Cuenta_Conta() As String
        Get
            Return _Cuenta_Conta
        End Get

        Set(ByVal Value As String)
            _Cuenta_Conta = Value
        End Set
    End Property
    Dim _Cuenta_Conta As String

    ''' <summary>
    ''' Cuenta_Conta and the Centro_Costo fields are free strings stored exactly as given, each
    ''' independent of the others.
    ''' </summary>
    Public Property Centro_Costo() As String
        Get
            Return _Centro_Costo
        End Get

        Set(ByVal Value As String)
            _Centro_Costo = Value
        End Set
    End Property
    Dim _Centro_Costo As String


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
    ''' Monto is a Double with no sign or range rule. Credito is held apart and never changes the
    ''' sign of Monto, so the pair must be read together.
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
    ''' Requiere_Impuesto and Impuesto_Exento are independent, and the class does not check that
    ''' they agree.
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
    ''' Orden is stored as given and starts at 0. Nothing in these classes sorts Detalle by it.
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

End Class
End Namespace
