' Holds one row linking a news item to a branch for a company, with an active flag. Fields
' declared with Dim at class level are private.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNoticiaSucursal
    Dim _Emp_Id As Integer
    Dim _Noticia_Id As Integer
    Dim _Suc_Id As Integer
    Dim _Activo As Boolean
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Noticia_Id() As Integer
        Get
            Return Me._Noticia_Id
        End Get
        Set(ByVal value As Integer)
            _Noticia_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the three ids. Activo is not assigned here, so after a call it keeps the value it
    ''' already had, which is False on a new instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Noticia_Id = 0
        _Suc_Id = 0
    End Sub
End Class
End Namespace
