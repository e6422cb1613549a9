' Reads the stored rows of one document from the Apartado_Encabezado table and its
' Apartado_Detalle_* tables into separate DataTables. Each loader builds a TQuery on the
' connection of the shared _Transaccion and filters by the same five key values held in _Cols:
' Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and Factura_Id. It opens the query and returns the result
' through a ByRef parameter, under a fixed TableName. _Cols must already hold the document's keys
' before any loader is called. An exception is turned into a False result, with its text left in
' the shared _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TApartadoEncabezado
    Inherits TManagerTable

#Region "Metodos de carga de datos"

    ''' <summary>
    ''' Loads the per-line tax rows of the current document. Every row carries Detalle_Id and
    ''' Articulo_Id, so a caller can match each tax to its detail line.
    ''' </summary>
    Private Function Cargar_Impuestos(pBuscar_Histo As Boolean, ByRef pDtImpuestos As DataTable) As Boolean
        Try

            ' The query runs on the connection of the current _Transaccion. It therefore sees the
            ' same data, including uncommitted changes, that the rest of this class works with.
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Caja_Id"))
            qry.Selected(New TField("A", "Factura_Id"))
            qry.Selected(New TField("A", "Detalle_Id"))
            qry.Selected(New TField("A", "Articulo_Id"))
            qry.Selected(New TField("A", "Impuesto_Id"))
            ' The percentage, quantity and price columns are exposed under the short aliases Porc,
            ' Cant and Precio. Code that reads the returned table must use these aliases, not the
            ' stored column names.
            qry.Selected(New TField("A", "Impuesto_Porc", "Porc"))
            qry.Selected(New TField("A", "Impuesto_Cant", "Cant"))
            qry.Selected(New TField("A", "Impuesto_Precio", "Precio"))
            qry.From(New TFrom("Apartado_Detalle_Impuestos", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' TipoDoc_id is used as a filter here but is not selected. Unlike the other detail
            ' tables, the returned tax rows do not carry the document type.
            qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            qry.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' When Open reports False, the ByRef table is left as the caller passed it and
            ' _MsgError is not changed on this path. Only the Catch branch records a message.
            If qry.Open() Then
                qry.Data.TableName = "Impuestos"
                pDtImpuestos = qry.Data
                Return True
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the serial numbers recorded for the document's lines that have not been returned, with
    ''' each article's name. pCargarVencidas decides whether serials whose warranty period has
    ''' already passed are also included.
    ''' </summary>
    Private Function Cargar_Series(pBuscar_Histo As Boolean, ByRef pDtSeries As DataTable, ByRef pCargarVencidas As Boolean)
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "TipoDoc_id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Caja_Id"))
            qry.Selected(New TField("A", "Factura_Id"))
            qry.Selected(New TField("A", "Articulo_Id"))
            ' Articulo_Nombre is the only column taken from Articulo_Info. That table is aliased B
            ' and joined through the two conditions further down.
            qry.Selected(New TField("B", "Articulo_Nombre"))
            qry.Selected(New TField("A", "Detalle_Id"))
            ' The stored serial comes back as Serie_ant, which leaves the name Serie free for the
            ' constant column added below.
            qry.Selected(New TField("A", "Detalle_Serie", "Serie_ant"))
            qry.Selected(New TField("A", "Detalle_Fecha"))
            qry.Selected(New TField("A", "Detalle_DiasGarantia"))
            qry.Selected(New TField("A", "Detalle_Devuelto"))
            qry.Selected(New TField("A", "Detalle_Fecha_Dev"))
            ' Serie, Reinicia and Estado do not come from any table. They are constant columns
            ' with an empty string, False and an empty string in every row, so the returned
            ' DataTable already has these columns for its consumers.
            qry.Selected(New TValue("", "Serie"))
            qry.Selected(New TValue(False, "Reinicia"))
            qry.Selected(New TValue("", "Estado"))
            qry.From(New TFrom("Apartado_Detalle_Serie", "A", True))
            qry.From(New TFrom("Articulo_Info", "B", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            qry.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' These two conditions join A to B on company and article. A serial whose article has
            ' no Articulo_Info row for the same company is dropped from the result.
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

            ' Serials already marked as returned are always excluded, whatever pCargarVencidas
            ' says.
            qry.Where(New TField("A", "Detalle_Devuelto"), OperadoresFiltros.Igual, New TValue(False))
            If Not pCargarVencidas Then
                ' The filter keeps a serial while Detalle_Fecha plus Detalle_DiasGarantia is not
                ' before the current local time (Now). Counting the sum in days, a serial recorded
                ' 20 days ago with 30 warranty days is kept, and one recorded 40 days ago with the
                ' same warranty is dropped.
                qry.Where(New TExpOperation(New TField("A", "Detalle_Fecha"), OperacionExp.Suma, New TField("A", "Detalle_DiasGarantia")), OperadoresFiltros.MayorOIgual, New TValue(Now))
            End If


            If qry.Open() Then
                qry.Data.TableName = "Series"
                pDtSeries = qry.Data
                Return True
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the discounts applied to each detail line of the document, keyed by Detalle_Id and
    ''' Articulo_Id like the other line-level loaders.
    ''' </summary>
    Private Function Cargar_Descuentos(pBuscar_Histo As Boolean, ByRef pDtDescuentos As DataTable) As Boolean
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "TipoDoc_id"))
            qry.Selected(New TField("A", "Suc_Id"))
            qry.Selected(New TField("A", "Caja_Id"))
            qry.Selected(New TField("A", "Factura_Id"))
            qry.Selected(New TField("A", "Detalle_Id"))
            qry.Selected(New TField("A", "Articulo_Id"))
            qry.Selected(New TField("A", "Descuento_Id"))
            ' Name, amount, percentage and origin are returned under the aliases Nombre, Monto,
            ' Porcentaje and Origen.
            qry.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            qry.Selected(New TField("A", "Descuento_Monto", "Monto"))
            qry.Selected(New TField("A", "Descuento_Porcentaje", "Porcentaje"))
            qry.Selected(New TField("A", "Descuento_Origen", "Origen"))
            qry.From(New TFrom("Apartado_Detalle_Descuento", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            qry.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If qry.Open() Then
                qry.Data.TableName = "Descuentos"
                pDtDescuentos = qry.Data
                Return True
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the document's header row with its totals, payment-method amounts and notes. The five
    ''' key filters select a single document.
    ''' </summary>
    Private Function Cargar_Encabezado(pBuscar_Histo As Boolean, ByRef pDtEncabezado As DataTable) As Boolean
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)
            ' The fields are not tied to an alias because only Apartado_Encabezado is queried. The
            ' column names in the result are the stored names.
            qry.Selected(New TField("Emp_Id"))
            qry.Selected(New TField("TipoDoc_id"))
            qry.Selected(New TField("Suc_Id"))
            qry.Selected(New TField("Caja_Id"))
            qry.Selected(New TField("Factura_Id"))
            qry.Selected(New TField("Tipo_Id"))
            qry.Selected(New TField("SubDoc_id"))
            qry.Selected(New TField("Bodega_Id"))
            qry.Selected(New TField("Cliente_Id"))
            qry.Selected(New TField("Factura_Cliente"))
            qry.Selected(New TField("CF_Tarjeta_Id"))
            qry.Selected(New TField("Operacion_id"))
            qry.Selected(New TField("Cierre_id"))
            qry.Selected(New TField("Usuario_Id"))
            qry.Selected(New TField("Factura_Usuario"))
            qry.Selected(New TField("Vendedor_Id"))
            qry.Selected(New TField("Factura_Vendedor"))
            qry.Selected(New TField("Factura_Fecha"))
            qry.Selected(New TField("Factura_Articulos"))
            qry.Selected(New TField("Factura_Puntos"))
            qry.Selected(New TField("Factura_Costo"))
            qry.Selected(New TField("Factura_Exento"))
            qry.Selected(New TField("Factura_Exento_Bruto"))
            qry.Selected(New TField("Factura_Gravado"))
            qry.Selected(New TField("Factura_Gravado_Bruto"))
            qry.Selected(New TField("Factura_Subtotal"))
            qry.Selected(New TField("Factura_Descuento"))
            qry.Selected(New TField("Factura_Descuento_Exento"))
            qry.Selected(New TField("Factura_Descuento_Gravado"))
            qry.Selected(New TField("Factura_Impuesto"))
            qry.Selected(New TField("Factura_Gasto"))
            qry.Selected(New TField("Factura_Total_Sin_Redondeo"))
            qry.Selected(New TField("Factura_Redondeo"))
            qry.Selected(New TField("Factura_Total"))
            qry.Selected(New TField("Factura_Saldo"))
            qry.Selected(New TField("Factura_Porc_Desc_Global"))
            qry.Selected(New TField("Factura_AcumMonedero"))
            qry.Selected(New TField("MonederoTarj_id"))
            qry.Selected(New TField("Factura_OnLine"))
            qry.Selected(New TField("Factura_FP_Efectivo"))
            qry.Selected(New TField("Factura_FP_Tarjeta"))
            qry.Selected(New TField("Factura_FP_Cheque"))
            qry.Selected(New TField("Factura_FP_Monedero"))
            qry.Selected(New TField("Factura_FP_NotaCredito"))
            qry.Selected(New TField("Factura_FP_Cupon"))
            qry.Selected(New TField("Factura_FP_Puntos"))
            qry.Selected(New TField("Factura_FP_Apartado"))
            qry.Selected(New TField("Factura_Costo_Dolar"))
            qry.Selected(New TField("Factura_Cedi"))
            qry.Selected(New TField("PreFactura_id"))
            qry.Selected(New TField("Factura_Servicios"))
            qry.Selected(New TField("Factura_Costo_Bonificacion"))
            qry.Selected(New TField("Asiento_id"))
            qry.Selected(New TField("Factura_Apartado_Id"))
            qry.Selected(New TField("Factura_Cambio_Efectivo"))
            qry.Selected(New TField("Factura_Nota_Encabezado"))
            qry.Selected(New TField("Factura_Nota_Pie"))
            qry.Selected(New TField("Factura_Unidad_Simbolo"))

            ' This TFrom has no alias, which matches the unqualified TFields above and in the
            ' Where clauses.
            qry.From(New TFrom("Apartado_Encabezado", True))
            qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            qry.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If qry.Open() Then
                qry.Data.TableName = "Encabezado"
                pDtEncabezado = qry.Data
                Return True
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the promotions applied to the document's detail lines. The result is returned under
    ''' the TableName Promociones through the ByRef parameter pDtEncabezado.
    ''' </summary>
    Private Function Cargar_Promociones(pBuscar_Histo As Boolean, ByRef pDtEncabezado As DataTable) As Boolean
        Try

            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("Emp_Id"))
            qry.Selected(New TField("TipoDoc_id"))
            qry.Selected(New TField("Suc_Id"))
            qry.Selected(New TField("Caja_Id"))
            qry.Selected(New TField("Factura_Id"))
            qry.Selected(New TField("Detalle_Id"))
            qry.Selected(New TField("Articulo_Id"))
            qry.Selected(New TField("Promocion_Tipo"))
            qry.Selected(New TField("Promocion_Id"))
            qry.Selected(New TField("Promocion_Nombre"))
            qry.Selected(New TField("Promocion_Precio"))

            ' Like the header query, this one reads a single table without an alias. Its column
            ' names therefore come back as stored, with no renaming.
            qry.From(New TFrom("Apartado_Detalle_Promocion", True))
            qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qry.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            qry.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            If qry.Open() Then
                ' Each loader uses its own TableName: Impuestos, Series, Descuentos, Encabezado
                ' and Promociones. Code that receives these tables can tell them apart by that
                ' name.
                qry.Data.TableName = "Promociones"
                pDtEncabezado = qry.Data
                Return True
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
