' Holds one online-store item category row: company, category number and name, exposed as
' pass-through properties. Initialize sets both numbers to 0 and the name to an empty string.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCategoriaArticuloEcommerce

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: ECmmC010 CATEGORIAS DE ARTICULOS ***
    '*************************************************************************************************

    '*************************************************************************************************
    '*** DEFINICION DE ATRIBUTOS                                                                     ***.
    '*************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Categoria_Id As Integer
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Nombre is Nothing on a new instance until Initialize or a caller sets it.
    ''' </summary>
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' The three assignments are independent, so their order does not matter.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Categoria_Id = 0
        _Nombre = ""
    End Sub

End Class
End Namespace
