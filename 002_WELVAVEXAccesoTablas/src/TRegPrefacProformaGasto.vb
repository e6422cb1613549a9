' Holds one expense entry for an article on a prefactura or a proforma, with ids including Caja_Id
' and TipoDoc_Id, and Gasto_Valor, Gasto_Monto, Gasto_Impuesto and Gasto_Total as Double.
' Properties are direct pass-throughs, and nothing derives one amount from another. The nested
' tipoFactura enum gives the two document kinds the values 0 and 1. Initialize resets the fields
' it lists and sets Articulo_Id to the string "0".
Option Strict On
Option Explicit On 

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefacProformaGasto

    ''' <summary>
    ''' Separate type from the identically named enum in TRegPrefacProformaDetalleGastoArticulo.
    ''' Values cross between them only through an explicit conversion under Option Strict.
    ''' </summary>
    Public Enum tipoFactura
        Prefactura = 0
        Proforma = 1
    End Enum

#Region "Declaraciones"
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    ''' <summary>
    ''' Prefactura_Id is a Long and Proforma_Id an Integer, matching the types used by the
    ''' article-level expense class, so ids copy across without conversion.
    ''' </summary>
    Private _Prefactura_Id As Long
    Private _Proforma_Id As Integer
    Private _TipoDoc_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Gasto_id As Integer
    ''' <summary>
    ''' The four amounts are independent. Setting Gasto_Monto and Gasto_Impuesto leaves Gasto_Total
    ''' unchanged until the caller assigns it.
    ''' </summary>
    Private _Gasto_Valor As Double
    Private _Gasto_Monto As Double
    Private _Gasto_Impuesto As Double
    Private _Gasto_Total As Double
#End Region

#Region "Propiedades"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property

    Public Property Prefactura_Id() As Long
        Get
            Return Me._Prefactura_Id
        End Get
        Set(ByVal Value As Long)
            Me._Prefactura_Id = Value
        End Set
    End Property

    Public Property Proforma_Id() As Integer
        Get
            Return Me._Proforma_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Proforma_Id = Value
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Caja_Id = Value
        End Set
    End Property

    Public Property TipoDoc_Id() As Integer
        Get
            Return Me._TipoDoc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._TipoDoc_Id = Value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property

    Public Property Gasto_Id() As Integer
        Get
            ' The field is declared as _Gasto_id, but Visual Basic identifiers are
            ' case-insensitive, so _Gasto_Id here names that same field.
            Return Me._Gasto_Id
        End Get
        Set(ByVal value As Integer)
            Me._Gasto_id = value
        End Set
    End Property


    Public Property Gasto_Valor() As Double
        Get
            Return Me._Gasto_Valor
        End Get
        Set(ByVal value As Double)
            Me._Gasto_Valor = value
        End Set
    End Property

    Public Property Gasto_Monto() As Double
        Get
            Return Me._Gasto_Monto
        End Get
        Set(ByVal value As Double)
            Me._Gasto_Monto = value
        End Set
    End Property

    Public Property Gasto_Impuesto() As Double
        Get
            Return Me._Gasto_Impuesto
        End Get
        Set(ByVal value As Double)
            Me._Gasto_Impuesto = value
        End Set
    End Property

    Public Property Gasto_Total() As Double
        Get
            Return Me._Gasto_Total
        End Get
        Set(ByVal value As Double)
            Me._Gasto_Total = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Resets the entry for reuse, writing zero into every numeric field it lists, including
    ''' Caja_Id and TipoDoc_Id.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Prefactura_Id = 0
        _Proforma_Id = 0
        _Caja_Id = 0
        _TipoDoc_Id = 0
        _Detalle_Id = 0
        ' CStr(0) stores "0", so after Initialize Articulo_Id reads "0" rather than "" or Nothing.
        _Articulo_Id = CStr(0)
        _Gasto_id = 0
        _Gasto_Valor = 0
        _Gasto_Monto = 0
        _Gasto_Impuesto = 0
        _Gasto_Total = 0
    End Sub

End Class
End Namespace
