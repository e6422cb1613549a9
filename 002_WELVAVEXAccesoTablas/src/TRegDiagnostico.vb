' Holds one diagnosis entry for a company: a text id, a name and an update timestamp, each behind
' a plain get/set property. Initialize clears both strings, zeroes Emp_Id and sets the timestamp
' from a string literal.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDiagnostico
    Private _Emp_Id As Integer
    ''' <summary>
    ''' The id is a String rather than a number, so an id with leading zeros keeps them.
    ''' </summary>
    Private _Diagnostico_Id As String
    Private _Diagnostico_Nombre As String
    Private _Diagnostico_Fec_Actualizacion As DateTime

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Diagnostico_Id As String
        Get
            Return _Diagnostico_Id
        End Get
        Set(value As String)
            _Diagnostico_Id = value
        End Set
    End Property

    Public Property Diagnostico_Nombre As String
        Get
            Return _Diagnostico_Nombre
        End Get
        Set(value As String)
            _Diagnostico_Nombre = value
        End Set
    End Property

    Public Property Diagnostico_Fec_Actualizacion As DateTime
        Get
            Return _Diagnostico_Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Diagnostico_Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Diagnostico_Id = ""
        _Diagnostico_Nombre = ""
        ' The literal becomes a DateTime through implicit conversion, which requires Option Strict
        ' off.
        _Diagnostico_Fec_Actualizacion = "1900/01/01"
    End Sub


End Class
End Namespace
