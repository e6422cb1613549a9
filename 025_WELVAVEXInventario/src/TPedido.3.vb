' Looks up one article for an order from the inventory tables and answers either by loading the
' result into the inherited data set or by filling a detail record. Both methods build their
' queries through the WELVAVEX.AccesoDatos builder on the shared _Transaccion connection. Both
' resolve the requested article through Determina_Equivalente before filtering on it.
' ConsultarArticuloEnCedi reports success as a Boolean and leaves its rows in _Data.
' Pedido_Articulo_Scaneo returns a TRegOrdenDetalle, or Nothing when nothing matched. Both methods
' write failures to _MsgError and to Save_Msg instead of throwing.
Partial Public Class TPedido
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Variables"
#End Region

    ''' <summary>
    ''' Reads one article's name, parent code, decimals flag, available stock and current cost for
    ''' the branch and warehouse in Param, and returns True only when a row was found.
    ''' </summary>
    Public Function ConsultarArticuloEnCedi(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' Available stock is computed in the query as existence minus committed for the
            ' warehouse row, returned as "Existencia"; for example 50 on hand with 12 committed
            ' gives 38.
            Dim ExistenciaCEDI As New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("B", "AxB_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.resta, New WELVAVEX.AccesoDatos.TField("B", "AxB_Comprometido"), "Existencia")
            Dim _Qdetalle As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id", "Id"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre", "Nombre"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Padre", "Padre"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Decimales"))
            _Qdetalle.Selected(ExistenciaCEDI)
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxS_Costo_Actual", "Costo"))
            ' The three tables are tied together only by the Where conditions below, so a row
            ' comes back only when the article has both a warehouse row and a branch row.
            _Qdetalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "A", True))
            _Qdetalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_x_Bodega", "B", True))
            _Qdetalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_X_Sucursal", "C", True))

            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' The article filter uses the id returned by Determina_Equivalente for the company and
            ' requested article, not Param.Articulo directly.
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            ' The warehouse row is pinned to the requested branch and warehouse, and the cost row
            ' at the following lines follows that branch through B.Suc_Id.
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("B", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Bodega))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("C", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"))
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("C", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            ' Open returning False means the query failed, which is handled separately from a
            ' successful query that returned no rows.
            If _Qdetalle.Open Then
                If _Qdetalle.RowCount > 0 Then
                    ' On success the query's table is added to the inherited _Data after Clear,
                    ' and callers read the values from there rather than from the return value.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Qdetalle.Data)
                    ConsultarArticuloEnCedi = True
                Else
                    ' With no rows, the state is marked as end of data, the message is set and the
                    ' columns are reset, so callers should not read _Data after a False result.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ConsultarArticuloEnCedi = False
                End If
            Else
                ' The builder's own error text is logged under this method's name and copied into
                ' _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Qdetalle.MSG_Error, "ConsultarArticuloEnCedi")
                _MsgError = _Qdetalle.MSG_Error
                ConsultarArticuloEnCedi = False
            End If
        Catch ex As Exception
            ' Unexpected exceptions are logged with the exception's source rather than the method
            ' name, and the caller only sees False plus _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#Region "Detale de un pedido"

    ''' <summary>
    ''' Builds the order-detail record for one article at the requesting branch and warehouse, with
    ''' stock and cost from the branch in Param.CEDI, supplier packaging and purchase-rotation
    ''' settings.
    ''' </summary>
    Public Function Pedido_Articulo_Scaneo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As AccesoTablas.TRegOrdenDetalle
        ' Stays Nothing unless a row is read, so callers must test for Nothing both on an empty
        ' result and on a failed query.
        Dim row As AccesoTablas.TRegOrdenDetalle = Nothing
        Try
            ' Stays 0 when the Sucursal lookup fails or finds no row, which then decides the cost
            ' branch below.
            Dim Cadena_Id As Integer = 0
            Dim _Qcomando_Cadena_id As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _Qcomando_Cadena_id.Selected(New WELVAVEX.AccesoDatos.TField("Cadena_Id"))
            _Qcomando_Cadena_id.From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", True))
            _Qcomando_Cadena_id.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' Reads the Cadena_Id of the branch given by Param.CEDI; only the first row is used.
            _Qcomando_Cadena_id.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.CEDI))
            If _Qcomando_Cadena_id.Open Then
                If _Qcomando_Cadena_id.RowCount <> 0 Then
                    Cadena_Id = CInt(_Qcomando_Cadena_id.Data.Rows(0)("Cadena_Id"))
                End If
            End If
            'JOIN 
            Dim ExistenciaCEDI As New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("F", "AxB_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.resta, New WELVAVEX.AccesoDatos.TField("F", "AxB_Comprometido"), "ExistenciaCEDI")
            ' Left join to the warehouse row at the CEDI branch and warehouse, so the article is
            ' still returned when that row is missing.
            Dim Jon_Bodega_CEDi As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_x_Bodega", "F", True)
            Jon_Bodega_CEDi.Where(New WELVAVEX.AccesoDatos.TField("F", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Jon_Bodega_CEDi.Where(New WELVAVEX.AccesoDatos.TField("F", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.CEDI))
            Jon_Bodega_CEDi.Where(New WELVAVEX.AccesoDatos.TField("F", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.BodegaCEDI))
            Jon_Bodega_CEDi.Where(New WELVAVEX.AccesoDatos.TField("F", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

            ' Purchase settings are taken for the requesting branch and warehouse, not for the
            ' CEDI branch.
            Dim Join_AxC As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_x_Compra", "AxC", True)
            Join_AxC.Where(New WELVAVEX.AccesoDatos.TField("AxC", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Join_AxC.Where(New WELVAVEX.AccesoDatos.TField("AxC", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            Join_AxC.Where(New WELVAVEX.AccesoDatos.TField("AxC", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Bodega))
            Join_AxC.Where(New WELVAVEX.AccesoDatos.TField("AxC", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

            ' This warehouse join matches on AxC's keys rather than on the article table, so its
            ' stock columns are only filled when a purchase row exists.
            Dim Join_Bodega As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_x_Bodega", "AxB", True)
            Join_Bodega.Where(New WELVAVEX.AccesoDatos.TField("AxB", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("AxC", "Emp_Id"))
            Join_Bodega.Where(New WELVAVEX.AccesoDatos.TField("AxB", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("AxC", "Suc_Id"))
            Join_Bodega.Where(New WELVAVEX.AccesoDatos.TField("AxB", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("AxC", "Bodega_Id"))
            Join_Bodega.Where(New WELVAVEX.AccesoDatos.TField("AxB", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("AxC", "Articulo_Id"))

            ' Supplier data is limited to the given supplier and agency and to rows with
            ' AxPA_Disponible equal to 1.
            Dim Joint_proveedor As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_x_Proveedor_Agencia", "C", True)
            Joint_proveedor.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Joint_proveedor.Where(New WELVAVEX.AccesoDatos.TField("C", "Prov_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Proveedor))
            Joint_proveedor.Where(New WELVAVEX.AccesoDatos.TField("C", "Agencia_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Agencia))
            Joint_proveedor.Where(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Disponible"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(1))
            Joint_proveedor.Where(New WELVAVEX.AccesoDatos.TField("C", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

            ' Cost at the CEDI branch; this join is attached only in the same-cadena case below.
            Dim Join_costo As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_x_Sucursal", "AxS", True)
            Join_costo.Where(New WELVAVEX.AccesoDatos.TField("AxS", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Join_costo.Where(New WELVAVEX.AccesoDatos.TField("AxS", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.CEDI))
            Join_costo.Where(New WELVAVEX.AccesoDatos.TField("AxS", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))

            ' Available stock at the requesting warehouse, with the same existence minus committed
            ' arithmetic as ExistenciaCEDI.
            Dim Existencia As New WELVAVEX.AccesoDatos.TExpOperation(New WELVAVEX.AccesoDatos.TField("AxB", "AxB_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.resta, New WELVAVEX.AccesoDatos.TField("AxB", "AxB_Comprometido"), "Existencia")
            '-------------------------------------------------------------------------------------------------
            Dim _Qdetalle As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            '------># Campos
            _Qdetalle.Clear()
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Padre"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Codigo_Hijo"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Decimales"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Tipo_Articulo_Id"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Distribucion_CEDI"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Transito"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Rotacion_Dias"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Promedio_Diario"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Rotacion_Minimo"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Rotacion_Maximo"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Cantidad_Minima"))
            _Qdetalle.Selected(Existencia)
            'La cadena determina de donde se toma el costo
            If Param.Cadena = Cadena_Id Then
                ' When Param.Cadena equals the CEDI branch's Cadena_Id, the cost comes from the
                ' CEDI branch row. With a Cadena_Id of 3, a Param.Cadena of 3 uses this branch and
                ' a Param.Cadena of 5 uses the supplier cost instead.
                _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxS", "AxS_Costo_Actual"))
            Else
                ' The supplier cost is aliased to AxS_Costo_Actual, so the read into Costo_Bruto
                ' uses one column name in both cases.
                _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Costo", "AxS_Costo_Actual"))
            End If
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("AxC", "AxC_Activo"))
            _Qdetalle.Selected(New WELVAVEX.AccesoDatos.TField("C", "AxPA_Factor_Empaque"))
            _Qdetalle.Selected(ExistenciaCEDI)


            'Validacion cadena  
            '------>Tablas 

            _Qdetalle.From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "A", True))

            '------>JOINS 
            _Qdetalle.From(Join_AxC)
            ' Join_Bodega's conditions refer to the AxC alias, so it is added after Join_AxC.
            _Qdetalle.From(Join_Bodega)
            _Qdetalle.From(Joint_proveedor)
            _Qdetalle.From(Jon_Bodega_CEDi)
            ' Uses the same test as the cost column above; the AxS column is selected only when
            ' this join is also present, so the two branches must change together.
            If Param.Cadena = Cadena_Id Then
                _Qdetalle.From(Join_costo)
            End If
            '------>where
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' The same equivalent-article resolution as ConsultarArticuloEnCedi, so both methods
            ' look up the same article for a given input.
            _Qdetalle.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.igual, New WELVAVEX.AccesoDatos.TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))

            ' On a failed open the error is recorded and row stays Nothing; on zero rows row also
            ' stays Nothing but _MsgError is left unchanged.
            If _Qdetalle.Open Then
                If _Qdetalle.RowCount > 0 Then
                    row = New AccesoTablas.TRegOrdenDetalle
                    ' Every field is read from the first row only, and each conversion raises an
                    ' exception on a database null, which sends control to the Catch.
                    row.Art_id = CStr(_Qdetalle.Data.Rows(0)("Articulo_Id"))
                    row.Nombre = CStr(_Qdetalle.Data.Rows(0)("Articulo_Nombre"))
                    row.Articulo_Decimales = CBool(_Qdetalle.Data.Rows(0)("Articulo_Decimales"))
                    row.Articulo_Distribuido_CEDI = CBool(_Qdetalle.Data.Rows(0)("Articulo_Distribucion_CEDI"))
                    row.Art_id_Padre = CStr(_Qdetalle.Data.Rows(0)("Articulo_Codigo_Padre"))
                    row.Costo_Bruto = CDbl(_Qdetalle.Data.Rows(0)("AxS_Costo_Actual"))
                    row.Existencia = CDbl(_Qdetalle.Data.Rows(0)("Existencia"))
                    row.Transito = CDbl(_Qdetalle.Data.Rows(0)("AxC_Transito"))
                    row.PVD = CDbl(_Qdetalle.Data.Rows(0)("AxC_Promedio_Diario"))
                    ' The rotation-days column is read as a flag, not a count.
                    row.Rotacion_EnDias = CBool(_Qdetalle.Data.Rows(0)("AxC_Rotacion_Dias"))
                    row.Minimo = CDbl(_Qdetalle.Data.Rows(0)("AxC_Rotacion_Minimo"))
                    row.Maximo = CDbl(_Qdetalle.Data.Rows(0)("AxC_Rotacion_Maximo"))
                    row.Cantidad_Minima = CDbl(_Qdetalle.Data.Rows(0)("AxC_Cantidad_Minima"))
                    row.ExistenciaCEDI = 0
                    ' CEDI stock is the query's ExistenciaCEDI plus the value returned by
                    ' Devuelve_Existencias_Padre_Hijo for this row; for example 40 plus 10 gives
                    ' 50.
                    row.ExistenciaCEDI = CDbl(_Qdetalle.Data.Rows(0)("ExistenciaCEDI") + Devuelve_Existencias_Padre_Hijo(Param, _Qdetalle.Data.Rows(0)))
                    row.Activo = CBool(_Qdetalle.Data.Rows(0)("AxC_Activo"))
                    ' Packaging factor comes from the supplier join, so it depends on the
                    ' supplier, agency and availability filters.
                    row.CantidadXEmpaque = CDbl(_Qdetalle.Data.Rows(0)("AxPA_Factor_Empaque"))
                    row.TipoArticuloId = CInt(_Qdetalle.Data.Rows(0)("Tipo_Articulo_Id"))
                End If
            Else
                ' The builder's error is logged under this method's name and copied into
                ' _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Qdetalle.MSG_Error, "Pedido_Articulo_Scaneo")
                _MsgError = _Qdetalle.MSG_Error
            End If
            ' Returns the filled record, or Nothing when no row came back or the query failed.
            Return row
        Catch ex As Exception
            ' Exceptions are logged with their source and message, and the current value of row is
            ' returned instead of the exception propagating.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return row
        End Try

    End Function

#End Region

End Class
