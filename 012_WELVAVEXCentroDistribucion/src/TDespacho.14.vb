' Private helpers of TDespacho read and write dispatch detail rows and load pending queue
' documents, all through the query builders on the shared _Transaccion.Conexion connection.
' Insertar_Detalle works out the next Detalle_Id for an order key and inserts a row copied column
' by column from the given DataRow. Borrar_Detalle deletes the detail rows that match the order
' key and article. Both report failure by returning False with the text in _MsgError instead of
' throwing, while Consultar_Documentos_Pendientes throws and, on success, adds its result to
' _Data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion
Imports WELVAVEX.MENSAJES

Partial Public Class TDespacho
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Metodos Privados"

    ''' <summary>
    ''' Expects pDr to hold every column read below; a missing column raises inside the Try and ends
    ''' as False with the exception text in _MsgError. Detalle_Id is not read from pDr but numbered
    ''' within the Emp/Suc/CEDI/Pedido/SubPedido key.
    ''' </summary>
    Private Function Insertar_Detalle(ByVal pDr As DataRow) As Boolean

        Try
            Dim qM As TQuery
            Dim lVal As Integer

            qM = New TQuery(_Transaccion.Conexion)
            ' MAX over the rows of the same order key returns a single row, and its value is DB
            ' null when the key has no details yet.
            qM.Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            qM.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Despacho_Detalle", "A", True))
            qM.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pDr("Emp_Id")))
            qM.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pDr("Suc_Id")))
            qM.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pDr("CEDI_Id")))
            qM.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(pDr("Pedido_Id")))
            qM.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(pDr("SubPedido_Id")))

            ' The exception thrown when Open fails is caught by this function's own Catch, so the
            ' caller still only sees False, with qM.MSG_Error copied into _MsgError.
            If qM.Open Then
                ' Example: existing details 1, 2 and 5 give Maximo 5, so the new row gets 6; the
                ' first detail of a key gets 1.
                If IsDBNull(qM.Data.Rows(0).Item("Maximo")) Then
                    lVal = 1
                Else
                    lVal = qM.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' If the query fails to open, the error is reported and nothing is inserted.
                Throw New Exception(qM.MSG_Error)
            End If

            Dim sql As TInsert

            sql = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            sql.Table = "Inv_Despacho_Detalle"

            sql.Into("Emp_Id", New TValue(pDr("Emp_Id")))
            sql.Into("CEDI_Id", New TValue(pDr("CEDI_Id")))
            sql.Into("Suc_Id", New TValue(pDr("Suc_Id")))
            sql.Into("Bodega_CEDI", New TValue(pDr("Bodega_CEDI")))
            sql.Into("Pedido_Id", New TValue(pDr("Pedido_Id")))
            sql.Into("SubPedido_Id", New TValue(pDr("SubPedido_Id")))
            ' The computed lVal is the only inserted value that is not taken from pDr.
            sql.Into("Detalle_Id", New TValue(lVal))
            sql.Into("Articulo_Id", New TValue(pDr("Articulo_Id")))
            sql.Into("Detalle_Fecha", New TValue(pDr("Detalle_Fecha")))
            sql.Into("Detalle_Bulto", New TValue(pDr("Detalle_Bulto")))
            sql.Into("Detalle_Cantidad_Pedida", New TValue(pDr("Detalle_Cantidad_Pedida")))
            sql.Into("Detalle_Cantidad_Auditada", New TValue(pDr("Detalle_Cantidad_Auditada")))
            sql.Into("Detalle_Costo_Bruto_Ped", New TValue(pDr("Detalle_Costo_Bruto_Ped")))
            sql.Into("Detalle_Descuento_Ped", New TValue(pDr("Detalle_Descuento_Ped")))
            sql.Into("Detalle_Impuesto_Ped", New TValue(pDr("Detalle_Impuesto_Ped")))
            sql.Into("Detalle_Costo_Neto_Ped", New TValue(pDr("Detalle_Costo_Neto_Ped")))
            sql.Into("Detalle_Precio_Ped", New TValue(pDr("Detalle_Precio_Ped")))
            sql.Into("Detalle_Costo_Bruto_Desp", New TValue(pDr("Detalle_Costo_Bruto_Desp")))
            sql.Into("Detalle_Descuento_Desp", New TValue(pDr("Detalle_Descuento_Desp")))
            sql.Into("Detalle_Impuesto_Desp", New TValue(pDr("Detalle_Impuesto_Desp")))
            sql.Into("Detalle_Costo_Neto_Desp", New TValue(pDr("Detalle_Costo_Neto_Desp")))
            sql.Into("Detalle_Precio_Desp", New TValue(pDr("Detalle_Precio_Desp")))
            sql.Into("Detalle_Estado", New TValue(pDr("Detalle_Estado")))

            If sql.Execute = False Then
                ' The generated SQL text is appended right after the error message, with no
                ' separator, so the failing statement can be traced.
                _MsgError = "Detalle " & sql.MSG_Error & sql.SQL
                Insertar_Detalle = False
                Exit Function
            End If

            Insertar_Detalle = True

        Catch ex As Exception
            _MsgError = ex.Message
            Insertar_Detalle = False
        End Try
    End Function

    ''' <summary>
    ''' Removes every detail row of the order key that has the given Articulo_Id, so several lines
    ''' of one article under the same subpedido are deleted together. Failure returns False with the
    ''' message in _MsgError.
    ''' </summary>
    Private Function Borrar_Detalle(ByVal Dr As DataRow) As Boolean
        Try

            Dim sql As TDelete

            sql = New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            sql.Table = "Inv_Despacho_Detalle"
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Dr("Emp_id")))
            sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Dr("Suc_id")))
            sql.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(Dr("CEDI_id")))
            sql.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(Dr("Pedido_id")))
            sql.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Dr("SubPedido_id")))
            sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Dr("Articulo_id")))

            If sql.Execute = False Then
                _MsgError = sql.MSG_Error
                Borrar_Detalle = False
                Exit Function
            End If

            Borrar_Detalle = True

        Catch ex As Exception
            _MsgError = ex.Message
            Borrar_Detalle = False
        End Try
    End Function


    ''' <summary>
    ''' Lists the queue entries in pending state for the company in _Cols.Emp_Id and the CEDI in
    ''' _Cols.CEDI_Id, together with branch, client and subdocument names.
    ''' </summary>
    Private Sub Consultar_Documentos_Pendientes()
        ' The prefactura header is left-joined on company, branch and Prefactura_id, so queue
        ' entries are kept even when no prefactura matches.
        Dim j As New TJoin(TTipoJoin.Left, "PV_Prefactura_Encabezado", "P", True)

        j.Where(New TField("P", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
        j.Where(New TField("P", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_id"))
        j.Where(New TField("P", "Prefactura_id"), OperadoresFiltros.Igual, New TField("D", "Prefactura_id"))


        Dim qM As TQuery
        qM = New TQuery(_Transaccion.Conexion)

        qM.Selected(New TField("S", "Suc_ID"))
        qM.Selected(New TField("S", "Suc_Nombre"))
        qM.Selected(New TField("C", "Cliente_id"))
        qM.Selected(New TField("C", "Cliente_Nombre"))

        qM.Selected(New TField("C", "Cliente_id"))
        qM.Selected(New TField("C", "Cliente_Nombre"))


        qM.Selected(New TField("D", "Consecutivo"))
        qM.Selected(New TField("D", "Pedido_id"))
        qM.Selected(New TField("D", "Pedido_Tipo"))
        qM.Selected(New TField("D", "PreFactura_id"))
        qM.Selected(New TField("D", "Cola_TipoDoc"))
        qM.Selected(New TField("D", "Cola_SubDoc"))
        qM.Selected(New TField("U", "SubDoc_Nombre"))

        ' These sources are combined through the Where equalities below, so a queue row whose
        ' branch, client or document/subdocument pair has no match is left out.
        qM.From(New TFrom("Sucursal", "S", True))
        qM.From(New TFrom("Cliente", "C", True))
        qM.From(New TFrom("INV_Cola_Despacho_Fact", "D", True))
        qM.From(j)
        qM.From(New TFrom("SubDocumento", "U", True))
        qM.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        qM.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
        qM.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
        qM.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("U", "Emp_id"))
        qM.Where(New TField("D", "Cedi_id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
        qM.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
        qM.Where(New TField("D", "Cliente_id"), OperadoresFiltros.Igual, New TField("C", "Cliente_id"))
        ' Only entries whose Cola_Estado equals EstadoColaDesp_Fact.Pendiente are returned.
        qM.Where(New TField("D", "Cola_Estado"), OperadoresFiltros.Igual, New TValue(EstadoColaDesp_Fact.Pendiente))
        qM.Where(New TField("D", "Cola_TipoDoc"), OperadoresFiltros.Igual, New TField("U", "Doc_id"))
        qM.Where(New TField("D", "Cola_SubDoc"), OperadoresFiltros.Igual, New TField("U", "SubDoc_id"))

        ' Ascending insertion time puts the oldest queued document first.
        qM.OrdenBy("D", "Cola_Fec_Inserta", TipoOrden.Ascendente)

        If qM.Open Then
            ' The table is added to the shared _Data DataSet as "Credito"; a DataSet rejects a
            ' second table with the same name, so a table already named "Credito" must be removed
            ' before this runs again.
            qM.Data.TableName = "Credito"
            _Data.Tables.Add(qM.Data)
            Return
        End If

        ' Reached only when Open fails; unlike the other helpers, this one throws instead of
        ' setting _MsgError.
        Throw New Exception(qM.MSG_Error)

    End Sub

#End Region
End Class
