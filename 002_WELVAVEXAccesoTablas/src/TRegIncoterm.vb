' Keeps one Incoterm entry, an identifier and name scoped by Emp_Id with a last-update date, as
' four private fields behind pass-through properties. Initialize clears them so the object can be
' reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegIncoterm
    Private _Emp_Id As Integer
    Private _Incoterm_Id As Integer
    Private _Nombre As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Incoterm_Id As Integer
        Set(value As Integer)
            _Incoterm_Id = value
        End Set

        Get
            Return _Incoterm_Id
        End Get
    End Property
    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set

        Get
            Return _Nombre
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    ''' <summary>
    ''' The name becomes an empty string instead of the Nothing a new instance holds, and the date
    ''' becomes 1900-01-01.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Incoterm_Id = 0
        _Nombre = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
