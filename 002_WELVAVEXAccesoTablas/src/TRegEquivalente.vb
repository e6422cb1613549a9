' Holds a record linking an article to an equivalent article id within a company, with a sequence
' number, the article name and a flag marking the principal entry. Initialize puts every field
' into an empty state after construction.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegEquivalente
        Private _Consecutivo As Long
        Private _Emp_Id As Integer
        Private _Articulo_Id As String
        Private _Articulo_Nombre As String
        Private _Equivalente_Id As String
        ''' <summary>
        ''' The flag is stored as text while the Principal property exposes it as Boolean, so every
        ''' read and write goes through Visual Basic's implicit String-to-Boolean conversion, which
        ''' needs Option Strict Off.
        ''' </summary>
        Private _Principal As String

        Public Sub New()
        End Sub

        Property Consecutivo As Long
            Get
                Return _Consecutivo
            End Get
            Set(ByVal Value As Long)
                _Consecutivo = Value
            End Set
        End Property

        Property Emp_Id As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal Value As Integer)
                _Emp_Id = Value
            End Set
        End Property

        Property Articulo_Id As String
            Get
                Return _Articulo_Id
            End Get
            Set(ByVal Value As String)
                _Articulo_Id = Value
            End Set
        End Property

        Property Articulo_Nombre As String
            Get
                Return _Articulo_Nombre
            End Get
            Set(ByVal Value As String)
                _Articulo_Nombre = Value
            End Set
        End Property

        Property Equivalente_Id As String
            Get
                Return _Equivalente_Id
            End Get
            Set(ByVal Value As String)
                _Equivalente_Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Setting True stores the string "True", and reading converts "True" back to True;
        ''' Initialize assigns False, which is stored as "False".
        ''' </summary>
        Property Principal As Boolean
            Get
                Return _Principal
            End Get
            Set(ByVal Value As Boolean)
                _Principal = Value
            End Set
        End Property

        Public Sub Initialize()
            _Consecutivo = 0
            _Emp_Id = 0
            _Articulo_Id = ""
            _Articulo_Nombre = ""
            _Equivalente_Id = ""
            _Principal = False


        End Sub

    End Class

End Namespace
