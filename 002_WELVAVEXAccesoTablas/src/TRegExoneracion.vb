' Holds one exemption type for a company: a text id, a name and an update timestamp, each behind
' an unchecked get/set property. Initialize clears both strings, zeroes Emp_Id and sets the
' timestamp from a string literal.
Namespace WELVAVEX.AccesoTablas
Public Class TRegExoneracion
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Kept as a String, so the id is compared as text, and any leading zeros are preserved.
    ''' </summary>
    Private _Tipo_Exoneracion_Id As String
    Private _Exoneracion_Nombre As String
    Private _Exoneracion_Fec_Actualizacion As DateTime

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Tipo_Exoneracion_Id As String
        Get
            Return _Tipo_Exoneracion_Id
        End Get
        Set(value As String)
            _Tipo_Exoneracion_Id = value
        End Set
    End Property

    Public Property Exoneracion_Nombre As String
        Get
            Return _Exoneracion_Nombre
        End Get
        Set(value As String)
            _Exoneracion_Nombre = value
        End Set
    End Property

    Public Property Exoneracion_Fec_Actualizacion As DateTime
        Get
            Return _Exoneracion_Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Exoneracion_Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Tipo_Exoneracion_Id = ""
        _Exoneracion_Nombre = ""
        ' Assigns a string literal to a DateTime field, which depends on implicit conversion with
        ' Option Strict off.
        _Exoneracion_Fec_Actualizacion = "1900/01/01"
    End Sub


End Class
End Namespace
