' Holds one row linking a question to a branch for a company, with an active flag.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPreguntaXSucursal


    Private _Emp_Id As Integer
    Private _Pregunta_Id As Integer
    Private _Suc_Id As Integer
    Private _Activo As Boolean


    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property


    ''' <summary>
    ''' This property is declared without parentheses, which VB treats exactly like Pregunta_Id().
    ''' </summary>
    Public Property Pregunta_Id As Integer
        Get
            Return _Pregunta_Id
        End Get
        Set(ByVal value As Integer)
            _Pregunta_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return Me._Activo
        End Get
        Set(ByVal value As Boolean)
            Me._Activo = value
        End Set
    End Property
    Public Sub Initialize()

        _Emp_Id = 0
        _Pregunta_Id = 0
        _Suc_Id = 0
        ' The numeric 0 is converted implicitly to Boolean and gives False; any nonzero number
        ' would give True.
        _Activo = 0
    End Sub

End Class
End Namespace
