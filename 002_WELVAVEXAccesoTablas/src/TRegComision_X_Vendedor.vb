' Carries one record keyed by company, Comision, Suc_Id and Vendedor_Id, with separate Contado and
' Credito amounts and an update date. The properties only read and write fields. Initialize zeroes
' every number and sets the date to 1 January 1900.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegComision_X_Vendedor

    Private _Emp_Id As Integer      ''int Not NULL,
    Private _Comision_Id As Integer      ''int Not NULL,
    Private _Suc_Id As Integer      ''int Not NULL,
    Private _Vendedor_Id As Integer      ''int Not NULL,
    ''' <summary>
    ''' The column notes allow NULL for Contado and Credito, but a Double cannot hold NULL. A NULL
    ''' from the database must therefore become a number, such as 0, before it is stored here.
    ''' </summary>
    Private _Contado As Double      ''float Null,
    Private _Credito As Double      ''float Null,
    Private _Fec_Actualizacion As Date      ''datetime Not Null

    Public Property Emp_Id() As Integer      'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Comision_Id() As Integer      'int
        Get
            Comision_Id = _Comision_Id
        End Get
        Set(ByVal value As Integer)
            _Comision_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer      'int
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Vendedor_Id() As Integer      'int
        Get
            Vendedor_Id = _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
        End Set
    End Property

    Public Property Contado() As Double      'float
        Get
            Contado = _Contado
        End Get
        Set(ByVal value As Double)
            _Contado = value
        End Set
    End Property
    Public Property Credito() As Double      'float
        Get
            Credito = _Credito
        End Get
        Set(ByVal value As Double)
            _Credito = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date      'datetime
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field. Before it runs, the update date is 1 January 0001 rather than 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Comision_Id = 0
        _Suc_Id = 0
        _Vendedor_Id = 0
        _Contado = 0
        _Credito = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
