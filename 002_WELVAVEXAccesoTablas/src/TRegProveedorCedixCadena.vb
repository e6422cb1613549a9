' Ties a Prov_Id to a pair of Cedi_Id and Cadena_Id within one company, using four integer keys
' and no other data. Properties read and write the fields directly. Initialize zeroes all four so
' one instance can be reused for the next row.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedorCedixCadena
    Private _Emp_Id                             As Integer
    Private _Cedi_Id                            As Integer
    Private _Cadena_Id                          As Integer
    Private _Prov_Id                            As Integer

    ' [ Constructors ]
    Public Sub New()

    End Sub

    ' [ Properties ]
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Cedi_Id() As Integer
        Get
            Return _Cedi_Id
        End Get
        Set(ByVal value As Integer)
            _Cedi_Id = value
        End Set
    End Property
    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal value As Integer)
            _Cadena_Id = value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property
    ' [ Methods ]

    '  Initialize: Initializes the record object.
    Sub Initialize()
        ' Assigning Nothing to an Integer yields 0, so every key is 0 after this call. Callers
        ' cannot tell a reset record from one whose keys really are 0, and should fill all four
        ' keys before using the record.
        _Emp_Id                             = Nothing
        _Cedi_Id                            = Nothing
        _Cadena_Id                          = Nothing
        _Prov_Id                            = Nothing
    End Sub ' Initialize

End Class
End Namespace
