' Manages distribution records over the connection of `_Transaccion`. It checks detail quantities
' against warehouse stock, loads header fields into `_Cols`, issues the next `Dist_Id` for a
' company and branch, marks the source boleta as distributed, and loads the article grid with
' price and tax. Keys are read from `_Cols` or a `ParamFilter`. Failures are logged through
' `Save_Msg` and copied into `_MsgError`, and the method returns False or Nothing instead of
' throwing. `Record_Load` needs `_Data` to hold header, article detail and distribution detail
' tables in that order, while `Cargar_Encabezado` reads only the header table.
Imports System.Threading.Thread
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Comunicacion
Imports Newtonsoft.Json

Partial Public Class TDistribucion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Finds the detail articles of the current distribution whose quantity to distribute exceeds
    ''' the free stock (existence minus committed) of the `_Cols` bodega. For example, existence 10
    ''' and committed 4 give 6, so a quantity of 7 is returned with its message. True means only
    ''' that the query ran; zero rows means every article fits, so callers must inspect the rows
    ''' placed in `_Data`.
    ''' </summary>
    Public Function ValidarDisponibleCEDI() As Boolean
        Try
            ' Returns False at once when `Modify()` returns False, without running the check.
            If Not Modify() Then
                Return False
            End If
            Dim JoinBodega As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Articulo_x_Bodega", "B", True)
            JoinBodega.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
            JoinBodega.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
            JoinBodega.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_Id", "Articulo"))
            ' Builds each row's error text by concatenating the fixed phrases with the article id,
            ' using a space as separator.
            Query.Selected(New TConcat(New TValue("El artículo:"), New TConcat(New TField("A", "Articulo_Id"), New TValue(", sobrepasa la existencia del CEDI."), " "), "Descripcion_Error", " "))
            Query.From(New TFrom("Inv_Dist_Detalle_Art", "A", True))
            Query.From(JoinBodega)
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Dist_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Dist_id))
            Query.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            ' The free-stock expression is passed as a raw field with an empty alias. The
            ' comparison is strictly less, so a quantity equal to the free stock passes.
            Query.Where(New TField("", "AxB_Existencia - AxB_Comprometido"), OperadoresFiltros.Menor, New TField("A", "Detalle_Cantidad_Dist"))
            If Query.Open Then
                _Eof = False
                ' The filter values were already copied from `_Cols` into the query, so clearing
                ' here and reinitialising `_Cols` below does not affect the result. Afterwards,
                ' however, `_Cols` no longer holds the distribution keys.
                Clear()
                Query.Data.TableName = "Encabezado"
                ' The result becomes the table named "Encabezado" in `_Data`, which is where
                ' callers read the offending articles.
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
            Else
                ' The thrown error is caught below, so the caller sees False and the query message
                ' in `_MsgError`.
                Throw New Exception(Query.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ValidarDisponibleCEDI")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills `_Cols` from the first header row and copies tables 1 and 2 into new datasets for the
    ''' article and distribution details. `Copy` is required because a `DataTable` already belonging
    ''' to `_Data` cannot be added to another `DataSet`. It also keeps later edits to the details
    ''' separate from `_Data`.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Suc_id = .Item("Suc_id")
            _Cols.Dist_id = .Item("Dist_id")
            _Cols.Estado = .Item("Dist_Estado")
            _Cols.Comentario = .Item("Dist_Comentario")
            _Cols.Porcentaje = .Item("Dist_Porcentaje")
            _Cols.Politica = .Item("Dist_Politica")
            _Cols.Tipo = .Item("Boleta_tipo")
            _Cols.Boleta_id = .Item("Boleta_id")
            _Cols.Fecha_Crea = .Item("Dist_Fecha_Crea")
            _Cols.Fecha_Aplica = .Item("Dist_Fecha_Aplica")
            _Cols.Usuario_Crea = .Item("Dist_usuario_Crea")
            _Cols.Usuario_Aplica = .Item("Dist_Usuario_aplica")
            _Cols.DsArtDetalle = New DataSet("Detalle")
            _Cols.DsArtDetalle.Tables.Add(_Data.Tables(1).Copy)
            _Cols.DsPedDetalle = New DataSet("Distribucion")
            _Cols.DsPedDetalle.Tables.Add(_Data.Tables(2).Copy)
            _Cols.Prov_Distribuye = .Item("Prov_Distribuye")
            _Cols.Fecha_PreDistribucion = .Item("Dist_Fecha_PreDistribucion")
        End With
    End Sub

    ''' <summary>
    ''' Numbers distributions separately per company and branch as the current maximum plus one. For
    ''' example, a maximum of 41 gives 42, and a branch with no rows gets a NULL maximum and so
    ''' returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Dist_Id"), "Maximo"))
        Query.From(New TFrom("Inv_Dist_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises its error so no identity is guessed.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Sets `Boleta_Estado` to "DI" on the boleta's header history row. When `Tipo` is 1 the
    ''' exterior table is used, and any other value selects the local table. Errors become False
    ''' with the message in `_MsgError`.
    ''' </summary>
    Private Function Cambiar_Estado_Boleta() As Boolean
        Try
            Dim Query As New TUpdate(_Transaccion.Conexion)

            If _Cols.Tipo = 1 Then
                Query.Table = "Boleta_Exterior_Encabezado_Hist"
            Else
                Query.Table = "Boleta_Local_Encabezado_Hist"
            End If
            Query.SetValue("Boleta_Estado", New TValue("DI"))
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Query.Where(New TField("Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))

            If Query.Execute Then
                Return True
            Else
                ' The failure is logged under the name "Modificar_Encabezado", not this method's
                ' name.
                Call Save_Msg(Me, Query.MSG_Error, "Modificar_Encabezado")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the same header fields as `Record_Load` plus `Dist_Clase`, and needs only table 0. The
    ''' two detail datasets are left empty, so the caller must fill them.
    ''' </summary>
    Protected Sub Cargar_Encabezado()
        _Cols.Initialize()
        Dim Row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_id = Row.Item("Emp_id")
        _Cols.Suc_id = Row.Item("Suc_id")
        _Cols.Dist_id = Row.Item("Dist_id")
        _Cols.Estado = Row.Item("Dist_Estado")
        _Cols.Comentario = Row.Item("Dist_Comentario")
        _Cols.Porcentaje = Row.Item("Dist_Porcentaje")
        _Cols.Politica = Row.Item("Dist_Politica")
        _Cols.Tipo = Row.Item("Boleta_tipo")
        _Cols.Boleta_id = Row.Item("Boleta_id")
        _Cols.Fecha_Crea = Row.Item("Dist_Fecha_Crea")
        _Cols.Fecha_Aplica = Row.Item("Dist_Fecha_Aplica")
        _Cols.Usuario_Crea = Row.Item("Dist_usuario_Crea")
        _Cols.Usuario_Aplica = Row.Item("Dist_Usuario_aplica")
        _Cols.DsArtDetalle = New DataSet("Detalle")
        _Cols.DsPedDetalle = New DataSet("Distribucion")
        _Cols.Prov_Distribuye = Row.Item("Prov_Distribuye")
        _Cols.Fecha_PreDistribucion = Row.Item("Dist_Fecha_PreDistribucion")
        _Cols.Clase = Row.Item("Dist_Clase")
    End Sub

    ''' <summary>
    ''' Returns the "Articulos" table for one distribution: scanned and to-distribute quantities,
    ''' decimals, free stock, price, summed sales tax, a row index by article name and a
    ''' `Cantidad_Sugerida` column. Returns Nothing on any failure, with the message in `_MsgError`.
    ''' </summary>
    Private Function Cargar_Articulos_Distribucion(pParam As ParamFilter) As DataTable
        Try
            Dim InnerArticulo As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Articulo", "B", True)
            InnerArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            InnerArticulo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Inner joins here and on `Articulo_x_Sucursal` drop any detail article that has no
            ' stock row in the requested bodega or no branch record.
            Dim InnerArticulo_x_Bodega As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Articulo_x_Bodega", "C", True)
            InnerArticulo_x_Bodega.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            InnerArticulo_x_Bodega.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            InnerArticulo_x_Bodega.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            InnerArticulo_x_Bodega.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Dim InnerArticulo_x_Sucursal As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Articulo_x_Sucursal", "D", True)
            InnerArticulo_x_Sucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            InnerArticulo_x_Sucursal.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            InnerArticulo_x_Sucursal.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' Left joins keep articles that have no tax at all, and `IsNull` below turns their
            ' missing sum into 0.
            Dim InnerImpuesto_Articulo As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Impuesto_Articulo", "E", True)
            InnerImpuesto_Articulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            InnerImpuesto_Articulo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

            Dim InnerImpuesto_Sucursal As New TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Impuesto_Sucursal", "F", True)
            InnerImpuesto_Sucursal.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            InnerImpuesto_Sucursal.Where(New TField("E", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("F", "Impuesto_Id"))
            ' The tax branch is matched through the branch of `Articulo_x_Sucursal`, which already
            ' equals the detail branch.
            InnerImpuesto_Sucursal.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
            ' Placing the sales-only filter in the join condition rather than the WHERE clause
            ' keeps untaxed articles in the result.
            InnerImpuesto_Sucursal.Where(New TField("F", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))


            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("B", "Articulo_Nombre"))
            Query.Selected(New TField("A", "Detalle_Cantidad", "Cantidad_Scaneo"))
            Query.Selected(New TField("A", "Detalle_Cantidad_Dist", "Cantidad_Distribuir"))
            Query.Selected(New TField("B", "Articulo_Decimales", "Articulo_Decimales"))
            Query.Selected(New TExpOperation(New TField("C", "AxB_Existencia"), OperacionExp.Resta, New TField("C", "AxB_Comprometido"), "Cantidad_Disponible"))
            Query.Selected(New TField("D", "AxS_Precio1", "Precio"))
            ' Adds every sales tax percentage for the article at the branch. For example, taxes of
            ' 13 and 2 give 15.
            Query.Selected(New TIsNull(New TSum(New TField("F", "Impuesto_Porcentaje")), New TValue(0), "Impuesto"))
            ' The row number is computed after grouping, so each article gets one consecutive
            ' index in name order.
            Query.Selected(New TField("", "Row_Number() Over(Order By B.Articulo_Nombre Asc)", "Indice"))
            ' `Cantidad_Sugerida` starts at 0 in every row.
            Query.Selected(New TValue(0, "Cantidad_Sugerida"))

            Query.From(New TFrom("Inv_Dist_Detalle_Art", "A", True))
            Query.From(InnerArticulo)
            Query.From(InnerArticulo_x_Bodega)
            Query.From(InnerArticulo_x_Sucursal)
            Query.From(InnerImpuesto_Articulo)
            Query.From(InnerImpuesto_Sucursal)


            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Query.Where(New TField("A", "Dist_Id"), OperadoresFiltros.Igual, New TValue(pParam.DistribucionID))


            ' Every non-aggregated column is grouped so the tax `TSum` collapses the multiple tax
            ' rows to one row per article.
            Query.GroupBy("A", "Articulo_Id")
            Query.GroupBy("B", "Articulo_Nombre")
            Query.GroupBy("A", "Detalle_Cantidad")
            Query.GroupBy("A", "Detalle_Cantidad_Dist")
            Query.GroupBy("B", "Articulo_Decimales")
            Query.GroupBy("C", "AxB_Existencia")
            Query.GroupBy("C", "AxB_Comprometido")
            Query.GroupBy("D", "AxS_Precio1")
            Query.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Query.Open Then
                Query.Data.TableName = "Articulos"
                Return Query.Data
            Else
                ' The method name is prefixed to the query error before it is logged and stored.
                Throw New System.Exception("Cargar_Articulos_Distribucion: " & Query.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class
