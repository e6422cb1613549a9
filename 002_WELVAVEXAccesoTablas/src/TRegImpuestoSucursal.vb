' Carries one record tying an Impuesto_Id to a Suc_Id: a Porcentaje, flags for sale and purchase,
' an update date and a Consecutivo. The properties pass values through unchanged. Initialize sets
' zeros, False flags and 1 January 1900.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegImpuestoSucursal

    Private _Emp_Id As Integer      ''int Not NULL,
    Private _Impuesto_Id As Integer      ''int Not NULL,
    Private _Suc_Id As Integer      ''int Not NULL,
    ''' <summary>
    ''' Porcentaje is stored exactly as given. Whether 15 or 0.15 stands for fifteen percent is not
    ''' fixed in this class.
    ''' </summary>
    Private _Porcentaje As Double      ''float Not NULL,
    ''' <summary>
    ''' Aplica_Venta and Aplica_Compra are independent, so a record may have both True, both False
    ''' or either one alone.
    ''' </summary>
    Private _Aplica_Venta As Boolean      ''bit Not NULL,
    Private _Aplica_Compra As Boolean      ''bit Not NULL,
    Private _Fec_Actualizacion As Date      ''datetime Not Null,
    ''' <summary>
    ''' _Consecutivo has no column note and is a Long, while the other ids are Integer. Initialize
    ''' resets it to 0 along with the rest.
    ''' </summary>
    Private _Consecutivo As Long

    Public Property Emp_Id() As Integer      'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Impuesto_Id() As Integer      'int
        Get
            Impuesto_Id = _Impuesto_Id
        End Get
        Set(ByVal value As Integer)
            _Impuesto_Id = value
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

    Public Property Porcentaje() As Double      'float
        Get
            Porcentaje = _Porcentaje
        End Get
        Set(ByVal value As Double)
            _Porcentaje = value
        End Set
    End Property

    Public Property Aplica_Venta() As Boolean      'bit
        Get
            Aplica_Venta = _Aplica_Venta
        End Get
        Set(ByVal value As Boolean)
            _Aplica_Venta = value
        End Set
    End Property

    Public Property Aplica_Compra() As Boolean      'bit
        Get
            Aplica_Compra = _Aplica_Compra
        End Get
        Set(ByVal value As Boolean)
            _Aplica_Compra = value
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
    Public Property Consecutivo() As Long
        Get
            Consecutivo = _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field. Before it runs, the update date is 1 January 0001.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Impuesto_Id = 0
        _Suc_Id = 0
        _Porcentaje = 0
        _Aplica_Venta = False
        _Aplica_Compra = False
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
