' Holds one expense line for an article on a prefactura or a proforma. The line has ids,
' Articulo_Id and Gasto_Id, plus quantity, unit price, tax percentage, tax amount and total as
' Double. Properties are direct pass-throughs, and no amount is computed from the others. The
' nested tipoFactura enum gives the two document kinds the values 0 and 1. Initialize resets the
' fields it names, leaving Articulo_Id as the string "0".
Option Strict On
Option Explicit On 

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefacProformaDetalleGastoArticulo

    ''' <summary>
    ''' This enum has the same names and values as TRegPrefacProformaGasto.tipoFactura, but each
    ''' nested enum is a separate type. Under Option Strict, passing one where the other is expected
    ''' needs an explicit conversion.
    ''' </summary>
    Public Enum tipoFactura
        Prefactura = 0
        Proforma = 1
    End Enum

#Region "Declaraciones"
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Prefactura_Id is a Long while Proforma_Id is an Integer. A value moved from one to the other
    ''' needs an explicit conversion and can overflow.
    ''' </summary>
    Private _Prefactura_Id As Long
    Private _Proforma_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Gasto_id As Integer
    ''' <summary>
    ''' The five amounts are stored independently. Setting Detalle_Cantidad or
    ''' Detalle_Precio_Unitario does not update Detalle_Impuesto_Monto or Detalle_Total; each keeps
    ''' the last value assigned.
    ''' </summary>
    Private _Detalle_Cantidad As Double
    Private _Detalle_Precio_Unitario As Double
    Private _Detalle_Impuesto_Porc As Double
    Private _Detalle_Impuesto_Monto As Double
    Private _Detalle_Total As Double
    Private _Cierre_Id As Integer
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
            Return Me._Gasto_id
        End Get
        Set(ByVal value As Integer)
            Me._Gasto_id = value
        End Set
    End Property


    Public Property Detalle_Cantidad() As Double
        Get
            Return Me._Detalle_Cantidad
        End Get
        Set(ByVal value As Double)
            Me._Detalle_Cantidad = value
        End Set
    End Property

    Public Property Detalle_Precio_Unitario() As Double
        Get
            Return Me._Detalle_Precio_Unitario
        End Get
        Set(ByVal value As Double)
            Me._Detalle_Precio_Unitario = value
        End Set
    End Property

    Public Property Detalle_Impuesto_Porc() As Double
        Get
            Return Me._Detalle_Impuesto_Porc
        End Get
        Set(ByVal value As Double)
            Me._Detalle_Impuesto_Porc = value
        End Set
    End Property

    Public Property Detalle_Impuesto_Monto() As Double
        Get
            Return Me._Detalle_Impuesto_Monto
        End Get
        Set(ByVal value As Double)
            Me._Detalle_Impuesto_Monto = value
        End Set
    End Property

    Public Property Detalle_Total() As Double
        Get
            Return Me._Detalle_Total
        End Get
        Set(ByVal value As Double)
            Me._Detalle_Total = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Resets the line for reuse by writing zero into the ids and amounts it lists and "0" into
    ''' Articulo_Id.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Prefactura_Id = 0
        _Proforma_Id = 0
        _Detalle_Id = 0
        ' CStr(0) yields "0", not "", so after Initialize a test for an unset article must compare
        ' against "0". An instance never initialized instead holds Nothing here.
        _Articulo_Id = CStr(0)
        _Gasto_id = 0
        _Detalle_Cantidad = 0
        _Detalle_Precio_Unitario = 0
        _Detalle_Impuesto_Porc = 0
        _Detalle_Impuesto_Monto = 0
        _Detalle_Total = 0
    End Sub

End Class
End Namespace
