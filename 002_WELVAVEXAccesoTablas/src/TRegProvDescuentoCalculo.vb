' Holds one discount definition for a Prov within a company, keyed by Emp_Id, Prov_Id and
' DefDesc_Id as the XML comments state, with a name, an order, a type code, a tax flag and a
' last-update date. Properties only store and return their fields, and Orden is a plain Integer,
' so any sorting by it happens outside this class. Initialize is where the non-empty defaults come
' from.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProvDescuentoCalculo

    Private _Emp_Id As Integer
	''' <summary>
	''' Emp_Id Integer llave primaria
	''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Prov_Id As Integer
	''' <summary>
	''' Prov_Id Integer llave primaria
	''' </summary>
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Integer)
            _Prov_Id = Value
        End Set
    End Property

    Private _DefDesc_Id As Integer
	''' <summary>
	''' DefDesc_Id Integer llave primaria
	''' </summary>
    Public Property DefDesc_Id() As Integer
        Get
            Return _DefDesc_Id
        End Get
        Set(ByVal Value As Integer)
            _DefDesc_Id = Value
        End Set
    End Property

    Private _Nombre As String
	''' <summary>
	''' Nombre String 
	''' </summary>
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property

    Private _Orden As Integer
	''' <summary>
	''' Orden Integer 
	''' </summary>
    Public Property Orden() As Integer
        Get
            Return _Orden
        End Get
        Set(ByVal Value As Integer)
            _Orden = Value
        End Set
    End Property

    Private _Tipo As String
	''' <summary>
	''' Tipo String 
	''' </summary>
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As String)
            _Tipo = Value
        End Set
    End Property

    Private _Aplica_Impuesto As Boolean
	''' <summary>
	''' Aplica_Impuesto Boolean 
	''' </summary>
    Public Property Aplica_Impuesto() As Boolean
        Get
            Return _Aplica_Impuesto
        End Get
        Set(ByVal Value As Boolean)
            _Aplica_Impuesto = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
	''' <summary>
	''' Fec_Actualizacion Date 
	''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Call after New: before it, Tipo is Nothing and Aplica_Impuesto is False, which differ from
    ''' the values this method sets.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Prov_Id = 0
        _DefDesc_Id = 0
        _Nombre = ""
        _Orden = 0
        ' Unlike the other fields, Tipo resets to "S" and Aplica_Impuesto to True rather than to
        ' empty or False, so a freshly reset record is not blank, and code testing for an empty
        ' Tipo will not find one.
        _Tipo = "S"
        _Aplica_Impuesto = True
        ' Implicit String-to-Date conversion, which needs Option Strict Off, giving the same
        ' 1900/01/01 date as the sibling classes.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
