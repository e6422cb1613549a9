' Loads the detail, lot, discount and tax lines of one local boleta from the database through
' TQuery objects bound to _Transaccion.Conexion. Every query filters on the boleta key held in
' _Cols (Emp_Id, Suc_Id, Bodega_Id, Boleta_Id), so those columns must be set before any of these
' methods runs. pEsHist picks the history table set instead of the current one. Detail and lot
' results are added to _Data as the tables "Detalle" and "DetalleLotes". Discount and tax results
' go to Retorna_Desc_Faltantes and Retorna_Imp_Faltantes, and whatever those return is the result.
' Failures are logged through Save_Msg and reported as False rather than thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad.Cifrado
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoDatos.TipoString
Partial Public Class TBoletaLocal
    Inherits TManagerTable
#Region "Llenar"

    ''' <summary>
    ''' Reads the discount rows of the current boleta, optionally narrowed to one article. It hands
    ''' the resulting table, renamed "Descuentos", to Retorna_Desc_Faltantes, and that call's result
    ''' becomes this method's result.
    ''' </summary>
    Public Function LlenarDescuentosBoletaLocal(ByVal pArticulo_Id As String, ByVal pEsHist As Boolean) As Boolean
        Try

            Dim VQuery As New TQuery(_Transaccion.Conexion)
            VQuery.Selected(New TField("A", "Emp_Id"))
            VQuery.Selected(New TField("A", "Suc_Id"))
            VQuery.Selected(New TField("A", "Bodega_Id"))
            VQuery.Selected(New TField("A", "Boleta_Id"))
            VQuery.Selected(New TField("A", "Detalle_Id"))
            VQuery.Selected(New TField("A", "Articulo_Id"))
            ' The discount key and the definition name come out under the aliases Id and Nombre,
            ' so consumers must read those names rather than DefDesc_Id or DefDesc_Nombre.
            VQuery.Selected(New TField("A", "DefDesc_Id", "Id"))
            VQuery.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            VQuery.Selected(New TField("A", "Detalle_Porcentaje"))
            VQuery.Selected(New TField("A", "Detalle_Monto"))
            ' True reads Boleta_Local_Detalle_Desc_Hist and False reads Boleta_Local_Detalle_Desc;
            ' the columns selected are the same in both cases.
            If pEsHist = True Then
                VQuery.From(New TFrom("Boleta_Local_Detalle_Desc_Hist", "A", True))
            Else
                VQuery.From(New TFrom("Boleta_Local_Detalle_Desc", "A", True))
            End If

            ' The definition table is listed as a second source with no join object, so the two
            ' Where conditions on B below link it to A.
            VQuery.From(New TFrom("prov_def_Descuentos", "B", True))

            ' These four equalities restrict the rows to the one boleta identified by _Cols.
            VQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            VQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            VQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            VQuery.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            ' An empty pArticulo_Id adds no article filter, so every article of the boleta is
            ' returned. VB string comparison treats Nothing as equal to "", so Nothing behaves the
            ' same way.
            If pArticulo_Id <> "" Then
                VQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End If


            ' B is matched to A on both Emp_Id and DefDesc_Id. A discount row whose DefDesc_Id has
            ' no definition for that company is therefore left out of the result.
            VQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            VQuery.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))

            If VQuery.Open Then
                ' The table is renamed before it is passed on, so Retorna_Desc_Faltantes receives
                ' it under the name "Descuentos".
                VQuery.Data.TableName = "Descuentos"
            Else
                ' On a failed open, only Save_Msg records the query error here; _MsgError is not
                ' assigned on this path, unlike the catch block.
                Save_Msg(Me, VQuery.MSG_Error, "LlenarDescuentosOrdenLocal")
                Return False
            End If

            ' pEsHist is forwarded so the follow-up call knows which table set these rows came
            ' from.
            Return Retorna_Desc_Faltantes(VQuery.Data, pEsHist)

        Catch ex As Exception
            ' Any exception is logged with its source, kept in _MsgError for the caller, and
            ' turned into a False result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the tax rows of the current boleta, optionally for one article, and hands the table,
    ''' renamed "Impuestos", to Retorna_Imp_Faltantes. That call's result becomes this method's
    ''' result.
    ''' </summary>
    Public Function LlenarImpuestosBoletaLocal(ByVal pArticulo_Id As String, ByVal pEsHist As Boolean) As Boolean
        Try

            Dim VQuery As New TQuery(_Transaccion.Conexion)
            VQuery.Selected(New TField("A", "Emp_Id"))
            VQuery.Selected(New TField("A", "Suc_Id"))
            VQuery.Selected(New TField("A", "Bodega_Id"))
            VQuery.Selected(New TField("A", "Boleta_Id"))
            VQuery.Selected(New TField("A", "Detalle_Id"))
            VQuery.Selected(New TField("A", "Articulo_Id"))
            VQuery.Selected(New TField("A", "Impuesto_Id"))
            VQuery.Selected(New TField("A", "Detalle_CostoConDesc"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto_Monto_Bonifica"))

            ' True reads Boleta_Local_Detalle_Imp_Hist and False reads Boleta_Local_Detalle_Imp.
            ' This query uses a single table, with no join to a tax definition.
            If pEsHist = True Then
                VQuery.From(New TFrom("Boleta_Local_Detalle_Imp_Hist", "A", True))
            Else
                VQuery.From(New TFrom("Boleta_Local_Detalle_Imp", "A", True))
            End If

            VQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            VQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            VQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            VQuery.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            ' As with discounts, an empty or Nothing pArticulo_Id returns the taxes of every
            ' article on the boleta.
            If pArticulo_Id <> "" Then
                VQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End If

            If VQuery.Open Then
                VQuery.Data.TableName = "Impuestos"
            Else
                ' Only Save_Msg is called on this failure path; _MsgError keeps whatever value it
                ' had.
                Save_Msg(Me, VQuery.MSG_Error, "LlenarImpuestosOrdenLocal")
                Return False
            End If

            ' Unlike the discount case, pEsHist is not passed on here; Retorna_Imp_Faltantes
            ' receives only the table.
            Return Retorna_Imp_Faltantes(VQuery.Data)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads every detail line of the current boleta with article data from Articulo_Info, and adds
    ''' the result to _Data as the table "Detalle".
    ''' </summary>
    Private Function LlenarDetalleBoletaLocal(ByVal pEsHist As Boolean) As Boolean
        Try
            ' This is an inner join on Emp_Id and Articulo_Id, so a detail line whose article has
            ' no Articulo_Info row for that company does not appear in "Detalle".
            Dim VJoin As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            VJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            VJoin.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim VQuery As New TQuery(_Transaccion.Conexion)
            VQuery.Selected(New TField("A", "Emp_Id"))
            VQuery.Selected(New TField("A", "Suc_Id"))
            VQuery.Selected(New TField("A", "Bodega_Id"))
            VQuery.Selected(New TField("A", "Boleta_Id"))
            VQuery.Selected(New TField("A", "Detalle_Id"))
            VQuery.Selected(New TField("A", "Detalle_Num_Factura"))
            VQuery.Selected(New TField("A", "Detalle_Art_Nombre"))
            VQuery.Selected(New TField("A", "Detalle_Tipo_Linea"))
            VQuery.Selected(New TField("A", "Articulo_Id"))
            VQuery.Selected(New TField("B", "Articulo_Codigo_Principal", "Principal"))
            VQuery.Selected(New TField("A", "Detalle_Art_Nombre"))
            VQuery.Selected(New TField("A", "Detalle_Fecha"))
            VQuery.Selected(New TField("A", "Detalle_Transito"))
            VQuery.Selected(New TField("A", "Detalle_Bulto"))
            VQuery.Selected(New TField("A", "Detalle_Cantidad_Pedida"))
            VQuery.Selected(New TField("A", "Detalle_Cantidad_Entrada"))
            VQuery.Selected(New TField("A", "Detalle_Cantidad_Facturada"))
            VQuery.Selected(New TField("A", "Detalle_Cantidad_Scaneo"))
            VQuery.Selected(New TField("A", "Detalle_Bonificacion"))
            VQuery.Selected(New TField("A", "Detalle_Porc_Pronto_Pago"))
            VQuery.Selected(New TField("A", "Detalle_Pronto_Pago"))
            VQuery.Selected(New TField("A", "Detalle_Costo_Bruto"))
            VQuery.Selected(New TField("A", "Detalle_Porc_Descuento"))
            VQuery.Selected(New TField("A", "Detalle_Descuento"))
            VQuery.Selected(New TField("A", "Detalle_Costo_Neto"))
            VQuery.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto"))
            VQuery.Selected(New TField("A", "Detalle_SubTotal_Bruto"))
            VQuery.Selected(New TField("A", "Detalle_SubTotal_Neto"))
            VQuery.Selected(New TField("A", "Detalle_Gasto"))
            VQuery.Selected(New TField("A", "Detalle_Gasto_Externo"))
            VQuery.Selected(New TField("A", "Detalle_Total"))
            VQuery.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            VQuery.Selected(New TField("A", "Detalle_Costo_Promedio_Inv"))
            VQuery.Selected(New TField("A", "Detalle_Ultimo_Costo_Inv"))
            VQuery.Selected(New TField("A", "Detalle_Factor_Unidades"))
            VQuery.Selected(New TField("A", "Detalle_Pedido_Esp"))
            ' If Articulo_Decimales is null it comes back as 0 under the same column name, so
            ' readers can treat it as a number without a null check.
            VQuery.Selected(New TIsNull(New TField("B", "Articulo_Decimales"), New TValue(0), "Articulo_Decimales"))
            VQuery.Selected(New TField("A", "Detalle_Bonifica_CalcIV"))
            VQuery.Selected(New TField("A", "Detalle_Bonifica_AfectaCosto"))
            VQuery.Selected(New TField("A", "Detalle_Costo_Bruto_Orden"))
            VQuery.Selected(New TField("A", "Detalle_Descuento_Orden"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto_Orden"))
            VQuery.Selected(New TField("A", "Detalle_Impuesto_Bonifica"))

            ' Articulo_Aplica_Lote is defaulted to 0 in the same way. Articulo_Dias_Vence and
            ' Articulo_Vence below get no default and can still be null.
            VQuery.Selected(New TIsNull(New TField("B", "Articulo_Aplica_Lote"), New TValue(0), "Articulo_Aplica_Lote"))
            VQuery.Selected(New TField("B", "Articulo_Dias_Vence"))
            VQuery.Selected(New TField("B", "Articulo_Vence"))
            ' Detalle_Auditado is selected only from the current table. In the history case the
            ' "Detalle" table has no such column, and code reading it must allow for that.
            If pEsHist = False Then
                VQuery.Selected(New TField("A", "Detalle_Auditado"))
                VQuery.From(New TFrom("Boleta_Local_Detalle", "A", True))
            Else
                VQuery.From(New TFrom("Boleta_Local_Detalle_Hist", "A", True))
            End If
            VQuery.From(VJoin)

            VQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            VQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            VQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            VQuery.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If VQuery.Open Then
                VQuery.Data.TableName = "Detalle"
                ' _Data must not already contain a table named "Detalle". A second Add under the
                ' same name throws, and the catch block then returns False.
                _Data.Tables.Add(VQuery.Data)
                Return True
            Else
                ' Unlike the discount and tax loaders, this path also copies the query error into
                ' _MsgError for the caller.
                Save_Msg(Me, VQuery.MSG_Error, "LlenarDetalleBoletaLocal")
                _MsgError = VQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the lot rows of the current boleta, with the article's name and principal code, and
    ''' adds them to _Data as the table "DetalleLotes".
    ''' </summary>
    Private Function LlenarDetalleBoletaLocalLote(ByVal pEsHist As Boolean) As Boolean
        Try
            Dim VJoin As New TJoin(TTipoJoin.Inner, "Articulo_Info", "B", True)
            VJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            VJoin.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            Dim VQuery As New TQuery(_Transaccion.Conexion)
            VQuery.Selected(New TField("A", "Emp_Id"))
            VQuery.Selected(New TField("A", "Suc_Id"))
            VQuery.Selected(New TField("A", "Bodega_Id"))
            ' Boleta_Id and Detalle_Id are used as filters but not selected. Lot rows can be tied
            ' back to detail lines only through Emp_Id, Suc_Id, Bodega_Id and Articulo_Id.
            VQuery.Selected(New TField("A", "Articulo_Id"))
            ' Lot columns are renamed, for example Lote_Cantidad_Diferencia becomes Devolucion,
            ' and consumers of "DetalleLotes" depend on these aliases.
            VQuery.Selected(New TField("A", "Lote_Numero", "Lote"))
            VQuery.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            VQuery.Selected(New TField("A", "Lote_Cantidad_Diferencia", "Devolucion"))
            VQuery.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            VQuery.Selected(New TField("A", "Lote_Vence", "Vence"))
            VQuery.Selected(New TField("A", "Detalle_Existente"))
            VQuery.Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            VQuery.Selected(New TField("B", "Articulo_Codigo_Principal", "Principal"))

            ' False reads Boleta_Local_Detalle_Lote and True reads Boleta_Local_Detalle_Lote_Hist.
            ' Both share the same inner join to Articulo_Info, so lots of articles without info
            ' rows are dropped.
            If pEsHist = False Then
                VQuery.From(New TFrom("Boleta_Local_Detalle_Lote", "A", True))
            Else
                VQuery.From(New TFrom("Boleta_Local_Detalle_Lote_Hist", "A", True))
            End If

            VQuery.From(VJoin)
            VQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            VQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            VQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            VQuery.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If VQuery.Open Then
                VQuery.Data.TableName = "DetalleLotes"
                ' As with "Detalle", a table named "DetalleLotes" already in _Data makes this Add
                ' throw, and the method then returns False.
                _Data.Tables.Add(VQuery.Data)
                Return True
            Else
                ' The query error is both logged and stored in _MsgError, so the caller can read
                ' why the lots could not be loaded.
                Save_Msg(Me, VQuery.MSG_Error, "DetalleLotes")
                _MsgError = VQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
