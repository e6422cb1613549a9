' Holds one provider entry for an article within a company, including the provider's display name
' and an integer order value. The properties expose each field directly, and Initialize clears
' them for reuse.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioArticuloXProveedor

#Region "Variables Locales"

    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Prov_Id As Integer
    Private _Prov_Nombre As String
    ''' <summary>
    ''' Ordering value for this article-provider row. Nothing here enforces uniqueness, so two
    ''' entries can share the same order.
    ''' </summary>
    Private _PAxP_Orden As Integer

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The name is stored alongside Prov_Id, not derived from it. Setting one leaves the other
    ''' unchanged, so callers must keep the two matching.
    ''' </summary>
    Property Prov_Nombre() As String
        Get
            Return _Prov_Nombre
        End Get
        Set(ByVal value As String)
            _Prov_Nombre = value
        End Set
    End Property

    Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Property PAxP_Orden() As Integer
        Get
            Return _PAxP_Orden
        End Get
        Set(ByVal value As Integer)
            _PAxP_Orden = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets the ids and PAxP_Orden to 0 and Articulo_Id and Prov_Nombre to "".
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Id = ""
        _Prov_Id = 0
        _Prov_Nombre = ""
        _PAxP_Orden = 0
    End Sub

End Class
End Namespace
