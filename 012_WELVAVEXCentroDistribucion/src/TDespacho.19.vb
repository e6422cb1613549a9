' Copies the per-article details of a prefactura (taxes, expenses with their charged articles,
' discounts, promotions and bonuses) into the in-memory tables of the invoice being built in
' _Factura, and re-runs a caller's query to fetch the prefactura's services. Each helper reads a
' PV_Prefactura_* table on the shared _Transaccion connection, filtered by company, distribution
' center and _PreFactura.Col.Prefactura_Id. Most helpers also filter by article. Each copied row
' is keyed with the company, branch, register and invoice number from _Caja and the document type
' from _Subdocumento. So _PreFactura, _Caja (including its Factura number), _Subdocumento and
' _Factura must all be set before any helper runs. Every helper catches its own exceptions and
' reports failure by returning False with the reason left in _MsgError.
Imports System.ServiceModel
Imports WELVAVEX.ACCESODATOS
Imports WELVAVEX.ACCESOTABLAS
Imports WELVAVEX.ACCESODATOS.TSql
Imports WELVAVEX.CATALOGOS
Imports WELVAVEX.FACTURACION
Imports WELVAVEX.FACTURACIONELECTRONICA
Imports WELVAVEX.PARAMETROS
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.SEGURIDAD
Imports Newtonsoft.Json

Partial Public Class TDespacho
    Inherits TManagerTable
#Region "Definicion Variables"
#End Region
#Region "Métodos Prefactura-Proforma -> Factura"
    ''' <summary>
    ''' Adds one invoice tax row for each tax line stored against pArt_id in the current prefactura.
    ''' pCantidad and pPrecio are written unchanged into every such row, so an article with two
    ''' taxes gets two rows carrying the same quantity and price. If an exception occurs partway,
    ''' the rows already added stay in _Factura.Impuestos even though the method returns False.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Impuestos(ByVal pArt_id As String, ByVal pCantidad As Double, ByVal pPrecio As Double) As Boolean
        Try
            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Impuesto_Id"))
            _Query.Selected(New TField("D", "Impuesto_Porc"))
            _Query.Selected(New TField("D", "Impuesto_Porc_Original"))
            _Query.Selected(New TField("D", "Impuesto_Porc_Exoneracion"))

            _Query.From(New TFrom("PV_Prefactura_Detalle_Impuestos", "D", True))

            ' The prefactura is read using the distribution center id as its branch, while the
            ' invoice rows built below take their branch from the cash register, so the two ids
            ' may differ.
            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            ' A query that fails to open skips the loop and falls through to copy the query's own
            ' error into _MsgError.
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Articulo Impuestos
                        _Row = _Factura.Impuestos.NewRow

                        ' These key columns tie each tax row to the invoice currently being
                        ' numbered on the register; _Caja.Col.Factura must already hold that
                        ' invoice number.
                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        ' Detalle_Id is fixed at 1 rather than taken from the prefactura line; the
                        ' rows of different articles differ only by Articulo_Id.
                        _Row("Detalle_Id") = 1
                        _Row("Articulo_Id") = pArt_id

                        _Row("Impuesto_Id") = Fila("Impuesto_Id")
                        ' The applied, original and exoneration percentages are copied as stored,
                        ' with nothing recomputed, so an exonerated tax keeps whatever reduced
                        ' Porc the prefactura saved.
                        _Row("Porc") = Fila("Impuesto_Porc")

                        _Row("Cant") = pCantidad
                        _Row("Precio") = pPrecio

                        _Row("Porc_Original") = Fila("Impuesto_Porc_Original")
                        _Row("Porc_Exoneracion") = Fila("Impuesto_Porc_Exoneracion")

                        '-- INGRESO DETALLE DE IMPUESTO
                        _Factura.Impuestos.Rows.Add(_Row)
                    Next
                End If

                ' An open query with no rows still counts as success, so an article without taxes
                ' simply adds nothing.
                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each expense recorded for pArt_id into _Factura.Gasto. For each expense, it then
    ''' copies the articles charged under that expense. The amounts (value, amount, tax, total) are
    ''' carried over as stored. pCantidad and pPrecio are only handed on to the charged-article
    ''' step.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Gasto(ByVal pArt_id As String, ByVal pCantidad As Double, ByVal pPrecio As Double) As Boolean
        Try
            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Gasto_Id"))
            _Query.Selected(New TField("D", "Gasto_Valor"))
            _Query.Selected(New TField("D", "Gasto_Monto"))
            _Query.Selected(New TField("D", "Gasto_Impuesto"))
            _Query.Selected(New TField("D", "Gasto_Total"))

            _Query.From(New TFrom("PV_Prefactura_Gasto", "D", True))

            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Gasto
                        _Row = _Factura.Gasto.NewRow

                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        _Row("Detalle_Id") = 1
                        _Row("Articulo_Id") = pArt_id

                        _Row("Gasto_Id") = Fila("Gasto_Id")
                        _Row("Valor") = Fila("Gasto_Valor")
                        _Row("Monto") = Fila("Gasto_Monto")
                        _Row("Impuesto") = Fila("Gasto_Impuesto")
                        _Row("Total") = Fila("Gasto_Total")

                        '-- INGRESO DETALLE DE GASTO
                        _Factura.Gasto.Rows.Add(_Row)


                        ' CType needs Gasto_Id to convert to Integer; a DBNull or non-numeric
                        ' value raises here and ends up in the Catch below.
                        If Not Determina_Art_PreFactura_Articulo_Gasto(CType(Fila("Gasto_Id"), Integer), pCantidad, pPrecio) Then
                            ' Re-raising with _MsgError stops the loop, and the Catch then stores
                            ' the same message again, so the caller sees the charged-article
                            ' error. The expense row added just above stays in the table.
                            Throw New Exception(_MsgError)
                        End If

                    Next
                End If

                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the articles charged under one expense of the prefactura into
    ''' _Factura.Articulo_Gasto. Rows are filtered by expense, not by the caller's article.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Articulo_Gasto(ByVal pGasto_id As Integer, ByVal pCantidad As Double, ByVal pPrecio As Double) As Boolean
        Try
            ' The charged items of an expense do not depend on the item, so they are copied once
            ' per invoice.
            If _Factura.Articulo_Gasto.Select("Gasto_Id = " & pGasto_id.ToString() & " And Factura_Id = " & _Caja.Col.Factura.ToString()).Length > 0 Then
                Return True
            End If

            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Articulo_Id"))
            _Query.Selected(New TField("D", "Detalle_Cantidad"))
            _Query.Selected(New TField("D", "Detalle_Precio_Unitario"))
            _Query.Selected(New TField("D", "Detalle_Impuesto_Porc"))
            _Query.Selected(New TField("D", "Detalle_Impuesto_Monto"))
            _Query.Selected(New TField("D", "Detalle_Total"))

            _Query.From(New TFrom("PV_Prefactura_Detalle_Gasto_Articulo", "D", True))

            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Gasto_Id"), OperadoresFiltros.Igual, New TValue(pGasto_id))

            ' When the query opens but returns no rows, the method still returns True. Nothing is
            ' added, so a later call for the same expense repeats the lookup.
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Gasto Articulo
                        _Row = _Factura.Articulo_Gasto.NewRow

                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        ' Only this table receives a warehouse, taken from the register's billing
                        ' warehouse.
                        _Row("Bodega_Id") = Me._Caja.Col.Bodega_Factura
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        _Row("Detalle_Id") = 1
                        _Row("Gasto_Id") = pGasto_id

                        ' Articulo_Id here is the charged article read from the prefactura, which
                        ' is generally not the article whose expense led to this call.
                        _Row("Articulo_Id") = Fila("Articulo_Id")
                        _Row("Cantidad") = Fila("Detalle_Cantidad")

                        ' Unit price, tax percentage, tax amount and total are copied as stored
                        ' for each charged article; the method does no arithmetic.
                        _Row("Precio_Unitario") = Fila("Detalle_Precio_Unitario")

                        _Row("Impuesto_Porc") = Fila("Detalle_Impuesto_Porc")
                        _Row("Impuesto_Monto") = Fila("Detalle_Impuesto_Monto")

                        _Row("Total") = Fila("Detalle_Total")

                        '-- INGRESO DETALLE DE GASTO ARTICULO
                        _Factura.Articulo_Gasto.Rows.Add(_Row)

                    Next
                End If

                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one invoice discount row for each discount stored against pArt_id in the current
    ''' prefactura, copying its name, amount and percentage as they are. Unlike the tax and expense
    ''' helpers, it takes no quantity or price.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Descuentos(ByVal pArt_id As String) As Boolean
        Try
            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Descuento_Id"))
            _Query.Selected(New TField("D", "Descuento_Nombre"))
            _Query.Selected(New TField("D", "Descuento_Monto"))
            _Query.Selected(New TField("D", "Descuento_Porcentaje"))

            _Query.From(New TFrom("PV_Prefactura_Detalle_Descuento", "D", True))

            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Articulo Descuento
                        _Row = _Factura.Descuento.NewRow

                        ' Same key columns as the other detail tables, so discount rows line up
                        ' with the tax and expense rows of the same article and invoice.
                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        _Row("Detalle_Id") = 1
                        _Row("Articulo_Id") = pArt_id

                        _Row("Descuento_Id") = Fila("Descuento_Id")
                        _Row("Nombre") = Fila("Descuento_Nombre")
                        _Row("Monto") = Fila("Descuento_Monto")
                        _Row("Porcentaje") = Fila("Descuento_Porcentaje")
                        ' Origen is not read from the prefactura; every discount copied by this
                        ' method gets 0.
                        _Row("Origen") = 0

                        '-- INGRESO DETALLE DE DESCUENTO
                        _Factura.Descuento.Rows.Add(_Row)

                    Next
                End If

                ' No discounts for the article is not an error; the method returns True with
                ' nothing added.
                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one invoice promotion row for each promotion stored against pArt_id in the current
    ''' prefactura, keeping its type, id, name and price. The promotion price is copied as stored
    ''' and not applied to any other row here.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Promociones(ByVal pArt_id As String) As Boolean
        Try
            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Promocion_Tipo"))
            _Query.Selected(New TField("D", "Promocion_Id"))
            _Query.Selected(New TField("D", "Promocion_Nombre"))
            _Query.Selected(New TField("D", "Promocion_Precio"))

            _Query.From(New TFrom("PV_Prefactura_Detalle_Promocion", "D", True))

            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            ' Success depends only on the query opening; zero promotion rows returns True.
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Articulo Promocion
                        _Row = _Factura.Promocion.NewRow

                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        _Row("Detalle_Id") = 1
                        _Row("Articulo_Id") = pArt_id
                        ' The prefactura columns carry a Promocion_ prefix that the invoice table
                        ' drops, so the target names are Tipo and Nombre rather than the source
                        ' names.
                        _Row("Tipo") = Fila("Promocion_Tipo")
                        _Row("Promocion_Id") = Fila("Promocion_Id")
                        _Row("Nombre") = Fila("Promocion_Nombre")
                        _Row("Precio") = Fila("Promocion_Precio")

                        '-- INGRESO DETALLE DE PROMOCION
                        _Factura.Promocion.Rows.Add(_Row)

                    Next
                End If

                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one invoice bonus row for each bonus line stored against pArt_id. Each row carries the
    ''' billed quantity, the bonus id, the bonus article and its bonus quantity exactly as the
    ''' prefactura recorded them.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Bonificaciones(ByVal pArt_id As String) As Boolean
        Try
            Dim _Query As TQuery = New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("D", "Detalle_Cant_Facturado"))
            _Query.Selected(New TField("D", "Bonificacion_id"))
            _Query.Selected(New TField("D", "Articulo_bono"))
            _Query.Selected(New TField("D", "Detalle_Cant_bono"))

            _Query.From(New TFrom("PV_Prefactura_Detalle_Bono", "D", True))

            _Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            _Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))
            _Query.Where(New TField("D", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            ' A failed open falls through to the MSG_Error copy; an empty result returns True with
            ' nothing added.
            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    For Each Fila As DataRow In _Query.Data.Rows
                        Dim _Row As DataRow

                        '-- Detalle Prefactura Articulo Bonificaciones
                        _Row = _Factura.Bonificaciones.NewRow

                        _Row("Emp_Id") = _Caja.Col.Emp_Id
                        _Row("TipoDoc_id") = Me._Subdocumento.Col.Doc_Id
                        _Row("Suc_Id") = Me._Caja.Col.Suc_Id
                        _Row("Caja_Id") = Me._Caja.Col.Caja_Id
                        _Row("Factura_Id") = Me._Caja.Col.Factura
                        _Row("Detalle_Id") = 1
                        _Row("Articulo_Id") = pArt_id
                        _Row("Detalle_Cant_Facturado") = Fila("Detalle_Cant_Facturado")
                        _Row("Bonificacion_Id") = Fila("Bonificacion_id")
                        ' The bonus article can differ from pArt_id; Articulo_Id keeps the billed
                        ' article while Articulo_Bono names what is given with it.
                        _Row("Articulo_Bono") = Fila("Articulo_bono")
                        _Row("Detalle_Cant_Bono") = Fila("Detalle_Cant_bono")


                        '-- INGRESO DETALLE DE BONIFICACION
                        _Factura.Bonificaciones.Rows.Add(_Row)

                    Next
                End If

                Return True
            End If

            _MsgError = _Query.MSG_Error

            Return False
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this one adds no rows. It rebuilds the caller's TQuery to read all
    ''' service lines of the prefactura, with their amount, tax and total, and on True the caller
    ''' reads the results from that query's data.
    ''' </summary>
    Private Function Determina_Art_PreFactura_Servicios(ByVal Query As TQuery) As Boolean
        Try
            '-----------------------------------------------------------------
            '-- SERVICIOS 
            '-----------------------------------------------------------------
            Query.Clear()
            Query.Selected(New TField("D", "Servicio_Id"))
            Query.Selected(New TField("D", "Detalle_Monto"))
            Query.Selected(New TField("D", "Detalle_Impuesto"))
            Query.Selected(New TField("D", "Detalle_Total"))

            Query.From(New TFrom("PV_Prefactura_Detalle_Servicio", "D", True))

            Query.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            ' No article filter is applied: services belong to the whole prefactura, so every
            ' service line comes back in one result.
            Query.Where(New TField("D", "PreFactura_id"), OperadoresFiltros.Igual, New TValue(_PreFactura.Col.Prefactura_Id))

            ' Success means only that the query opened; zero service lines still returns True, and
            ' the caller sees an empty result.
            If Query.Open Then
                Return True
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function
#End Region
End Class
