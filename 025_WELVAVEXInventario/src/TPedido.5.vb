' Reads and changes order data for a company, branch and distribution centre taken from the shared
' _Cols fields, using the _Transaccion connection for every query and stored procedure. Anular
' checks the order state and the centre's third-party interface before it calls the cancel
' procedure. ListPreFactura loads an order header by pre-invoice number and then its detail, while
' ReimpresionPicking builds a picking table for one dispatch. On failure, each method logs through
' MENSAJES.Metodos.Save_Msg, stores the text in _MsgError and returns False or 0 instead of
' throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TPedido
    Inherits TManagerTable

    Public Function Anular() As Boolean

        ' Every failure, including the validation messages thrown below, ends in the Catch block,
        ' so callers only ever see False and read the reason from _MsgError.
        Try

            ' An empty message means the state allows cancelling; any other text is thrown as the
            ' error.
            Dim Msg_Error As String = ValidaEstadoPedido_Anular()
            If Not (Msg_Error = "") Then Throw New Exception(Msg_Error)

            ' Branch parameters are loaded for the order's company and distribution centre, not
            ' for the branch, so the interface rule depends on the centre.
            Dim ParamSuc As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            ParamSuc.Load(_Cols.Emp_Id, _Cols.CEDI_Id)

            ' The block is only entered when the centre has a third-party interface of type
            ' Tercero. Cancelling then goes ahead only if the interface state check returns
            ' exactly "NA".
            If ParamSuc.Param.Interfaz_Tercero = True And ParamSuc.Param.Interfaz_Cedi_Tipo = ListaTipoInterfazCedi.Tercero.ToString() Then
                If ValidaPedido_Estado_Interfaz() <> "NA" Then Throw New Exception("El pedido " & _Cols.Pedido_Id & " no puede ser anulado ya que el cedi posee interfaz con tercero.")
            End If

            ' Parameters are positional, so this order of company, branch, centre, centre
            ' warehouse, order and cancelling user must match the procedure's signature.
            Dim SP As New WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            SP.SpName = "Inv_Pedido_Anular"
            SP.Param(New TValue(_Cols.Emp_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Suc_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.CEDI_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Bodega_Cedi), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Pedido_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            SP.Param(New TValue(_Cols.Usuario_Anula), WELVAVEX.AccesoDatos.TTipoParamSP.Input)

            ' A failed procedure is logged under "Anular" and its message is copied to _MsgError.
            If Not SP.Execute() Then
                MENSAJES.Metodos.Save_Msg(Me, SP.MSG_Error, "Anular")
                _MsgError = SP.MSG_Error
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Anular")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the stock held for one article in the order's centre warehouse (Bodega_Cedi). The
    ''' lookup is filtered by the order's company and branch.
    ''' </summary>
    Public Function Consultar_Existencia_CEDI(pArticulo_Id As String) As Integer

        Try

            Dim Qy As New TQuery(_Transaccion.Conexion)

            Qy.Selected(New TField("AxB_Existencia"))
            Qy.From(New TFrom("Articulo_X_Bodega", True))
            Qy.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Cedi))
            Qy.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' The same 0 comes back for no matching row, for a failed query and for an exception.
            ' Only the exception path sets _MsgError, so 0 alone cannot tell a real empty stock
            ' from an error.
            If Qy.Open() Then

                If Qy.RowCount > 0 Then
                    ' Only the first row is read. Its value is converted to Integer on return, and
                    ' a value that cannot be converted raises an error that the Catch block turns
                    ' into 0.
                    Return Qy.Data.Rows(0)("AxB_Existencia")
                Else
                    Return 0
                End If

            Else
                Return 0
            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Loads the order header whose pre-invoice number equals _Cols.PreFactura within the current
    ''' company and branch, then loads its detail. The method returns True only when at least one
    ''' header row is found.
    ''' </summary>
    Public Function ListPreFactura() As Boolean

        Try

            Dim Qy As New TQuery(_Transaccion.Conexion)

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Suc_Id"))
            Qy.Selected(New TField("A", "Pedido_Id"))
            Qy.Selected(New TField("A", "CEDI_Id"))
            Qy.Selected(New TField("A", "Bodega_Cedi"))
            Qy.Selected(New TField("A", "Pedido_Tipo"))
            Qy.Selected(New TField("A", "Pedido_PreFactura"))
            Qy.Selected(New TField("A", "Pedido_Costo_Bruto"))
            Qy.Selected(New TField("A", "Pedido_Descuento"))
            Qy.Selected(New TField("A", "Pedido_Impuesto"))
            Qy.Selected(New TField("A", "Pedido_Costo_Neto"))
            Qy.Selected(New TField("A", "Pedido_Estado"))
            Qy.Selected(New TField("A", "Pedido_Usuario_Crea"))
            Qy.Selected(New TField("A", "Pedido_Fecha_Crea"))
            Qy.Selected(New TField("A", "Pedido_Fecha_Aplica"))
            Qy.Selected(New TField("A", "Pedido_Usuario_Aplica"))
            Qy.Selected(New TField("A", "Pedido_Fecha_Anula"))
            Qy.Selected(New TField("A", "Pedido_Usuario_Anula"))
            Qy.Selected(New TField("A", "Pedido_Fecha_Prepara"))
            Qy.Selected(New TField("A", "Pedido_Usuario_Prepara"))
            Qy.Selected(New TField("A", "Pedido_Lineas"))
            Qy.Selected(New TField("A", "Pedido_Cantidad"))
            Qy.Selected(New TField("A", "Pedido_Costo_Neto_Dolar"))
            Qy.Selected(New TField("A", "Pedido_Tipo_Transito"))
            Qy.Selected(New TField("A", "Pedido_Observacion"))
            Qy.Selected(New TField("A", "Pedido_Sugerido"))
            Qy.Selected(New TField("A", "Tipo_PVD"))
            Qy.Selected(New TField("A", "Pedido_Saldo_CEDI"))
            Qy.Selected(New TField("A", "Pedido_Estado_Interfaz"))
            Qy.Selected(New TField("A", "Tipo_Articulo_Id"))

            Qy.From(New TFrom("Pedido_Encabezado", "A", True))

            ' The match uses the pre-invoice number, not Pedido_Id, so the order key is learnt
            ' from the loaded row rather than supplied by the caller.
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("A", "Pedido_PreFactura"), OperadoresFiltros.Igual, New TValue(_Cols.PreFactura))

            If Qy.Open() Then

                If Qy.RowCount > 0 Then
                    ' Clear runs before the new table is added. The table is named Encabezado
                    ' before Record_Load and LlenarDetallePedido run, so both work on this result.
                    _Eof = False
                    Clear()
                    Qy.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Qy.Data)
                    Record_Load()
                    LlenarDetallePedido()
                    Return True
                Else
                    ' An empty result sets _Eof, puts "No hay datos" in _MsgError and resets
                    ' _Cols, so the fields used as filters are not kept.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                ' A failed open is logged under the label "ListKey" rather than this method's
                ' name.
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the picking list for one dispatch (Pedido_Id plus SubPedido_Id) and adds it to _Data
    ''' as a table named Picking. The other tables already in _Data are left in place.
    ''' </summary>
    Public Function ReimpresionPicking() As Boolean

        Try

            Dim Qy As New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Suc_Id"))
            Qy.Selected(New TField("A", "Suc_Nombre"))
            Qy.Selected(New TField("B", "Desp_Fecha_Prepara", "Fecha"))
            Qy.Selected(New TField("B", "Pedido_Id"))
            Qy.Selected(New TField("B", "SubPedido_Id"))
            Qy.Selected(New TField("C", "Articulo_id"))
            Qy.Selected(New TField("D", "Articulo_Nombre"))
            Qy.Selected(New TField("E", "AxB_Posicion_A1", "Posicion1"))
            Qy.Selected(New TField("E", "AxB_Posicion_A2", "Posicion2"))
            Qy.Selected(New TField("E", "AxB_Posicion_A3", "Posicion3"))
            Qy.Selected(New TField("C", "Detalle_cantidad_Pedida", "Cantidad"))

            ' The five sources are joined only through the Where conditions that follow, so
            ' removing one of them produces a cross product.
            Qy.From(New TFrom("Sucursal", "A", True))
            Qy.From(New TFrom("INV_Despacho_Encabezado", "B", True))
            Qy.From(New TFrom("Inv_Despacho_Detalle", "C", True))
            Qy.From(New TFrom("Articulo_Info", "D", True))
            Qy.From(New TFrom("Articulo_x_Bodega", "E", True))


            ' Sucursal is limited to the current company and branch. The dispatch header must then
            ' belong to that branch and match both the order and sub-order numbers.
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qy.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Qy.Where(New TField("B", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Qy.Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            ' Detail lines must match the header on company, branch, centre, order and sub-order.
            Qy.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qy.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Qy.Where(New TField("C", "Cedi_Id"), OperadoresFiltros.Igual, New TField("B", "Cedi_Id"))
            Qy.Where(New TField("C", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
            Qy.Where(New TField("C", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("B", "SubPedido_Id"))

            Qy.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Qy.Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' Shelf positions come from the centre's warehouse: Articulo_x_Bodega.Suc_Id is
            ' matched to the header's Cedi_Id, and its Bodega_Id to Bodega_CEDI. A detail line is
            ' dropped if its article has no such stock row.
            Qy.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qy.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Cedi_Id"))
            Qy.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_CEDI"))
            Qy.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            ' Every sort key is descending: order, then the three position levels, then article
            ' name.
            Qy.OrdenBy("B", "Pedido_Id", TipoOrden.Descendente)
            Qy.OrdenBy("E", "AxB_Posicion_A1", TipoOrden.Descendente)
            Qy.OrdenBy("E", "AxB_Posicion_A2", TipoOrden.Descendente)
            Qy.OrdenBy("E", "AxB_Posicion_A3", TipoOrden.Descendente)
            Qy.OrdenBy("D", "Articulo_Nombre", TipoOrden.Descendente)

            If Qy.Open() Then
                If Qy.RowCount > 0 Then
                    Qy.Data.TableName = "Picking"
                    _Data.Tables.Add(Qy.Data)
                    Return True
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ReimpresionPicking")
                _MsgError = Qy.MSG_Error
                Return False
            End If

            Qy = Nothing

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
End Class
