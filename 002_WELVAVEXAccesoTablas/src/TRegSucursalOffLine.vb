' Holds Emp_id, Suc_id, Usuario_id and a Fecha date as plain get/set properties, reset by
' Initialize.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalOffLine
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Usuario_id As Integer
    ''' <summary>
    ''' Fecha is a Date value, so it can never be Nothing. Before Initialize it reads as year 1;
    ''' after it, as 1900.
    ''' </summary>
    Private _Fecha As Date

    Public Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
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

    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property


    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Usuario_id = 0
        ' Fecha starts at the fixed 1900 day through an implicit String-to-Date conversion. As a
        ' Date it also carries a time, which this literal sets to midnight.
        _Fecha = "1900/01/01"
    End Sub
End Class
End Namespace
