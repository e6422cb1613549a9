' Carries one Direcciones record: company id, Entrega_id, a name, an address and an update date.
' The properties pass values through, and Initialize sets empty strings, zero ids and 1 January
' 1900.
Imports System.Data.SqlClient


Namespace WELVAVEX.AccesoTablas
Public Class TRegDirecciones


    Private _Emp_id As Integer     ''int Not NULL,
    Private _Entrega_id As Integer     ''int Not NULL,
    ''' <summary>
    ''' Nombre and Direccion are not trimmed or length-checked, so a value longer than the 50
    ''' characters noted is kept in full here.
    ''' </summary>
    Private _Nombre As String     ''varchar(50) Null
    Private _Direccion As String     ''varchar(50) Null
    Private _Fec_Actualizacion As Date     ''datetime Not Null,


    Public Property Emp_id() As Integer     'int
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Entrega_id() As Integer     'int
        Get
            Entrega_id = _Entrega_id
        End Get
        Set(ByVal value As Integer)
            _Entrega_id = value
        End Set
    End Property
    Public Property Nombre() As String    'varchar(50)
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Direccion() As String    'varchar(50)
        Get
            Return _Direccion
        End Get
        Set(ByVal value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date     'datetime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all five fields. Before it runs, both strings are Nothing rather than empty.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Entrega_id = 0
        _Nombre = ""
        _Direccion = ""
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
