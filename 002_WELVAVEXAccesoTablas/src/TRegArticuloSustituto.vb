' Carries the values of one Sustituto record as get/set properties over private fields, with no
' validation, conversion or database work of its own. Initialize puts every field back to zero or
' an empty string. Before it runs, the two String fields are Nothing rather than empty, so code
' that reads Sustituto_Nombre or Sustituto_Estado on a fresh instance without calling Initialize
' has to cope with Nothing.
Imports System
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloSustituto
    Private _Emp_Id As Integer
    Private _Sustituto_Id As Integer
    Private _Sustituto_Nombre As String
    Private _Sustituto_Estado As String
    Private _Usuario_id As Integer

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Sustituto_Id As Integer
        Get
            Return _Sustituto_Id
        End Get
        Set(ByVal value As Integer)
            _Sustituto_Id = value
        End Set
    End Property

    Public Property Sustituto_Nombre As String
        Get
            Return _Sustituto_Nombre
        End Get
        Set(value As String)
            _Sustituto_Nombre = value
        End Set
    End Property

    Public Property Sustituto_Estado As String
        Get
            Return _Sustituto_Estado
        End Get
        Set(value As String)
            _Sustituto_Estado = value
        End Set
    End Property

    Public Property Usuario_id As Integer
        Get
            Return _Usuario_id
        End Get
        Set(value As Integer)
            _Usuario_id = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all five fields so one instance can be reused for another record without carrying old
    ''' values.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Sustituto_Id = 0
        _Sustituto_Nombre = ""
        _Sustituto_Estado = ""
        _Usuario_id = 0
    End Sub
End Class
End Namespace
