' Holds an interface entry for a company and branch: Interfaz_Nombre, a String Interfaz_Id and an
' update timestamp. Interfaz_Id is text, so values are matched as strings and not as numbers.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCediTipoInterfaz
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Interfaz_Nombre As String
    Public Property Interfaz_Nombre() As String
        Get
            Return _Interfaz_Nombre
        End Get
        Set(ByVal value As String)
            _Interfaz_Nombre = value
        End Set
    End Property

    Private _Interfaz_Id As String
    Public Property Interfaz_Id() As String
        Get
            Return _Interfaz_Id
        End Get
        Set(ByVal value As String)
            _Interfaz_Id = value
        End Set
    End Property

    Private _Interfaz_Fec_Actualizacion As DateTime
    Public Property Interfaz_Fec_Actualizacion() As DateTime
        Get
            Return _Interfaz_Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            _Interfaz_Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Blanks both strings and sets the update date to January 1, 1900; without this call the
    ''' strings are Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Interfaz_Nombre = ""
        _Interfaz_Id = ""
        _Interfaz_Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
