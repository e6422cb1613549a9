' Follows the same shape as TRegNivel1 but adds a second id and a second title, so it holds
' Emp_id, Nivel1_id and Nivel2_id plus one title string per level and a name. The properties only
' store and return values. Nothing here ties Nivel1_id or Titulo_Nivel1 to any TRegNivel1
' instance, so the caller must keep them consistent.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel2
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Each title is a copied string value, so a level-one title changed elsewhere later does not
    ''' alter the one already stored in this object.
    ''' </summary>
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(value As Integer)
            _Nivel1_id = value
        End Set
    End Property
    Public Property Nivel2_id() As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(value As Integer)
            _Nivel2_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set(value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2() As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set(value As String)
            _Titulo_Nivel2 = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all six fields, numbers to 0 and strings to "", so an object that is reused for
    ''' another record does not keep a previous title.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Nivel1_id = 0
        _Nivel2_id = 0
        _Nombre = ""
        _Titulo_Nivel1 = ""
        _Titulo_Nivel2 = ""
    End Sub
End Class
End Namespace
