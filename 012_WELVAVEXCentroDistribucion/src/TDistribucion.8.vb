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
        ' Builds the "Clientes" list from the distribution detail. It returns Nothing on any
        ' failure, with the reason left in _MsgError.
        Try
            Dim xConsulta As New TQuery(_Transaccion.Conexion)

            'se agrega la estructura de datos que debemos retornar
            xConsulta.Selected(New TField("A", "Destino", "ID"))
            xConsulta.Selected(New TField("B", "Cliente_Nombre", "Nombre"))
            xConsulta.Selected(New TField("A", "Articulo_Id", "Articulo"))
            xConsulta.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            xConsulta.Selected(New TField("A", "Detalle_Existencia", "Existencia"))

            'fuentes de datos
            xConsulta.From(New TFrom("Inv_Dist_Detalle_Ped", "A"))
            xConsulta.From(New TFrom("Cliente", "B"))


            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), pValue:=New TValue(pParam.Empresa))
            xConsulta.Where(New TField("A", "Suc_Id"), pValue:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("A", "Dist_ID"), pValue:=New TValue(pParam.DistribucionID))
            ' Only detail rows with Tipo 1 are read, so other rows of the same distribution never
            ' reach the client list.
            xConsulta.Where(New TField("A", "Tipo"), pValue:=New TValue(1))

            'condiciones
            xConsulta.Where(New TField("B", "Emp_Id"), pValue:=New TField("A", "Emp_Id"))
            ' The client is linked through Destino in the WHERE clause, so a detail row with no
            ' matching client in the same company is dropped rather than returned without a name.
            xConsulta.Where(New TField("B", "Cliente_ID"), pValue:=New TField("A", "Destino"))


            If xConsulta.Open Then
                xConsulta.Data.TableName = "Clientes"

                Return Formatea_Datatable_Boleta(xConsulta.Data)

            Else
                Save_Msg(Me, xConsulta.MSG_Error, "Cargar_Clientes_Distribucion")
                _MsgError = xConsulta.MSG_Error

                Return Nothing
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

    ' Cargar Sucursales x Parametros
    Private Function Cargar_SucursalesXParametros(pParam As ParamFilter, pBoleta_Local As Boolean) As DataTable
        ' Builds the "Sucursales" list with stock and the highest daily sales average per branch
        ' and article. It returns Nothing on failure.
        Try
            Dim xConsulta As New TQuery(_Transaccion.Conexion)

            Dim xTabla As String = ""

            ' A local slip whose supplier distributes is read from the live detail. Any other
            ' local slip, and every foreign slip, is read from history.
            If pBoleta_Local Then
                If pParam.Prov_Distribuye Then
                    xTabla = "Boleta_Local_Detalle"
                Else
                    xTabla = "Boleta_Local_Detalle_Hist"
                End If
            Else
                xTabla = "Boleta_Exterior_Detalle_Hist"
            End If

            Dim xJoinExistXBodega As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:="Articulo_x_Bodega", pAlias:="B")
            xJoinExistXBodega.Where(New TField("B", "Emp_Id"), pValue:=New TField("A", "Emp_Id"))
            xJoinExistXBodega.Where(New TField("B", "Suc_Id"), pValue:=New TField("A", "Suc_Id"))
            ' Blank article ids are excluded from the per-warehouse rows.
            xJoinExistXBodega.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Diferente, pValue:=New TValue(""))

            Dim xJoinArticuloXCompra As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:="Articulo_x_Compra", pAlias:="C")
            xJoinArticuloXCompra.Where(New TField("C", "Emp_Id"), pValue:=New TField("A", "Emp_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Suc_Id"), pValue:=New TField("A", "Suc_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Articulo_Id"), pValue:=New TField("B", "Articulo_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Bodega_Id"), pValue:=New TField("B", "Bodega_Id"))
            xJoinArticuloXCompra.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Diferente, pValue:=New TValue(""))

            Dim xJoinDetalleBoleta As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:=xTabla, pAlias:="D")
            xJoinDetalleBoleta.Where(New TField("D", "Emp_Id"), pValue:=New TField("B", "Emp_Id"))
            xJoinDetalleBoleta.Where(New TField("D", "Articulo_Id"), pValue:=New TField("B", "Articulo_Id"))

            'Este join permite saber cual es la bodega temporal
            Dim xJoinParametros As New TJoin(pJoin:=TTipoJoin.InnerJoin, pDataSource:="Parametro_Sucursal", pAlias:="P")
            ' The inner join keeps only branches that have a Bodega_RecepcionMercaderia parameter.
            ' Its value is cast to an integer so it can be compared with B.Bodega_Id.
            xJoinParametros.Where(New TField("S", "Emp_Id"), pValue:=New TField("P", "Emp_Id"))
            xJoinParametros.Where(New TField("S", "Suc_Id"), pValue:=New TField("P", "Suc_Id"))
            xJoinParametros.Where(New TField("P", "Parametro_Nombre"), pValue:=New TValue("Bodega_RecepcionMercaderia"))

            Dim xConsultaJoinSucursalParametro As New TQuery(_Transaccion.Conexion)
            xConsultaJoinSucursalParametro.Selected(New TField("S", "Emp_Id", "Emp_Id"))
            xConsultaJoinSucursalParametro.Selected(New TField("S", "Suc_Id", "Suc_Id"))
            xConsultaJoinSucursalParametro.Selected(New TCast(pExpresion:=New TField("P", "Parametro_Valor"), pTypeField:=TypeField.EntInt, pAlias:="Bodega_Id"))
            xConsultaJoinSucursalParametro.From(New TFrom(pDataSource:="Sucursal", pAlias:="S"))
            xConsultaJoinSucursalParametro.From(pFrom:=xJoinParametros)

            Dim xJoinBodegaTemporal As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:=xConsultaJoinSucursalParametro, pAlias:="JSP")
            xJoinBodegaTemporal.Where(New TField("B", "Emp_Id"), pValue:=New TField("JSP", "Emp_Id"))
            xJoinBodegaTemporal.Where(New TField("B", "Suc_Id"), pValue:=New TField("JSP", "Suc_Id"))
            xJoinBodegaTemporal.Where(New TField("B", "Bodega_Id"), pValue:=New TField("JSP", "Bodega_Id"))


            xConsulta.Selected(New TCast(pExpresion:=New TField("A", "Suc_Id"), pTypeField:=TypeField.EntBig, pAlias:="ID"))
            xConsulta.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            xConsulta.Selected(New TField("B", "Articulo_id", "Articulo"))
            xConsulta.Selected(New TValue(0, "Cantidad"))
            xConsulta.Selected(New TSum(pField:=New TField("C", "AxC_Existencia_Total"), pAlias:="Existencia"))
            xConsulta.Selected(New TMax(pField:=New TField("C", "AxC_Promedio_Diario"), pAlias:="PVD"))

            'fuentes de datos
            xConsulta.From(New TFrom("Sucursal", "A"))
            xConsulta.From(xJoinExistXBodega)
            xConsulta.From(xJoinArticuloXCompra)
            xConsulta.From(xJoinDetalleBoleta)
            xConsulta.From(xJoinBodegaTemporal)


            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), pValue:=New TValue(pParam.Empresa))
            ' These filters on D sit in the WHERE clause, so a branch only appears for articles
            ' that are on this slip in this warehouse, despite the left join.
            xConsulta.Where(New TField("D", "Suc_id"), pValue:=New TValue(pParam.Sucursal))
            ' The centre itself is left out, so only the other branches are listed.
            xConsulta.Where(New TField("A", "Suc_id"), OperadoresFiltros.Diferente, pValue:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("D", "Boleta_id"), pValue:=New TValue(pParam.DocId))
            xConsulta.Where(New TField("D", "Bodega_id"), pValue:=New TValue(pParam.Bodega))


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
        ' Builds the "Sucursales" list for the branches served by this centre, with stock and
        ' goods in transit for each article on the slip.
        Try
            Dim xTabla As String = String.Empty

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
            Dim xJoinSucursales As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:="Sucursal_x_Cedi", pAlias:="D")
            xJoinSucursales.Where(New TField("A", "Emp_Id"), pValue:=New TField("D", "Emp_Id"))
            ' Only branches registered under this centre (Cedi_Id equal to the current branch) are
            ' joined.
            xJoinSucursales.Where(New TField("D", "Cedi_Id"), pValue:=New TValue(pParam.Sucursal))

            Dim xJoinSucursales1 As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:="Sucursal", pAlias:="B")
            xJoinSucursales1.Where(New TField("D", "Emp_Id"), pValue:=New TField("B", "Emp_Id"))
            xJoinSucursales1.Where(New TField("D", "Suc_Id"), pValue:=New TField("B", "Suc_Id"))

            Dim xJoinExistXBodega As New TJoin(pJoin:=TTipoJoin.LeftJoin, pDataSource:="Articulo_x_Compra", pAlias:="C")
            xJoinExistXBodega.Where(New TField("B", "Emp_Id"), pValue:=New TField("C", "Emp_Id"))
            xJoinExistXBodega.Where(New TField("B", "Suc_Id"), pValue:=New TField("C", "Suc_Id"))
            ' Warehouse 0 is left out of the stock and transit figures.
            xJoinExistXBodega.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Mayor, pValue:=New TValue(0))
            xJoinExistXBodega.Where(New TField("A", "Articulo_Id"), pValue:=New TField("C", "Articulo_Id"))

            Dim xConsulta As New TQuery(_Transaccion.Conexion)
            xConsulta.Selected(New TCast(pExpresion:=New TField("B", "Suc_Id"), pTypeField:=TypeField.EntBig, pAlias:="ID"))
            xConsulta.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            xConsulta.Selected(New TField("C", "Articulo_id", "Articulo"))
            ' Cantidad and Sugerido start at 0 so the list has the columns the allocation fills in
            ' later.
            xConsulta.Selected(New TValue(0, "Cantidad"))
            xConsulta.Selected(New TValue(0, "Sugerido"))
            ' A branch with no stock rows for the article shows 0 instead of NULL.
            xConsulta.Selected(New TIsNull(pExpresion:=New TSum(pField:=New TField("C", "AxC_Existencia_Total")), pExpresion2:=New TValue(0), pAlias:="Existencia"))
            xConsulta.Selected(New TMax(pField:=New TField("C", "AxC_Transito"), pAlias:="Transito"))
            ' Indice restarts at 1 for each article. For example, two articles served to three
            ' branches each give 1, 2, 3, 1, 2, 3. Because the clause orders by the partition key
            ' itself, it does not fix which branch gets which number.
            xConsulta.Selected(New TField("", "Row_Number() Over(Partition By C.Articulo_Id Order By C.Articulo_Id Asc)", "Indice"))

            'fuentes de datos
            xConsulta.From(New TFrom(xTabla, "A"))
            xConsulta.From(xJoinSucursales)
            xConsulta.From(xJoinSucursales1)
            xConsulta.From(xJoinExistXBodega)

            'relaciones entre fuentes de datos
            xConsulta.Where(New TField("A", "Emp_Id"), pValue:=New TValue(pParam.Empresa))
            xConsulta.Where(New TField("A", "Suc_Id"), pValue:=New TValue(pParam.Sucursal))
            xConsulta.Where(New TField("A", "Bodega_Id"), pValue:=New TValue(pParam.Bodega))
            xConsulta.Where(New TField("A", "Boleta_Id"), pValue:=New TValue(pParam.DocId))

            ' One row per branch and article. The slip lines for the same article are folded into
            ' a single sum.
            xConsulta.GroupBy("B", "Suc_Id")
            xConsulta.GroupBy("B", "Suc_Nombre")
            xConsulta.GroupBy("C", "Articulo_Id")

            ' The order is by article first, then branch name, so each article's branches come out
            ' together.
            xConsulta.OrdenBy(New TField("C", "Articulo_Id"), TipoOrden.Ascendente)
            xConsulta.OrdenBy(New TField("B", "Suc_Nombre"), TipoOrden.Ascendente)


            If xConsulta.Open Then
                xConsulta.Data.TableName = "Sucursales"
                Return Formatea_Datatable_Boleta(xConsulta.Data)
            Else
                ' This is caught just below, so a failed query still ends with Nothing and
                ' _MsgError set, prefixed with the method name.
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
