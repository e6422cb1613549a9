' Holds one row that links a company, a client type and a tax as three integer keys, with
' properties that store and return values unchanged and a method that resets the row.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Same shape as TRegImpuestoExcentoCliente, but keyed by Tipo_ID instead of Cliente_ID. Initialize
''' sets every key to 0.
''' </summary>
Public Class TRegImpuestoExcentoTipoCliente
    Private _Emp_ID As Integer
    Private _Tipo_ID As Integer
    Private _Impuesto_ID As Integer

    Public Property Emp_ID() As Integer
        Get
            Return _Emp_ID
        End Get
        Set(ByVal value As Integer)
            _Emp_ID = value
        End Set
    End Property

    Public Property Tipo_ID() As Integer
        Get
            Return _Tipo_ID
        End Get
        Set(ByVal value As Integer)
            _Tipo_ID = value
        End Set
    End Property

    Public Property Impuesto_ID() As Integer
        Get
            Return _Impuesto_ID
        End Get
        Set(ByVal value As Integer)
            _Impuesto_ID = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance already starts with every Integer field at 0, so Initialize matters only when
    ''' an instance is reused after its properties have been set.
    ''' </summary>
    Public Sub Initialize()
        _Emp_ID = 0
        _Tipo_ID = 0
        _Impuesto_ID = 0
    End Sub

End Class
End Namespace
