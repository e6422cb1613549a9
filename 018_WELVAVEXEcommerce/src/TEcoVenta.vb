' Writes and reads web-store sales for the façade. Crea_Orden_Compra sets the sale's key in Col
' and writes header, lines and payment with a single TInsert that is cleared between tables;
' Actualizar_Orden_Compra_Encabezado_Venta and EliminaVenta then act on that same key in Col. The
' read methods build their queries from the cart or payment tables and return plain records,
' giving Nothing when a query fails or finds nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Web-store sales: header Eco_Venta_Encabezado, lines Eco_Venta_Detalle and payment Eco_Venta_Pago,
''' keyed by Emp_Id, Suc_Id and Venta_Id. Only the members the façade calls.
''' </summary>
Public Class TEcoVenta
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the Emp_Id, Suc_Id and Venta_Id of the sale that the update and delete methods act on.
    ''' </summary>
    Private _Cols As TRegEcoOrden
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoOrden
    End Sub

    Public Property Col As TRegEcoOrden
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoOrden)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes header, lines and payment of a new sale. Returns "ID:" plus the new Venta_Id, or the
    ''' error text. Col then holds the new sale's key.
    ''' </summary>
    Public Function Crea_Orden_Compra(pEncabezado As TRegEcoVentaEncabezado, pDetalle As List(Of TRegEcoVentaDetalle), pPago As TRegEcoVentaPago) As String
        Try
            _Cols.Emp_Id = pEncabezado.Emp_id
            _Cols.Suc_Id = pEncabezado.Suc_id
            ' The key is stored in Col before any row is written, so when a later insert fails Col
            ' still names the partly written sale and EliminaVenta can remove it.
            _Cols.Venta_Id = GetNext_Identity()
            Dim Tabla As New TInsert(Me._Transaccion.Conexion)
            Tabla.Table = "Eco_Venta_Encabezado"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Tabla.Into("Venta_Id", New TValue(_Cols.Venta_Id))
            Tabla.Into("Socio_Id", New TValue(pEncabezado.Socio_Id))
            ' A new sale starts in state "P", dated by the database clock, with Orden_Id 0 until
            ' Actualizar_Orden_Compra_Encabezado_Venta stamps the delivery order.
            Tabla.Into("Venta_Estado", New TValue("P"))
            Tabla.Into("Venta_Fecha", New TField("GETDATE()"))
            Tabla.Into("CC_Id", New TValue(pEncabezado.CallCenter))
            Tabla.Into("Ubicacion_Id", New TValue(pEncabezado.Ubicacion_Id))
            Tabla.Into("Ubicacion_Nombre", New TValue(pEncabezado.Ubicacion_Nombre))
            Tabla.Into("Nivel1_Id", New TValue(pEncabezado.Nivel1_Id))
            Tabla.Into("Nivel2_Id", New TValue(pEncabezado.Nivel2_Id))
            Tabla.Into("Nivel3_Id", New TValue(pEncabezado.Nivel3_Id))
            Tabla.Into("Nivel4_Id", New TValue(pEncabezado.Nivel4_Id))
            Tabla.Into("Ubicacion_Senas", New TValue(pEncabezado.Ubicacion_Senas))
            Tabla.Into("Ubicacion_Observaciones", New TValue(pEncabezado.Ubicacion_Observaciones))
            Tabla.Into("Venta_Gasto_Monto", New TValue(pEncabezado.Gasto_Monto))
            Tabla.Into("Orden_Id", New TValue(0))
            If Not Tabla.Execute Then Throw New Exception(Tabla.MSG_Error)
            For Each Linea In pDetalle
                ' The same TInsert is reused; Clear drops the previous table and columns before
                ' each line is written.
                Tabla.Clear()
                Tabla.Table = "Eco_Venta_Detalle"
                Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                Tabla.Into("Venta_Id", New TValue(_Cols.Venta_Id))
                Tabla.Into("Articulo_Id", New TValue(Linea.Articulo_Id))
                Tabla.Into("Articulo_Nombre", New TValue(Linea.Articulo_Nombre))
                Tabla.Into("Venta_Precio", New TValue(Linea.Precio))
                Tabla.Into("Venta_Cantidad", New TValue(Linea.Cantidad))
                Tabla.Into("Venta_Cantidad_Despacho", New TValue(0))
                ' The first failing line stops the loop; the header and the lines already written
                ' remain, and the error text is returned.
                If Not Tabla.Execute Then Throw New Exception(Tabla.MSG_Error)
            Next
            ' Exactly one payment row is written per sale.
            Tabla.Clear()
            Tabla.Table = "Eco_Venta_Pago"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Tabla.Into("Venta_Id", New TValue(_Cols.Venta_Id))
            Tabla.Into("Tipo_Id", New TValue(pPago.TipoTarjeta))
            Tabla.Into("Forma_Pago_Id", New TValue(pPago.Forma_Pago_Id))
            Tabla.Into("Pago_Monto", New TValue(pPago.Monto))
            Tabla.Into("Pago_Referencia1", New TValue(pPago.Referencia1))
            Tabla.Into("Pago_Referencia2", New TValue(pPago.Referencia2))
            Tabla.Into("Pago_Hash", New TValue(pPago.Hash))
            If Not Tabla.Execute Then Throw New Exception(Tabla.MSG_Error)
            ' For example, when the highest Venta_Id in the header table is 41, the call returns
            ' "ID:42"; callers tell success from an error message by this prefix.
            Return "ID:" & _Cols.Venta_Id
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' The error text takes the place of the id, so the return value is never empty.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Stamps the delivery order id on the header of the sale in Col.
    ''' </summary>
    Public Function Actualizar_Orden_Compra_Encabezado_Venta(pOrden_Id As Integer) As Boolean
        ' Filters on all three key parts from Col, so Col must hold the key of the sale, as it
        ' does after Crea_Orden_Compra.
        Dim Tabla As New TUpdate(Me._Transaccion.Conexion)
        Tabla.Table = "Eco_Venta_Encabezado"
        Tabla.SetValue("Orden_Id", New TValue(pOrden_Id))
        Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Tabla.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Tabla.Where(New TField("Venta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Venta_Id))
        If Tabla.Execute Then Return True
        Save_Msg(Me, Tabla.MSG_Error, "Actualizar_Orden_Compra_Encabezado_Venta")
        _MsgError = Tabla.MSG_Error
        Return False
    End Function

    ''' <summary>
    ''' Deletes payment, lines and header of the sale in Col.
    ''' </summary>
    Public Function EliminaVenta() As Boolean
        Dim Tabla As New TDelete(Me._Transaccion.Conexion)
        ' Payment and lines are deleted before the header; the loop stops at the first failing
        ' delete, leaving the tables already handled empty for this sale.
        For Each Nombre In {"Eco_Venta_Pago", "Eco_Venta_Detalle", "Eco_Venta_Encabezado"}
            Tabla.Clear()
            Tabla.Table = Nombre
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Tabla.Where(New TField("Venta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Venta_Id))
            If Not Tabla.Execute Then
                Save_Msg(Me, Tabla.MSG_Error, "EliminaVenta")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lines of the cart with the branch price (AxS_Precio1), as sale lines.
    ''' </summary>
    Public Function Consultar_Articulo_Carrito_Detalle_Venta(pSuc_Id As Integer, pCarrito As Integer) As List(Of TRegEcoVentaDetalle)
        ' Inner joins: a cart line whose article has no Eco_Articulo row, or no
        ' Eco_Articulo_x_Sucursal row for pSuc_Id, does not appear in the result.
        Dim J As New TJoin(TTipoJoin.Inner, "Eco_Carrito", "B", True)
        J.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TField("B", "Carrito_Id"))
        Dim JArt As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "C", True)
        JArt.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        JArt.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
        Dim JSuc As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
        JSuc.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        JSuc.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
        Dim Q As New TQuery(Me._Transaccion.Conexion)
        Q.Selected(New TField("A", "Articulo_Id"))
        Q.Selected(New TField("C", "Articulo_Nombre"))
        Q.Selected(New TField("D", "AxS_Precio1"))
        Q.Selected(New TField("A", "Detalle_Cantidad"))
        Q.From(New TFrom("Eco_Carrito_Detalle", "A", True))
        Q.From(J)
        Q.From(JArt)
        Q.From(JSuc)
        Q.Where(New TField("A", "Carrito_Id"), OperadoresFiltros.Igual, New TValue(pCarrito))
        Q.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        ' A failed query returns Nothing rather than an empty list, and the error is kept in
        ' _MsgError but not logged.
        If Not Q.Open Then
            _MsgError = Q.MSG_Error
            Return Nothing
        End If
        ' Each cart line becomes one sale line at the branch's first price, with its cart
        ' quantity.
        Return (From R As DataRow In Q.Data.Rows
                Select New TRegEcoVentaDetalle With {.Suc_Id = pSuc_Id, .Articulo_Id = R("Articulo_Id"), .Articulo_Nombre = R("Articulo_Nombre"),
                                                     .Precio = R("AxS_Precio1"), .Cantidad = R("Detalle_Cantidad")}).ToList
    End Function

    ''' <summary>
    ''' Payment of the sale that carries delivery order pOrden_Id of call center pCC_Id.
    ''' </summary>
    Public Function Venta_Datos_Pago(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Long) As TRegEcoVentaPago
        Dim J As New TJoin(TTipoJoin.Inner, "Eco_Venta_Encabezado", "B", True)
        J.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        J.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
        J.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TField("B", "Venta_Id"))
        ' The join to the header is needed because CC_Id and Orden_Id are columns of the header,
        ' not of the payment table.
        Dim Q As TQuery = Pago_Query()
        Q.From(J)
        Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Q.Where(New TField("B", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
        Q.Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
        Return Pago_Load(Q)
    End Function

    ''' <summary>
    ''' Payment of sale pVenta_Id.
    ''' </summary>
    Public Function Obtener_Venta_Datos_Pago(pVenta_Id As Long) As TRegEcoVentaPago
        Dim Q As TQuery = Pago_Query()
        ' The filter is on Venta_Id alone; Pago_Load keeps the first matching row.
        Q.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TValue(pVenta_Id))
        Return Pago_Load(Q)
    End Function

    Private Function Pago_Query() As TQuery
        Dim Q As New TQuery(Me._Transaccion.Conexion)
        For Each Campo In {"Venta_Id", "Tipo_Id", "Forma_Pago_Id", "Pago_Monto", "Pago_Referencia1", "Pago_Referencia2", "Pago_Hash"}
            Q.Selected(New TField("A", Campo))
        Next
        ' Selects only payment columns; callers add joins and filters before Pago_Load opens the
        ' query.
        Q.From(New TFrom("Eco_Venta_Pago", "A", True))
        Return Q
    End Function

    ''' <summary>
    ''' First payment row of the query, or Nothing when there is none or the query fails.
    ''' </summary>
    Private Function Pago_Load(Q As TQuery) As TRegEcoVentaPago
        If Not Q.Open Then
            Save_Msg(Me, Q.MSG_Error, "Venta_Datos_Pago")
            _MsgError = Q.MSG_Error
            Return Nothing
        End If
        ' No matching row gives Nothing without touching _MsgError, so a caller cannot tell it
        ' from a failure by the return value alone.
        If Q.RowCount = 0 Then Return Nothing
        Dim R As DataRow = Q.Data.Rows(0)
        ' The two references and the hash turn DBNull into an empty string; the other columns are
        ' read as they are.
        Return New TRegEcoVentaPago With {.Venta_Id = R("Venta_Id"), .TipoTarjeta = R("Tipo_Id"), .Forma_Pago_Id = R("Forma_Pago_Id"), .Monto = R("Pago_Monto"),
                                          .Referencia1 = If(IsDBNull(R("Pago_Referencia1")), "", R("Pago_Referencia1")),
                                          .Referencia2 = If(IsDBNull(R("Pago_Referencia2")), "", R("Pago_Referencia2")),
                                          .Hash = If(IsDBNull(R("Pago_Hash")), "", R("Pago_Hash"))}
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As New TQuery(Me._Transaccion.Conexion)
        Tabla.Selected(New TMax(New TField("A", "Venta_Id"), "Maximo"))
        Tabla.From(New TFrom("Eco_Venta_Encabezado", "A", True))
        ' The maximum is taken over the whole header table, so Venta_Id does not repeat across
        ' companies or branches; an empty table or a failed query gives 1.
        If Tabla.Open AndAlso Not IsDBNull(Tabla.Data.Rows(0).Item("Maximo")) Then Return Tabla.Data.Rows(0).Item("Maximo") + 1
        Return 1
    End Function
End Class
