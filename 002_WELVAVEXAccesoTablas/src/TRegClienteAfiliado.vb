' Holds one affiliate attached to a customer in a company: the affiliate's id, name, internal code
' and relationship text. Each property reads or writes its field with no checks, and Initialize
' clears all six fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegClienteAfiliado

    Dim _Emp_Id As Integer
    Dim _Cliente_Id As Integer
    Dim _Afiliado_Id As Integer
    Dim _Afiliado_Nombre As String
    Dim _Afiliado_CodigoInterno As String
    ''' <summary>
    ''' The relationship is free text; no list of allowed values is enforced here.
    ''' </summary>
    Dim _Afiliado_Parentesco As String

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Cliente_Id() As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property

    Public Property Afiliado_Id() As Integer
        Get
            Afiliado_Id = _Afiliado_Id
        End Get
        Set(ByVal Value As Integer)
            _Afiliado_Id = Value
        End Set
    End Property

    Public Property Afiliado_Nombre() As String
        Get
            Afiliado_Nombre = _Afiliado_Nombre
        End Get
        Set(ByVal Value As String)
            _Afiliado_Nombre = Value
        End Set
    End Property

    Public Property Afiliado_CodigoInterno() As String
        Get
            Afiliado_CodigoInterno = _Afiliado_CodigoInterno
        End Get
        Set(ByVal Value As String)
            _Afiliado_CodigoInterno = Value
        End Set
    End Property

    Public Property Afiliado_Parentesco() As String
        Get
            Afiliado_Parentesco = _Afiliado_Parentesco
        End Get
        Set(ByVal Value As String)
            _Afiliado_Parentesco = Value
        End Set
    End Property

    ''' <summary>
    ''' Strings are reset to empty rather than Nothing, so string operations on a reset instance do
    ''' not hit a null reference.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Cliente_Id = 0
        _Afiliado_Id = 0
        _Afiliado_Nombre = ""
        _Afiliado_CodigoInterno = ""
        _Afiliado_Parentesco = ""
    End Sub

End Class
End Namespace
