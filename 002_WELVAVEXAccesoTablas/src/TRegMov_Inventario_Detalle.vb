' Holds one inventory-movement detail row. It is keyed by five ids, with an article id and date,
' quantities, unit costs and prices as Decimal, previous costs, dollar-denominated costs beside an
' exchange rate, and a message slot. Almost every setter first compares the new value with the
' stored one and assigns only when they differ. For strings this decides whether Nothing or ""
' ends up stored, because Visual Basic's <> treats the two as equal. Bulto is kept as Decimal but
' exposed as Integer. Initialize resets every field listed in the declarations.
#Region "Librerias"
Option Strict On
Option Explicit On


#End Region

Namespace WELVAVEX.AccesoTablas
Public Class TRegMov_Inventario_Detalle

#Region "mEncabezado"

#Region "Declaraciones"
#Region "Mov_Inventario_Detalle"

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Mov_Id As Integer
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Fecha As Date
    ''' <summary>
    ''' Only whole numbers reach this field: the Bulto setter accepts an Integer and Initialize
    ''' writes 0, so the conversion in the getter never meets a fraction.
    ''' </summary>
    Private _Bulto As Decimal
    Private _Cantidad As Decimal
    ''' <summary>
    ''' Cantidad, Cantidad_Consignacion, Cantidad_Firme and Cantidad_Recibida are independent
    ''' fields. No setter keeps any sum or relation among them, so setting Cantidad does not adjust
    ''' the other three.
    ''' </summary>
    Private _Cantidad_Consignacion As Decimal
    Private _Cantidad_Firme As Decimal
    Private _Costo_Bruto_Unitario As Decimal
    Private _Costo_Unitario As Decimal
    Private _Precio_Unitario As Decimal
    Private _SubTotal As Decimal
    Private _Costo_Unitario_Ant As Decimal
    Private _Costo_Bruto_Anterior As Decimal
    Private _Estado As String
    Private _Costo_Unitario_Dolar As Decimal
    Private _Costo_Unitario_Ant_Dolar As Decimal
    Private _Tipo_Cambio As Decimal
    Private _Cantidad_Recibida As Decimal
    Private _Desc_Porc_Venta As Decimal
    Private _Exceso As Decimal
    ''' <summary>
    ''' Holds a message text for the row. It is the one field whose setter assigns without comparing
    ''' first.
    ''' </summary>
    Private _MsgError As String
#End Region

#End Region

#Region "Propiedades"

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            ' The setter leaves the field untouched when the new value equals the stored one. For
            ' an Integer the field ends up with the same value either way, and the same holds for
            ' the Decimal and Date setters below.
            If Me._Emp_Id <> Value Then Me._Emp_Id = Value

        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            If Me._Suc_Id <> Value Then Me._Suc_Id = Value

        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            If Me._Bodega_Id <> Value Then Me._Bodega_Id = Value

        End Set
    End Property

    Public Property Mov_Id() As Integer
        Get
            Return Me._Mov_Id
        End Get
        Set(ByVal Value As Integer)
            If Me._Mov_Id <> Value Then Me._Mov_Id = Value

        End Set
    End Property


    Public Property Detalle_Id() As Integer
        Get
            Return Me._Detalle_Id
        End Get
        Set(ByVal Value As Integer)
            If Me._Detalle_Id <> Value Then Me._Detalle_Id = Value

        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            ' Here the comparison matters. After Initialize stores String.Empty, assigning Nothing
            ' is seen as no change and String.Empty stays. On an instance never initialized,
            ' assigning "" leaves Nothing in place.
            If Me._Articulo_Id <> Value Then Me._Articulo_Id = Value

        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            ' Dates are compared by value, so assigning the same date and time again does nothing.
            ' A date that differs only in its time part is stored.
            If Me._Fecha <> Value Then Me._Fecha = Value

        End Set
    End Property

    Public Property Bulto() As Integer
        Get
            ' CInt of a Decimal rounds half to even and throws OverflowException beyond the
            ' Integer range. Because only Integer values are ever stored here, the read returns
            ' exactly what was written, for example 7 in and 7 out.
            Return CInt(Me._Bulto)
        End Get
        Set(ByVal Value As Integer)
            ' The Integer argument widens to Decimal for the comparison and is stored through
            ' CDec. Storing 3 and reading it back returns 3.
            If Me._Bulto <> Value Then Me._Bulto = CDec(Value)
        End Set
    End Property
    Public Property Cantidad() As Decimal
        Get
            Return Me._Cantidad
        End Get
        Set(ByVal Value As Decimal)
            If Me._Cantidad <> Value Then Me._Cantidad = Value
        End Set
    End Property
    Public Property Cantidad_Consignacion() As Decimal
        Get
            Return Me._Cantidad_Consignacion
        End Get
        Set(ByVal Value As Decimal)
            If Me._Cantidad_Consignacion <> Value Then Me._Cantidad_Consignacion = Value
        End Set
    End Property
    Public Property Cantidad_Firme() As Decimal
        Get
            Return Me._Cantidad_Firme
        End Get
        Set(ByVal Value As Decimal)
            If Me._Cantidad_Firme <> Value Then Me._Cantidad_Firme = Value
        End Set
    End Property

    Public Property Costo_Bruto_Unitario() As Decimal
        Get
            Return Me._Costo_Bruto_Unitario
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Bruto_Unitario <> Value Then Me._Costo_Bruto_Unitario = Value
        End Set
    End Property
    Public Property Costo_Unitario() As Decimal
        Get
            Return Me._Costo_Unitario
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Unitario <> Value Then Me._Costo_Unitario = Value
        End Set
    End Property
    Public Property Precio_Unitario() As Decimal
        Get
            Return Me._Precio_Unitario
        End Get
        Set(ByVal Value As Decimal)
            If Me._Precio_Unitario <> Value Then Me._Precio_Unitario = Value
        End Set
    End Property
    Public Property SubTotal() As Decimal
        Get
            Return Me._SubTotal
        End Get
        Set(ByVal Value As Decimal)
            If Me._SubTotal <> Value Then Me._SubTotal = Value
        End Set
    End Property

    Public Property Costo_Unitario_Ant() As Decimal
        Get
            Return Me._Costo_Unitario_Ant
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Unitario_Ant <> Value Then Me._Costo_Unitario_Ant = Value
        End Set
    End Property
    Public Property Costo_Bruto_Anterior() As Decimal
        Get
            Return Me._Costo_Bruto_Anterior
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Bruto_Anterior <> Value Then Me._Costo_Bruto_Anterior = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            ' Same string rule as Articulo_Id: once Initialize has stored String.Empty, assigning
            ' Nothing keeps String.Empty.
            If Me._Estado <> Value Then Me._Estado = Value
        End Set
    End Property
    Public Property Costo_Unitario_Dolar() As Decimal
        Get
            Return Me._Costo_Unitario_Dolar
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Unitario_Dolar <> Value Then Me._Costo_Unitario_Dolar = Value
        End Set
    End Property
    Public Property Costo_Unitario_Ant_Dolar() As Decimal
        Get
            Return Me._Costo_Unitario_Ant_Dolar
        End Get
        Set(ByVal Value As Decimal)
            If Me._Costo_Unitario_Ant_Dolar <> Value Then Me._Costo_Unitario_Ant_Dolar = Value
        End Set
    End Property
    Public Property Tipo_Cambio() As Decimal
        Get
            Return Me._Tipo_Cambio
        End Get
        Set(ByVal Value As Decimal)
            ' Nothing here converts between Costo_Unitario and Costo_Unitario_Dolar using this
            ' rate. Each of the three values, and both previous-cost counterparts, holds only what
            ' was last assigned.
            If Me._Tipo_Cambio <> Value Then Me._Tipo_Cambio = Value
        End Set
    End Property

    Public Property Cantidad_Recibida() As Decimal
        Get
            Return Me._Cantidad_Recibida
        End Get
        Set(ByVal Value As Decimal)
            If Me._Cantidad_Recibida <> Value Then Me._Cantidad_Recibida = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared without parentheses and with a lowercase value parameter. It behaves exactly like
    ''' the other compare-then-assign setters.
    ''' </summary>
    Public Property Desc_Porc_Venta As Decimal
        Get
            Return Me._Desc_Porc_Venta
        End Get
        Set(value As Decimal)
            If Me._Desc_Porc_Venta <> value Then Me._Desc_Porc_Venta = value
        End Set
    End Property

    Public Property Exceso As Decimal
        Get
            Return Me._Exceso
        End Get
        Set(value As Decimal)
            If Me._Exceso <> value Then Me._Exceso = value
        End Set
    End Property

    Public Property MsgError() As String
        Get
            Return Me._MsgError
        End Get
        Set(ByVal Value As String)
            ' Assigns unconditionally, so Nothing, "" and repeated values are all stored as
            ' passed.
            Me._MsgError = Value
        End Set
    End Property


#End Region

#Region "Procedimientos"
    ''' <summary>
    ''' Brings the row back to the state every caller can rely on: zero for all numbers,
    ''' String.Empty for all strings and 1 January 1900 for the date.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Mov_Id = 0
        _Detalle_Id = 0
        _Articulo_Id = String.Empty
        ' The dash-separated string gives the same 1 January 1900 that the sibling record classes
        ' write with slashes, parsed through CDate when this line runs.
        _Fecha = CDate("1900-01-01")
        _Bulto = 0
        _Cantidad = 0
        _Cantidad_Consignacion = 0
        _Cantidad_Firme = 0
        _Costo_Bruto_Unitario = 0
        _Costo_Unitario = 0
        _Precio_Unitario = 0
        _SubTotal = 0
        _Costo_Unitario_Ant = 0
        _Costo_Bruto_Anterior = 0
        _Estado = String.Empty
        _Costo_Unitario_Dolar = 0
        _Costo_Unitario_Ant_Dolar = 0
        _Tipo_Cambio = 0
        _Cantidad_Recibida = 0
        _Desc_Porc_Venta = 0
        _Exceso = 0
        _MsgError = String.Empty
    End Sub
#End Region

#End Region

End Class
End Namespace
