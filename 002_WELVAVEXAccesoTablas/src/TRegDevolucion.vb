' Holds a return document. It carries its own keys (company, type, branch, till and a Long return
' number) and the keys of the invoice it refers to (branch, till, a Long invoice number, a
' sub-document and the invoice type). It also holds the customer, user and seller as both ids and
' names, a date, the Total, Saldo and Gastado amounts, and a DataSet of detail lines. Properties
' are plain pass-throughs, so ids and names are set independently and Saldo is not derived from
' Total and Gastado. Initialize gives the two document-type fields fixed enum values, while the
' auto-property FacturaClase is not reset.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegDevolucion


    'Declaraciones Locales
    Private _Emp_Id As Integer
    ''' <summary>
    ''' _TipoDoc_id and _TipoDoc_Factura use the TTipoDoc enumeration. Initialize sets them to
    ''' Devolucion and Factura_Contado, so a freshly reset record already carries those two types.
    ''' </summary>
    Private _TipoDoc_id As TTipoDoc
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    ''' <summary>
    ''' Devolucion_Id and Factura_Id are Long while the other ids are Integer. Values above
    ''' Integer.MaxValue fit here, but CInt on them elsewhere would throw OverflowException.
    ''' </summary>
    Private _Devolucion_Id As Long
    ''' <summary>
    ''' The invoice's branch, till, number and sub-document are kept apart from Suc_Id and Caja_Id,
    ''' so they may differ, and nothing in this class compares them.
    ''' </summary>
    Private _Suc_Factura As Integer
    Private _Caja_Factura As Integer
    Private _Factura_Id As Long
    Private _SubDoc_Id_Factura_Id As Integer

    Private _Cliente_Id As Integer
    Private _Fecha As Date
    Private _Total As Double
    Private _Saldo As Double
    Private _Gastado As Double
    ''' <summary>
    ''' _Cliente, _Usuario and _Vendedor are name strings held beside their ids; setting an id does
    ''' not update its name.
    ''' </summary>
    Private _Cliente As String
    Private _Usuario As String
    Private _Vendedor As String
    Private _Usuario_Id As Integer
    Private _Vendedor_Id As Integer
    Private _TipoDoc_Factura As TTipoDoc

    ''' <summary>
    ''' _Detalle stores the assigned DataSet reference without copying it.
    ''' </summary>
    Private _Detalle As DataSet


    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property TipoDoc_id() As TTipoDoc
        Get
            Return (_TipoDoc_id)
        End Get
        Set(value As TTipoDoc)
            _TipoDoc_id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return (_Suc_Id)
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Caja_Id() As Integer
        Get
            Return (_Caja_Id)
        End Get
        Set(value As Integer)
            _Caja_Id = value
        End Set
    End Property
    Public Property Devolucion_Id() As Long
        Get
            Return (_Devolucion_Id)
        End Get
        Set(value As Long)
            _Devolucion_Id = value
        End Set
    End Property
    Public Property Suc_Factura() As Integer
        Get
            Return (_Suc_Factura)
        End Get
        Set(value As Integer)
            _Suc_Factura = value
        End Set
    End Property
    Public Property Caja_Factura() As Integer
        Get
            Return (_Caja_Factura)
        End Get
        Set(value As Integer)
            _Caja_Factura = value
        End Set
    End Property
    Public Property Factura_Id() As Long
        Get
            Return (_Factura_Id)
        End Get
        Set(value As Long)
            _Factura_Id = value
        End Set
    End Property
    Public Property SubDoc_Id_Factura_Id() As Integer
        Get
            Return (_SubDoc_Id_Factura_Id)
        End Get
        Set(value As Integer)
            _SubDoc_Id_Factura_Id = value
        End Set
    End Property
    Public Property Cliente_Id() As Integer
        Get
            Return (_Cliente_Id)
        End Get
        Set(value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return (_Fecha)
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Return (_Total)
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property
    Public Property Saldo() As Double
        Get
            Return (_Saldo)
        End Get
        Set(value As Double)
            _Saldo = value
        End Set
    End Property
    Public Property Gastado() As Double
        Get
            Return (_Gastado)
        End Get
        Set(value As Double)
            _Gastado = value
        End Set
    End Property
    Public Property Cliente() As String
        Get
            Return (_Cliente)
        End Get
        Set(value As String)
            _Cliente = value
        End Set
    End Property
    Public Property Vendedor_Id() As Integer
        Get
            Return (_Vendedor_Id)
        End Get
        Set(value As Integer)
            _Vendedor_Id = value
        End Set
    End Property
    Public Property Vendedor() As String
        Get
            Return (_Vendedor)
        End Get
        Set(value As String)
            _Vendedor = value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return (_Usuario_Id)
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property
    Public Property Usuario() As String
        Get
            Return (_Usuario)
        End Get
        Set(value As String)
            _Usuario = value
        End Set
    End Property
    Public Property TipoDoc_Factura() As TTipoDoc
        Get
            Return (_TipoDoc_Factura)
        End Get
        Set(value As TTipoDoc)
            _TipoDoc_Factura = value
        End Set
    End Property
    Public Property Detalle() As DataSet
        Get
            Return (_Detalle)
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    ''' <summary>
    ''' Ids and amounts go to 0, the three names to an empty string and the date to 1 January 1900.
    ''' _Detalle goes to Nothing without the DataSet being disposed.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _TipoDoc_id = TTipoDoc.Devolucion
        _Suc_Id = Nothing
        _Caja_Id = Nothing
        _Devolucion_Id = Nothing
        _Suc_Factura = Nothing
        _Caja_Factura = Nothing
        _Factura_Id = Nothing
        _SubDoc_Id_Factura_Id = Nothing
        _Cliente_Id = Nothing
        _Usuario_Id = Nothing
        _Vendedor_Id = Nothing
        _Cliente = ""
        _Vendedor = ""
        _Usuario = ""
        _Fecha = CDate("1900/01/01")
        _Total = Nothing
        _Saldo = Nothing
        _Gastado = Nothing
        _TipoDoc_Factura = TTipoDoc.Factura_Contado
        _Detalle = Nothing
    End Sub
    ' Part 020: the Factura_Clase of the returned document.
    Public Property FacturaClase As Integer
End Class
End Namespace
