' Keeps one transport entry, an Integer identifier and name per Emp_Id with a last-update date, as
' four private fields behind pass-through properties. Its shape is the same as TRegIncoterm.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTransporte
    Private _Emp_Id As Integer
    Private _Transporte_Id As Integer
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
    Public Property Transporte_Id As Integer
        Set(value As Integer)
            _Transporte_Id = value
        End Set

        Get
            Return _Transporte_Id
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
    ''' Resets the record so it can be reused: the name becomes an empty string rather than Nothing,
    ''' and the date becomes 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Transporte_Id = 0
        _Nombre = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
