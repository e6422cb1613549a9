' Builds the row sets used for boleta editing in a distribution: the clients that receive
' articles, and the branches with their stock per article. Each function builds a TQuery on the
' connection of the shared _Transaccion by adding selected columns, sources, joins and filters. It
' then opens the query, names the result table and passes it through Formatea_Datatable_Boleta.
' Both branch functions pick the boleta detail table with the same two flags. On any failure a
' function logs the message with Save_Msg, stores it in _MsgError and returns Nothing, so callers
' must check for Nothing before using the table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

Partial Public Class TDistribucion
    Inherits TManagerTable

#Region " Habilitar_Edicion_Boleta_Local_Exterior "
    ' Cargar Clientes de la Distribución
    Private Function Cargar_Clientes_Distribucion(pParam As ParamFilter) As DataTable
        Try
            Dim xConsulta As New TQuery(_Transaccion.Conexion)

            'se agrega la estructura de datos que debemos retornar
            xConsulta.Selected(New TField("A", "Destino", "ID"))
            ' All three functions name their first five columns ID, Nombre, Articulo, Cantidad and
            ' Existencia.
            xConsulta.Selected(New TField("B", "Cliente_Nombre", "Nombre"))
            xConsulta.Selected(New TField("A", "Articulo_Id", "Articulo"))
            xConsulta.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            xConsulta.Selected(New TField("A", "Detalle_Existencia", "Existencia"))

            'fuentes de datos
            xConsulta.From(New TFrom("Inv_Dist_Detalle_Ped", "A"))
            xConsulta.From(New TFrom("Cliente", "B"))


            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), Valor2:=New TValue(pParam.Empresa))
            xConsulta.Where(New TField("A", "Suc_Id"), Valor2:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("A", "Dist_ID"), Valor2:=New TValue(pParam.DistribucionID))
            ' Only detail rows of type 1 are read, and for these Destino is matched against a
            ' client id below.
            xConsulta.Where(New TField("A", "Tipo"), Valor2:=New TValue(1))

            'condiciones
            xConsulta.Where(New TField("B", "Emp_Id"), Valor2:=New TField("A", "Emp_Id"))
            ' Both sources are plain From entries, so a detail row whose Destino has no Cliente
            ' row in the same company is left out.
            xConsulta.Where(New TField("B", "Cliente_ID"), Valor2:=New TField("A", "Destino"))


            If xConsulta.Open Then
                ' The table is named before formatting, so the returned DataTable carries the name
                ' "Clientes".
                xConsulta.Data.TableName = "Clientes"

                Return Formatea_Datatable_Boleta(xConsulta.Data)

            Else
                ' The query's own error text is logged and kept in _MsgError, and Nothing tells
                ' the caller that no table was built.
                Save_Msg(Me, xConsulta.MSG_Error, "Cargar_Clientes_Distribucion")
                _MsgError = xConsulta.MSG_Error

                Return Nothing
            End If


        Catch ex As Exception
            ' Exceptions, such as a failure in Formatea_Datatable_Boleta, take the same path but
            ' log ex.Source instead of the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

    ' Cargar Sucursales x Parametros
    Private Function Cargar_SucursalesXParametros(pParam As ParamFilter, pBoleta_Local As Boolean) As DataTable
        Try
            Dim xConsulta As New TQuery(_Transaccion.Conexion)

            Dim xTabla As String = ""

            ' For example, a local boleta with Prov_Distribuye False reads
            ' Boleta_Local_Detalle_Hist, and a foreign boleta reads Boleta_Exterior_Detalle_Hist
            ' whatever Prov_Distribuye is.
            If pBoleta_Local Then
                If pParam.Prov_Distribuye Then
                    xTabla = "Boleta_Local_Detalle"
                Else
                    xTabla = "Boleta_Local_Detalle_Hist"
                End If
            Else
                xTabla = "Boleta_Exterior_Detalle_Hist"
            End If

            Dim xJoinExistXBodega As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "B")
            xJoinExistXBodega.Where(New TField("B", "Emp_Id"), Valor2:=New TField("A", "Emp_Id"))
            xJoinExistXBodega.Where(New TField("B", "Suc_Id"), Valor2:=New TField("A", "Suc_Id"))
            ' The join stays Left, but this filter removes warehouse rows whose article id is an
            ' empty string.
            xJoinExistXBodega.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Diferente, Valor2:=New TValue(""))

            Dim xJoinArticuloXCompra As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "C")
            xJoinArticuloXCompra.Where(New TField("C", "Emp_Id"), Valor2:=New TField("A", "Emp_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Suc_Id"), Valor2:=New TField("A", "Suc_Id"))
            ' Purchase data is matched on both the article and the warehouse of the B row, not
            ' only on the branch.
            xJoinArticuloXCompra.Where(New TField("C", "Articulo_Id"), Valor2:=New TField("B", "Articulo_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Bodega_Id"), Valor2:=New TField("B", "Bodega_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Diferente, Valor2:=New TValue(""))

            Dim xJoinDetalleBoleta As New TJoin(TTipoJoin.Left, xTabla, "D")
            xJoinDetalleBoleta.Where(New TField("D", "Emp_Id"), Valor2:=New TField("B", "Emp_Id"))
            ' D is joined only by company and article, and its branch, boleta and warehouse come
            ' from the filters at the end of the query.
            xJoinDetalleBoleta.Where(New TField("D", "Articulo_Id"), Valor2:=New TField("B", "Articulo_Id"))

            'Este join permite saber cual es la bodega temporal
            Dim xJoinParametros As New TJoin(TTipoJoin.Inner, "Parametro_Sucursal", "P")
            ' Sucursal is paired with its parameter row named Bodega_RecepcionMercaderia, and the
            ' Inner join drops branches that have no such row.
            xJoinParametros.Where(New TField("S", "Emp_Id"), Valor2:=New TField("P", "Emp_Id"))
            xJoinParametros.Where(New TField("S", "Suc_Id"), Valor2:=New TField("P", "Suc_Id"))
            xJoinParametros.Where(New TField("P", "Parametro_Nombre"), Valor2:=New TValue("Bodega_RecepcionMercaderia"))

            Dim xConsultaJoinSucursalParametro As New TQuery(_Transaccion.Conexion)
            xConsultaJoinSucursalParametro.Selected(New TField("S", "Emp_Id", "Emp_Id"))
            xConsultaJoinSucursalParametro.Selected(New TField("S", "Suc_Id", "Suc_Id"))
            ' Parametro_Valor is cast to an integer so that it can be compared with B.Bodega_Id in
            ' the join below.
            xConsultaJoinSucursalParametro.Selected(New TCast(New TField("P", "Parametro_Valor"), TypeField.Int, "Bodega_Id"))
            xConsultaJoinSucursalParametro.From(New TFrom("Sucursal", "S"))
            xConsultaJoinSucursalParametro.From(xJoinParametros)

            ' The subquery is aliased JSP and joined on company, branch and warehouse, and the
            ' Left join keeps warehouses that are not the temporary one.
            Dim xJoinBodegaTemporal As New TJoin(TTipoJoin.Left, xConsultaJoinSucursalParametro, "JSP")
            xJoinBodegaTemporal.Where(New TField("B", "Emp_Id"), Valor2:=New TField("JSP", "Emp_Id"))
            xJoinBodegaTemporal.Where(New TField("B", "Suc_Id"), Valor2:=New TField("JSP", "Suc_Id"))
            xJoinBodegaTemporal.Where(New TField("B", "Bodega_Id"), Valor2:=New TField("JSP", "Bodega_Id"))


            xConsulta.Selected(New TCast(New TField("A", "Suc_Id"), TypeField.Int, "ID"))
            xConsulta.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            xConsulta.Selected(New TField("B", "Articulo_id", "Articulo"))
            ' Cantidad is a constant 0 in every row, not a stored value.
            xConsulta.Selected(New TValue(0, "Cantidad"))
            ' Existencia adds up the total stock of the matched purchase rows, while PVD takes the
            ' highest daily average among them.
            xConsulta.Selected(New TSum(New TField("C", "AxC_Existencia_Total"), "Existencia"))
            xConsulta.Selected(New TMax(New TField("C", "AxC_Promedio_Diario"), "PVD"))

            'fuentes de datos
            xConsulta.From(New TFrom("Sucursal", "A"))
            xConsulta.From(xJoinExistXBodega)
            xConsulta.From(xJoinArticuloXCompra)
            xConsulta.From(xJoinDetalleBoleta)
            xConsulta.From(xJoinBodegaTemporal)


            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), Valor2:=New TValue(pParam.Empresa))
            xConsulta.Where(New TField("D", "Suc_id"), Valor2:=New TValue(pParam.Sucursal))
            ' The requesting branch is excluded from the result, so with Sucursal 3 the rows come
            ' from every other branch but 3, while the boleta detail must belong to branch 3.
            xConsulta.Where(New TField("A", "Suc_id"), OperadoresFiltros.Diferente, Valor2:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("D", "Boleta_id"), Valor2:=New TValue(pParam.DocId))
            xConsulta.Where(New TField("D", "Bodega_id"), Valor2:=New TValue(pParam.Bodega))


            If xConsulta.Open Then
                xConsulta.Data.TableName = "Sucursales"

                Return Formatea_Datatable_Boleta(xConsulta.Data)

            Else
                Save_Msg(Me, xConsulta.MSG_Error, "Cargar_Sucursales")
                _MsgError = xConsulta.MSG_Error

                Return Nothing
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function


    ' Cargar Sucursales
    Private Function Cargar_Sucursales(pParam As ParamFilter, pBoleta_Local As Boolean) As DataTable
        Try
            Dim xTabla As String = String.Empty

            ' The detail table is chosen with the same rules as in Cargar_SucursalesXParametros.
            If pBoleta_Local Then
                If pParam.Prov_Distribuye Then
                    xTabla = "Boleta_Local_Detalle"
                Else
                    xTabla = "Boleta_Local_Detalle_Hist"
                End If
            Else
                xTabla = "Boleta_Exterior_Detalle_Hist"
            End If

            'Join para tener la sucursal
            Dim xJoinSucursales As New TJoin(TTipoJoin.Left, "Sucursal_x_Cedi", "D")
            xJoinSucursales.Where(New TField("A", "Emp_Id"), Valor2:=New TField("D", "Emp_Id"))
            ' Only Sucursal_x_Cedi rows whose Cedi_Id equals the requesting branch are joined, so
            ' B holds the branches attached to it.
            xJoinSucursales.Where(New TField("D", "Cedi_Id"), Valor2:=New TValue(pParam.Sucursal))

            Dim xJoinSucursales1 As New TJoin(TTipoJoin.Left, "Sucursal", "B")
            xJoinSucursales1.Where(New TField("D", "Emp_Id"), Valor2:=New TField("B", "Emp_Id"))
            xJoinSucursales1.Where(New TField("D", "Suc_Id"), Valor2:=New TField("B", "Suc_Id"))

            Dim xJoinExistXBodega As New TJoin(TTipoJoin.Left, "Articulo_x_Compra", "C")
            xJoinExistXBodega.Where(New TField("B", "Emp_Id"), Valor2:=New TField("C", "Emp_Id"))
            xJoinExistXBodega.Where(New TField("B", "Suc_Id"), Valor2:=New TField("C", "Suc_Id"))
            ' Purchase rows are joined only for warehouses with an id above 0 and, on the next
            ' line, only for articles that appear in the boleta.
            xJoinExistXBodega.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Mayor, Valor2:=New TValue(0))
            xJoinExistXBodega.Where(New TField("A", "Articulo_Id"), Valor2:=New TField("C", "Articulo_Id"))

            Dim xConsulta As New TQuery(_Transaccion.Conexion)
            xConsulta.Selected(New TCast(New TField("B", "Suc_Id"), TypeField.Int, "ID"))
            xConsulta.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            xConsulta.Selected(New TField("C", "Articulo_id", "Articulo"))
            xConsulta.Selected(New TValue(0, "Cantidad"))
            ' Cantidad and Sugerido start at 0 in every row.
            xConsulta.Selected(New TValue(0, "Sugerido"))
            ' IsNull turns a missing sum into 0, so a branch with no purchase rows for an article
            ' reports Existencia 0 instead of null.
            xConsulta.Selected(New TIsNull(New TSum(New TField("C", "AxC_Existencia_Total")), New TValue(0), "Existencia"))
            xConsulta.Selected(New TMax(New TField("C", "AxC_Transito"), "Transito"))
            ' The raw expression numbers rows within each article, so an article held by three
            ' branches gets Indice 1, 2 and 3.
            xConsulta.Selected(New TField("", "Row_Number() Over(Partition By C.Articulo_Id Order By C.Articulo_Id Asc)", "Indice"))

            'fuentes de datos
            xConsulta.From(New TFrom(xTabla, "A"))
            xConsulta.From(xJoinSucursales)
            xConsulta.From(xJoinSucursales1)
            xConsulta.From(xJoinExistXBodega)

            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), Valor2:=New TValue(pParam.Empresa))
            ' These filters select the lines of one boleta in the requesting branch and warehouse.
            xConsulta.Where(New TField("A", "Suc_Id"), Valor2:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("A", "Bodega_Id"), Valor2:=New TValue(pParam.Bodega))
            xConsulta.Where(New TField("A", "Boleta_Id"), Valor2:=New TValue(pParam.DocId))

            ' Grouping by branch and article gives one row per branch and article pair, and the
            ' aggregates above fold the purchase rows of each pair.
            xConsulta.GroupBy("B", "Suc_Id")
            xConsulta.GroupBy("B", "Suc_Nombre")
            xConsulta.GroupBy("C", "Articulo_Id")

            ' Rows are sorted by article and then by branch name.
            xConsulta.OrdenBy(New TField("C", "Articulo_Id"), TipoOrden.Ascendente)
            xConsulta.OrdenBy(New TField("B", "Suc_Nombre"), TipoOrden.Ascendente)


            If xConsulta.Open Then
                xConsulta.Data.TableName = "Sucursales"
                Return Formatea_Datatable_Boleta(xConsulta.Data)
            Else
                ' The error is thrown rather than returned, and the Catch below logs it with the
                ' method name as a prefix and returns Nothing, as the other functions do.
                Throw New Exception("Cargar_Sucursales: " & xConsulta.MSG_Error)
            End If

        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

#End Region


End Class
