' Holds a status row for an Emp_Id and a string Estatus_Id, with a name and last-update date, and
' Initialize gives every field a defined value.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegExpEstatus

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    
    Private _Estatus_Id As String
    Public Property Estatus_Id() As String
        Get
            Return _Estatus_Id
        End Get
        Set(ByVal Value As String)
            _Estatus_Id = Value
        End Set
    End Property


    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()

        _Emp_Id = 0
        _Estatus_Id = ""
        _Nombre = ""
        ' The string converts to a Date implicitly, which needs Option Strict Off; the 1900/01/01
        ' literal then serves as the empty date instead of Date.MinValue.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
