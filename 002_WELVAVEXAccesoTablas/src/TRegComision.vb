' Carries one Comision record: company and commission ids, a name, three Boolean flags, an integer
' Calculo and an update date. The properties pass values straight through to private fields.
' Initialize gives each field a defined default.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegComision

    Private _Emp_Id As Integer      ''int Not NULL,
    Private _Comision_Id As Integer      ''int Not NULL,
    Private _Nombre As String      ''varchar(35) Null,
    ''' <summary>
    ''' Contado, Creditos and Recibos are independent Booleans, and any combination is accepted,
    ''' including all three False.
    ''' </summary>
    Private _Contado As Boolean      ''bit Not NULL,
    Private _Creditos As Boolean      ''bit Not NULL,
    Private _Recibos As Boolean      ''bit Not NULL,
    ''' <summary>
    ''' No set of allowed values is enforced for _Calculo, so any Integer is stored as given.
    ''' </summary>
    Private _Calculo As Integer      ''int Not Null,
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

    Public Property Nombre() As String      'varchar(35)
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Contado() As Boolean      'bit
        Get
            Contado = _Contado
        End Get
        Set(ByVal value As Boolean)
            _Contado = value
        End Set
    End Property

    Public Property Creditos() As Boolean      'bit
        Get
            Creditos = _Creditos
        End Get
        Set(ByVal value As Boolean)
            _Creditos = value
        End Set
    End Property

    Public Property Recibos() As Boolean      'bit
        Get
            Recibos = _Recibos
        End Get
        Set(ByVal value As Boolean)
            _Recibos = value
        End Set
    End Property
    Public Property Calculo() As Integer      'int
        Get
            Calculo = _Calculo
        End Get
        Set(ByVal value As Integer)
            _Calculo = value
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
    ''' Sets all three flags False, Calculo to 0, the name to empty and the update date to 1 January
    ''' 1900. Before it runs, Nombre is Nothing and the date is 1 January 0001.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Comision_Id = 0
        _Nombre = ""
        _Contado = False
        _Creditos = False
        _Recibos = False
        _Calculo = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
