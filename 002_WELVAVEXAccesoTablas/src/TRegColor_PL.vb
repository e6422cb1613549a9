' Holds one color row as a company id, a color id and a name, with Initialize resetting each field
' to zero or an empty string.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegColor_PL
    ' Color Table Structure 
    ' ======================================================================
    Private _Emp_id As Integer
    Private _Color_id As Integer
    Private _Nombre As String 


    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Color_id() As Integer
        Get
            Return _Color_id
        End Get
        Set(ByVal Value As Integer)
            _Color_id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' No constructor in the class calls this, so until it runs Nombre is Nothing rather than an
    ''' empty string.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Color_id = 0
        _Nombre = "" 
    End Sub
End Class

End Namespace
