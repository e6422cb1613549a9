' Holds one format header for a company: a numeric format id, a name and an Interno flag, each
' behind a plain get/set property. TRegFormatoDatamatrixDetalle has Emp_Id and Id_Formato fields
' with the same names, but this class holds no list of those rows.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFormatoDataMatrix
    Private _Emp_Id As Integer
    Private _Id_Formato As Integer
    Private _Nombre As String
    Private _Interno As Boolean

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Id_Formato As Integer
        Get
            Return _Id_Formato
        End Get
        Set(value As Integer)
            _Id_Formato = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Interno As Boolean
        Get
            Return _Interno
        End Get
        Set(value As Boolean)
            _Interno = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all four fields. Interno becomes False and Nombre becomes an empty string.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Id_Formato = 0
        _Nombre = ""
        _Interno = False
    End Sub

End Class
End Namespace
