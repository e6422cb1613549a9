' Builds the queries and lookups around one Preventa record, with every key value read from _Cols.
' Two routines fill a caller-supplied TQuery without opening it. One joins the detail lines to
' article data from tables the caller names. The other does the same for invoicing, using fixed
' tables, taking cost from the per-branch article table and converting it with an exchange rate.
' One lookup checks whether an invoice number already exists, first in the ticket header table and
' then in the invoice header table. Another loads the record's observations, builds column names
' for "Multiple" ones and adds them as a table to _Cols.Detalle. Both lookups report failures
' through Save_Msg and _MsgError instead of throwing to the caller.
#Region "Imports"
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
#End Region

Partial Public Class TPreventa
    Inherits TManagerTable


#Region "Variables"


#End Region


#Region "METODOS PRIVADOS"

    ''' <summary>
    ''' Only defines columns, sources and filters; the caller opens the query. The table names come
    ''' in as parameters, so one column list serves any detail/article table pair that shares these
    ''' column names.
    ''' </summary>
    Private Sub List_Detail_GenerarQuery(pQuery As TQuery, pTablaDetalle As String, pTablaArticulo As String)
        pQuery.Selected(New TField("A", "Emp_Id"))
        pQuery.Selected(New TField("A", "TipoDoc_id"))
        pQuery.Selected(New TField("A", "Suc_Id"))
        pQuery.Selected(New TField("A", "Preventa_Id"))
        pQuery.Selected(New TField("A", "Detalle_Id"))
        pQuery.Selected(New TField("A", "Articulo_Id"))
        pQuery.Selected(New TField("B", "Articulo_Codigo_Principal"))
        pQuery.Selected(New TField("B", "Articulo_Nombre"))
        pQuery.Selected(New TField("A", "Bodega_Id"))
        pQuery.Selected(New TField("A", "Detalle_Fecha"))
        pQuery.Selected(New TField("A", "Detalle_Cantidad"))
        pQuery.Selected(New TField("A", "Detalle_Costo_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Gasto_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Impuesto_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Impuesto_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Total"))
        pQuery.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar"))
        pQuery.Selected(New TField("A", "Detalle_Tipo_Cambio"))
        pQuery.Selected(New TField("A", "Detalle_Tiene_Serie"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Original"))
        pQuery.Selected(New TField("A", "Detalle_Interfaz_Autorizacion"))
        pQuery.Selected(New TField("A", "Detalle_Venta_Extraordinaria"))
        pQuery.Selected(New TField("A", "Detalle_Desc_Financiero_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Desc_Financiero_Monto"))

        ' The two sources are listed without a join clause; rows are paired by the equality
        ' filters on B at the end of this method.
        pQuery.From(New TFrom(pTablaArticulo, "B", True))
        pQuery.From(New TFrom(pTablaDetalle, "A", True))

        ' These four filters restrict the result to one document's lines; note that A.Preventa_Id
        ' is compared with _Cols.Factura_Id, not _Cols.Preventa_Id.
        pQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
        pQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQuery.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

        ' Matching article rows on both Emp_Id and Articulo_Id keeps each detail line tied to its
        ' own company's article, so B adds name and code without multiplying rows.
        pQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        pQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
    End Sub

    ''' <summary>
    ''' Same shape and key filters as List_Detail_GenerarQuery, but on fixed tables, with the stored
    ''' cost columns replaced by current branch cost, and without the two Detalle_Desc_Financiero
    ''' columns.
    ''' </summary>
    Private Sub List_DetailFacturar_GenerarQuery(pQuery As TQuery, pTipoCambio As Double)
        ' A zero rate becomes 1 so the division below cannot divide by zero; in that case the
        ' returned Detalle_Tipo_Cambio is also 1. Negative rates pass through unchanged.
        If pTipoCambio = 0 Then pTipoCambio = 1


        pQuery.Selected(New TField("A", "Emp_Id"))
        pQuery.Selected(New TField("A", "TipoDoc_id"))
        pQuery.Selected(New TField("A", "Suc_Id"))
        pQuery.Selected(New TField("A", "Preventa_Id"))
        pQuery.Selected(New TField("A", "Detalle_Id"))
        pQuery.Selected(New TField("A", "Articulo_Id"))
        pQuery.Selected(New TField("B", "Articulo_Codigo_Principal"))
        pQuery.Selected(New TField("B", "Articulo_Nombre"))
        pQuery.Selected(New TField("A", "Bodega_Id"))
        pQuery.Selected(New TField("A", "Detalle_Fecha"))
        pQuery.Selected(New TField("A", "Detalle_Cantidad"))
        ' Current cost is aliased to the stored column's name, so consumers read the same column
        ' names as from the plain detail query.
        pQuery.Selected(New TField("C", "AxS_Costo_Actual", "Detalle_Costo_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Unitario"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Descuento_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Gasto_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Impuesto_Monto"))
        pQuery.Selected(New TField("A", "Detalle_Impuesto_Porc"))
        pQuery.Selected(New TField("A", "Detalle_Total"))
        ' Dollar cost is computed in the query from current cost: for example, a cost of 5200 with
        ' a rate of 520 gives 10.
        pQuery.Selected(New TExpOperation(New TField("C", "AxS_Costo_Actual"), OperacionExp.Div, New TValue(pTipoCambio), "Detalle_Costo_Unitario_Dolar"))
        ' The rate is emitted as a constant column, so every returned line carries the caller's
        ' rate rather than the one stored on the detail row.
        pQuery.Selected(New TValue(pTipoCambio, "Detalle_Tipo_Cambio"))
        pQuery.Selected(New TField("A", "Detalle_Tiene_Serie"))
        pQuery.Selected(New TField("A", "Detalle_Precio_Original"))
        pQuery.Selected(New TField("A", "Detalle_Interfaz_Autorizacion"))
        pQuery.Selected(New TField("A", "Detalle_Venta_Extraordinaria"))

        pQuery.From(New TFrom("Articulo_Info", "B", True))
        pQuery.From(New TFrom("PV_Preventa_Detalle", "A", True))
        pQuery.From(New TFrom("Articulo_x_Sucursal", "C", True))

        pQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
        pQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        pQuery.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

        pQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        pQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        ' Matching on company, branch and article gives the cost for the document's own branch; a
        ' detail line whose article has no row in Articulo_x_Sucursal for that branch does not
        ' appear in the result.
        pQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        pQuery.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        pQuery.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
    End Sub

    ''' <summary>
    ''' Returns True when a header with the same company, document type, branch, register and the
    ''' given Factura_Id exists in Ticket_Encabezado or, failing that, in Factura_Encabezado.
    ''' Returns False both when no row is found and on any failure; only failures log through
    ''' Save_Msg and set _MsgError.
    ''' </summary>
    Private Function ExistsTicketFactura(pNuevaFactura_id As Long) As Boolean
        Try
            Dim vFactura As New TQuery(_Transaccion.Conexion)
            vFactura.Selected(New TField("A", "Emp_Id"))
            vFactura.From(New TFrom("Ticket_Encabezado", "A", True))
            vFactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vFactura.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            vFactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vFactura.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            vFactura.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pNuevaFactura_id))

            If vFactura.Open() Then
                If vFactura.RowCount = 0 Then
                    'No la encontre en la tabla ticket_encabezado
                    'Voy a buscar en la tabla Factura_encabezado
                    vFactura.Clear()
                    ' The same TQuery object is reused after Clear, so the select, source and all
                    ' five filters are rebuilt for the second table.
                    vFactura.Selected(New TField("A", "Emp_Id"))
                    vFactura.From(New TFrom("Factura_Encabezado", "A", True))
                    vFactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    vFactura.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                    vFactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    vFactura.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    vFactura.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pNuevaFactura_id))
                    If vFactura.Open() Then
                        Return vFactura.RowCount > 0
                    Else
                        Save_Msg(Me, vFactura.MSG_Error, "Exists")
                        _MsgError = vFactura.MSG_Error
                        Return False
                    End If
                Else
                    ' Found in the ticket table, so the invoice table is not queried.
                    Return True
                End If
            Else
                Save_Msg(Me, vFactura.MSG_Error, "Exists")
                _MsgError = vFactura.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the observations of the Preventa identified by _Cols.Preventa_Id from pTabla, joined
    ''' to Factura_observacion for name, type and print flag. On success it adds the rows to
    ''' _Cols.Detalle as a table named "Observaciones". Returns True only when at least one row was
    ''' found and added.
    ''' </summary>
    Private Function Consulta_Detalle_Observacion(pTabla As String) As Boolean
        _MsgError = ""
        Try
            Dim vRDetalleObservacion As New TQuery(_Transaccion.Conexion)

            Dim vRCtcola As New TQuery(_Transaccion.Conexion)
            Dim vCola As New TQuery(_Transaccion.Conexion)

            vRDetalleObservacion.Selected(New TField("A", "Emp_Id"))
            vRDetalleObservacion.Selected(New TField("A", "TipoDoc_id"))
            vRDetalleObservacion.Selected(New TField("A", "Suc_Id"))
            vRDetalleObservacion.Selected(New TField("A", "Preventa_Id"))
            vRDetalleObservacion.Selected(New TField("A", "Observ_Id"))
            vRDetalleObservacion.Selected(New TField("A", "FacObs_Nombre"))
            vRDetalleObservacion.Selected(New TField("A", "FacObs_Valor"))

            vRDetalleObservacion.Selected(New TField("B", "Observ_Nombre"))
            vRDetalleObservacion.Selected(New TField("B", "Observ_Tipo"))
            vRDetalleObservacion.Selected(New TField("B", "Observ_Imprime"))

            ' These three empty placeholder columns are filled per row in the loop below;
            ' NombreColumna must start as "" for the concatenation check to work.
            vRDetalleObservacion.Selected(New TValue("", "Observ_Custom_Nombre"))
            vRDetalleObservacion.Selected(New TValue("", "Texto_RFT"))

            vRDetalleObservacion.Selected(New TValue("", "NombreColumna"))

            vRDetalleObservacion.From(New TFrom(pTabla, "A", True))
            vRDetalleObservacion.From(New TFrom("Factura_observacion", "B", True))

            vRDetalleObservacion.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vRDetalleObservacion.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            vRDetalleObservacion.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vRDetalleObservacion.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            vRDetalleObservacion.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))

            If vRDetalleObservacion.Open Then
                If vRDetalleObservacion.RowCount > 0 Then
                    ' The table is named before being added to _Cols.Detalle, so consumers can
                    ' find it as "Observaciones".
                    vRDetalleObservacion.Data.TableName = "Observaciones"
                    For Each vRowObservacion As DataRow In vRDetalleObservacion.Data.Rows
                        'Aqui voy a buscar las colas de esta observacion
                        'Aplica solo para las multiples.
                        If vRowObservacion!Observ_Tipo = "Multiple" Then
                            'En este aparte lo que voy a hacer es formatear la observacion que se va a enviar al RFT, el nombre va llevar la cola.
                            'Obtener Nombre de columna Numerica e Imprimirlo el RFT

                            vRowObservacion!Observ_Custom_Nombre = vRowObservacion!FacObs_Nombre
                            ' One query object is rebuilt for each "Multiple" observation; Clear
                            ' drops the previous observation's select list and filters.
                            vRCtcola.Clear()
                            ' Distinct keeps a column from repeating when several rows in
                            ' Factura_Detalle_Observacion share the same Observ_Id.
                            vRCtcola.Distinct = True
                            vRCtcola.Selected(New TField("C", "Observ_Columna_Id", "Id"))
                            vRCtcola.Selected(New TField("C", "Observ_Columna_Nombre", "Columna"))
                            vRCtcola.From(New TFrom("Factura_Detalle_Observacion", "F", True))
                            vRCtcola.From(New TFrom("Factura_Observacion_Columna", "C", True))
                            vRCtcola.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TField("C", "Observ_Id"))
                            ' The second filter limits the column list to the observation in the
                            ' current row.
                            vRCtcola.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TValue(vRowObservacion!Observ_Id))
                            'Una comuna abajo de otra en la misma observacion, filtrando directamente en el query
                            If vRCtcola.Open Then
                                If vRCtcola.RowCount > 0 Then
                                    For Each vItem As DataRow In vRCtcola.Data.Rows
                                        ' The first column name is stored as is and later ones are
                                        ' appended after "|"; for example, columns "Serie" and
                                        ' "Lote" give "Serie|Lote".
                                        If vRowObservacion!NombreColumna = "" Then
                                            vRowObservacion!NombreColumna = vItem!Columna
                                        Else
                                            vRowObservacion!NombreColumna = vRowObservacion!NombreColumna & "|" & vItem!Columna
                                        End If

                                    Next
                                End If
                            Else
                                ' A failed column query aborts the whole load: the catch below
                                ' returns False, and no observation table is added to
                                ' _Cols.Detalle.
                                Throw New Exception(vRCtcola.MSG_Error)
                            End If


                        End If
                    Next
                    ' The table is added only after every row has been processed, so consumers
                    ' never see partly built column names.
                    _Cols.Detalle.Tables.Add(vRDetalleObservacion.Data)
                    Return True
                Else
                    ' No observations found: nothing is added and _MsgError stays empty, which
                    ' tells this case apart from a failure.
                    Return False
                End If
            Else
                Throw New Exception(vRDetalleObservacion.MSG_Error)
            End If
        Catch ex As Exception
            ' Both query failures and unexpected exceptions end here; the message is logged and
            ' kept in _MsgError for the caller.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region
End Class
