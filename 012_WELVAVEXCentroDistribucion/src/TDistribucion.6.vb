' Builds data tables for distribution screens by composing queries with the TQuery builder on the
' connection of the current _Transaccion. One method returns one row per branch and article for
' the branches listed in Sucursal_x_Cedi under the caller's Sucursal, with quantity, stock and
' in-transit columns. It uses the articles of an existing distribution or, when there is no
' distribution id, a single article. The other method follows a local receipt header to its order,
' then to a suggestion, and returns the net suggested quantities for the receipt's supplier. Both
' report failure alike: the message goes to _MsgError and Save_Msg, and the caller receives
' Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Generales"

    ''' <summary>
    ''' Returns the "Sucursales" table after Formatea_Datatable_Boleta, or Nothing on any failure.
    ''' The query shape depends on whether pParam.DistribucionID refers to a saved distribution.
    ''' </summary>
    Private Function Cargar_Sucursales_Articulos(ByVal pParam As ParamFilter) As DataTable
        Try
            ' A positive id, for example 15, reads the articles already in that distribution. An
            ' id of 0 or less queries only pParam.Articulo, with every quantity set to zero.
            If pParam.DistribucionID > 0 Then
                ' This subquery becomes the IN list for the main query, so only articles recorded
                ' in this distribution's Inv_Dist_Detalle_Art rows appear. Distinct keeps each
                ' article id once.
                Dim SQuery_Detalle As New TQuery(_Transaccion.Conexion)
                SQuery_Detalle.Distinct = True
                SQuery_Detalle.Selected(New TField("Articulo_Id"))
                SQuery_Detalle.From(New TFrom("Inv_Dist_Detalle_Art", True))
                SQuery_Detalle.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                SQuery_Detalle.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                SQuery_Detalle.Where(New TField("Dist_Id"), OperadoresFiltros.Igual, New TValue(pParam.DistribucionID))

                ' The joins chain from each branch to its parameters and then to the article rows
                ' of that branch's billing warehouse.
                Dim TJoin_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
                TJoin_Sucursal.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                TJoin_Sucursal.Where(New TField("SC", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                Dim TJoin_Parametro_Sucursal As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "PS", True)
                TJoin_Parametro_Sucursal.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("PS", "Emp_Id"))
                TJoin_Parametro_Sucursal.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("PS", "Suc_Id"))
                ' Only the Bodega_Facturacion parameter row is joined. Because the join is inner,
                ' a branch without that parameter drops out of the result.
                TJoin_Parametro_Sucursal.Where(New TField("PS", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
                Dim TJoin_Articulo_x_Compra As New TJoin(TTipoJoin.Inner, "Articulo_x_Compra", "AxC", True)
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxC", "Suc_Id"))
                ' The parameter's value is matched against AxC.Bodega_Id, so stock and transit
                ' figures come from the warehouse that the parameter names.
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Parametro_Valor"), OperadoresFiltros.Igual, New TField("AxC", "Bodega_Id"))
                ' A left join keeps a branch even when the distribution has no detail line for it.
                ' The IsNull below then turns its missing quantity into 0.
                Dim TJoin_Detalle As New TJoin(TTipoJoin.Left, "Inv_Dist_Detalle_Ped", "D", True)
                TJoin_Detalle.Where(New TField("AxC", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                TJoin_Detalle.Where(New TField("AxC", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Destino"))
                TJoin_Detalle.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
                ' The distribution filter sits in the join condition rather than the WHERE clause.
                ' Moving it to WHERE would discard branches that have no detail line and turn the
                ' left join into an inner one.
                TJoin_Detalle.Where(New TField("D", "Dist_ID"), OperadoresFiltros.Igual, New TValue(pParam.DistribucionID))

                Dim SQuery_Resultado As New TQuery(_Transaccion.Conexion)
                SQuery_Resultado.Selected(New TCast(New TField("S", "Suc_Id"), TypeField.Int, "ID"))
                SQuery_Resultado.Selected(New TField("S", "Suc_Nombre", "Nombre"))
                SQuery_Resultado.Selected(New TField("AxC", "Articulo_Id", "Articulo"))
                SQuery_Resultado.Selected(New TIsNull(New TField("D", "Detalle_Cantidad"), New TValue(0), "Cantidad"))
                SQuery_Resultado.Selected(New TField("AxC", "AxC_Existencia_Total", "Existencia"))
                SQuery_Resultado.Selected(New TField("AxC", "AxC_Transito", "Transito"))
                ' Indice restarts at 1 for each article. For example, an article stocked in three
                ' branches yields rows numbered 1, 2 and 3.
                SQuery_Resultado.Selected(New TField("", "Row_Number() Over(Partition By AxC.Articulo_Id Order By AxC.Articulo_Id Asc)", "Indice"))
                SQuery_Resultado.From(New TFrom("Sucursal_x_Cedi", "SC", True))
                SQuery_Resultado.From(TJoin_Sucursal)
                SQuery_Resultado.From(TJoin_Parametro_Sucursal)
                SQuery_Resultado.From(TJoin_Articulo_x_Compra)
                SQuery_Resultado.From(TJoin_Detalle)
                SQuery_Resultado.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                ' The caller's Sucursal is matched against Cedi_Id, so the rows returned belong to
                ' the branches linked to it, not to the caller's own branch.
                SQuery_Resultado.Where(New TField("SC", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                ' Passing Nothing as the value and SQuery_Detalle as the last argument produces an
                ' IN (subquery) filter.
                SQuery_Resultado.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.En, Nothing, SQuery_Detalle)
                SQuery_Resultado.Where(New TField("AxC", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(True))
                SQuery_Resultado.OrdenBy(New TField("AxC", "Articulo_Id"), TipoOrden.Ascendente)
                SQuery_Resultado.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)

                ' A failed Open is raised with the method name as prefix, and the Catch block
                ' below handles it.
                If SQuery_Resultado.Open Then
                    SQuery_Resultado.Data.TableName = "Sucursales"
                    Return Formatea_Datatable_Boleta(SQuery_Resultado.Data)
                Else
                    Throw New Exception("Cargar_Sucursales_Articulos: " & SQuery_Resultado.MSG_Error)
                End If
            Else
                ' With no distribution there are no detail lines to join, so the filter on
                ' pParam.Articulo goes into the Articulo_x_Compra join instead.
                Dim TJoin_Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
                TJoin_Sucursal.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                TJoin_Sucursal.Where(New TField("SC", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
                Dim TJoin_Parametro_Sucursal As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "PS", True)
                TJoin_Parametro_Sucursal.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("PS", "Emp_Id"))
                TJoin_Parametro_Sucursal.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("PS", "Suc_Id"))
                TJoin_Parametro_Sucursal.Where(New TField("PS", "Parametro_Nombre"), OperadoresFiltros.Igual, New TValue("Bodega_Facturacion"))
                Dim TJoin_Articulo_x_Compra As New TJoin(TTipoJoin.Inner, "Articulo_x_Compra", "AxC", True)
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxC", "Emp_Id"))
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxC", "Suc_Id"))
                TJoin_Articulo_x_Compra.Where(New TField("PS", "Parametro_Valor"), OperadoresFiltros.Igual, New TField("AxC", "Bodega_Id"))
                TJoin_Articulo_x_Compra.Where(New TField("AxC", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))

                Dim SQuery_Resultado As New TQuery(_Transaccion.Conexion)
                SQuery_Resultado.Selected(New TCast(New TField("S", "Suc_Id"), TypeField.Int, "ID"))
                SQuery_Resultado.Selected(New TField("S", "Suc_Nombre", "Nombre"))
                SQuery_Resultado.Selected(New TField("AxC", "Articulo_Id", "Articulo"))
                ' Cantidad is a constant 0 so that both branches return the same columns.
                SQuery_Resultado.Selected(New TValue(0, "Cantidad"))
                ' Existencia is summed per branch and article, and IsNull turns a null sum into 0.
                SQuery_Resultado.Selected(New TIsNull(New TSum(New TField("AxC", "AxC_Existencia_Total")), New TValue(0), "Existencia"))
                ' Transito takes the largest value in each group rather than a sum.
                SQuery_Resultado.Selected(New TMax(New TField("AxC", "AxC_Transito"), "Transito"))
                SQuery_Resultado.Selected(New TField("", "Row_Number() Over(Partition By AxC.Articulo_Id Order By AxC.Articulo_Id Asc)", "Indice"))
                SQuery_Resultado.From(New TFrom("Sucursal_x_Cedi", "SC", True))
                SQuery_Resultado.From(TJoin_Sucursal)
                SQuery_Resultado.From(TJoin_Parametro_Sucursal)
                SQuery_Resultado.From(TJoin_Articulo_x_Compra)
                SQuery_Resultado.Where(New TField("SC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                SQuery_Resultado.Where(New TField("SC", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                SQuery_Resultado.Where(New TField("AxC", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(True))
                ' Grouping by branch and article leaves one row per branch. For example, two AxC
                ' rows with stock 5 and 7 become Existencia 12.
                SQuery_Resultado.GroupBy("S", "Suc_Id")
                SQuery_Resultado.GroupBy("S", "Suc_Nombre")
                SQuery_Resultado.GroupBy("AxC", "Articulo_Id")
                SQuery_Resultado.OrdenBy(New TField("AxC", "Articulo_Id"), TipoOrden.Ascendente)
                SQuery_Resultado.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)

                If SQuery_Resultado.Open Then
                    SQuery_Resultado.Data.TableName = "Sucursales"
                    Return Formatea_Datatable_Boleta(SQuery_Resultado.Data)
                Else
                    Throw New Exception("Cargar_Sucursales_Articulos: " & SQuery_Resultado.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ' Any error is logged and kept in _MsgError. Returning Nothing tells the caller that
            ' loading failed.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Three queries run in sequence, each using a key read from the one before. The receipt header
    ''' gives Orden_Id and Prov_Id, the order gives Sugerido_Id, and the suggestion's detail gives
    ''' the final rows.
    ''' </summary>
    Private Function Cargar_Sugerido(ByVal pParam As ParamFilter) As DataTable
        Try
            ' A single TQuery serves all three steps. Clear resets its select, from and where
            ' parts before each step, so that filters do not carry over.
            Dim SQuery_Encabezado As New TQuery(_Transaccion.Conexion)

            SQuery_Encabezado.Clear()
            SQuery_Encabezado.Selected(New TField("A", "Orden_Id"))
            SQuery_Encabezado.Selected(New TField("A", "Prov_Id"))
            SQuery_Encabezado.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            SQuery_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            SQuery_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            SQuery_Encabezado.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            SQuery_Encabezado.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))
            ' Only a header in state "PD" whose supplier has Prov_Distribuye = 1 qualifies.
            SQuery_Encabezado.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("PD"))
            SQuery_Encabezado.Where(New TField("A", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            If Not SQuery_Encabezado.Open Then Throw New Exception(SQuery_Encabezado.MSG_Error)

            ' Only the first row is read. If no header matches, Rows(0) raises an error, the Catch
            ' block handles it and the method returns Nothing.
            Dim Orden_Id As Long = CLng(SQuery_Encabezado.Data.Rows(0)("Orden_Id"))
            Dim Prov_Id As Long = CLng(SQuery_Encabezado.Data.Rows(0)("Prov_Id"))
            SQuery_Encabezado.Clear()
            SQuery_Encabezado.Selected(New TField("A", "Sugerido_Id"))
            SQuery_Encabezado.From(New TFrom("Sugerido_Pedido_Orden_Detalle", "A", True))
            SQuery_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' The suggestion is looked up under document type "LOC", using the order id taken from
            ' the header.
            SQuery_Encabezado.Where(New TField("A", "Tipo_Doc"), OperadoresFiltros.Igual, New TValue("LOC"))
            SQuery_Encabezado.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            SQuery_Encabezado.Where(New TField("A", "Documento_Id"), OperadoresFiltros.Igual, New TValue(Orden_Id))
            If Not SQuery_Encabezado.Open Then Throw New Exception(SQuery_Encabezado.MSG_Error)

            ' As with the header, only the first suggestion row is read. A missing suggestion ends
            ' in the Catch block.
            Dim Sugerido_Id As Long = CLng(SQuery_Encabezado.Data.Rows(0)("Sugerido_Id"))

            SQuery_Encabezado.Clear()
            SQuery_Encabezado.Selected(New TField("A", "Suc_Id"))
            SQuery_Encabezado.Selected(New TField("A", "Articulo_Id"))
            ' Cantidad is returned net of Bonificado. For example, 10 ordered with 3 bonus gives
            ' 7.
            SQuery_Encabezado.Selected(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado"), "Cantidad"))
            SQuery_Encabezado.From(New TFrom("Sugerido_Detalle", "A", True))
            SQuery_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            SQuery_Encabezado.Where(New TField("A", "Sugerido_Id"), OperadoresFiltros.Igual, New TValue(Sugerido_Id))
            SQuery_Encabezado.Where(New TField("A", "Proveedor_Id"), OperadoresFiltros.Igual, New TValue(Prov_Id))
            ' Rows whose net is zero or negative are excluded. For example, 4 with 4 bonus does
            ' not appear.
            SQuery_Encabezado.Where(New TExpOperation(New TField("A", "Cantidad"), OperacionExp.Resta, New TField("A", "Bonificado")), OperadoresFiltros.Mayor, New TValue(0))
            ' Rows are sorted by branch and then by article.
            SQuery_Encabezado.OrdenBy("A", "Suc_Id", TipoOrden.Ascendente)
            SQuery_Encabezado.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)
            If Not SQuery_Encabezado.Open Then Throw New Exception(SQuery_Encabezado.MSG_Error)
            SQuery_Encabezado.Data.TableName = "Sugerido"
            Return SQuery_Encabezado.Data
        Catch ex As Exception
            ' The message is stored before logging, and "Cargar_Sugerido" is passed as the source
            ' instead of ex.Source.
            _MsgError = ex.Message
            Save_Msg(Me, _MsgError, "Cargar_Sugerido")

            Return Nothing
        End Try
    End Function

#End Region

End Class
