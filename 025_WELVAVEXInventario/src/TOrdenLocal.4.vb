' Two listing queries and an apply step for local order headers, all reading their company, branch
' and state filters from the shared _Cols object and running on the connection of the current
' _Transaccion. Each listing builds a TQuery, and on success records in _Eof whether it returned
' rows, calls Clear, attaches the result table to _Data and calls _Cols.Initialize. Aplicar runs a
' stored procedure on the current order and may then update the linked directed purchase. On
' failure every method returns False, leaves the text in _MsgError and logs it through
' MENSAJES.Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Seguridad

Partial Public Class TOrdenLocal
    Inherits TManagerTable


    ''' <summary>
    ''' Lists the headers of one company and branch in state pEstado, each with a count of its saved
    ''' inventory count entries. A pProveedor_Id of 0 lists every provider; any other value, such as
    ''' 15, keeps only orders with Prov_id = 15. Rows come newest order number first.
    ''' </summary>
    Public Function ListaXProveedorEstado(ByVal pProveedor_Id As Integer, pEstado As String) As Boolean
        Try
            ' Subquery E counts header rows in INV_Conteo_Entrada_Encabezado in state "GU" whose
            ' Conteo_Tipo matches _Cols.Tipo, one row per company, branch and document. Tipo must
            ' be set before the call. For example, two such rows for document 120 give Conteos =
            ' 2.
            Dim SQLNum As New TQuery(Me._Transaccion.Conexion)
            SQLNum.Selected(New TField("D", "Emp_id"))
            SQLNum.Selected(New TField("D", "Suc_id"))
            SQLNum.Selected(New TField("D", "Conteo_Documento"))
            SQLNum.Selected(New TCount(New TValue(1), "Conteos"))
            SQLNum.From(New TFrom("INV_Conteo_Entrada_Encabezado", "D", True))
            SQLNum.Where(New TField("D", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            SQLNum.Where(New TField("D", "Conteo_estado"), OperadoresFiltros.Igual, New TValue("GU"))
            SQLNum.GroupBy("D", "Conteo_Documento")
            SQLNum.GroupBy("D", "Suc_id")
            SQLNum.GroupBy("D", "Emp_Id")

            ' A left join keeps orders that have no count entries. Such an order gets NULL from E,
            ' which the TIsNull on the Conteos column turns into 0. E is matched on company,
            ' branch and document number = Orden_Id.
            Dim JoinNumConteo As New TJoin(TTipoJoin.Left, SQLNum, "E")
            JoinNumConteo.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinNumConteo.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            JoinNumConteo.Where(New TField("E", "Conteo_Documento"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))



            Dim SQL As New TQuery(Me._Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "Orden_Id", "Id"))
            SQL.Selected(New TField("A", "Bodega_Id"))
            SQL.Selected(New TField("B", "Bodega_Nombre"))
            SQL.Selected(New TField("A", "Prov_Id"))
            SQL.Selected(New TField("C", "Prov_Nombre", "Proveedor"))
            SQL.Selected(New TField("A", "Agencia_Id"))
            SQL.Selected(New TField("A", "Orden_Descuento_Global"))
            SQL.Selected(New TField("A", "Orden_Observacion"))
            SQL.Selected(New TField("A", "Orden_Costo_Bruto"))
            SQL.Selected(New TField("A", "Orden_Descuento"))
            SQL.Selected(New TField("A", "Orden_ProntoPago"))
            SQL.Selected(New TField("A", "Orden_Impuesto"))
            SQL.Selected(New TField("A", "Orden_Gasto"))
            SQL.Selected(New TField("A", "Orden_Bonificacion_Monto"))
            SQL.Selected(New TField("A", "Orden_Costo_Neto"))
            SQL.Selected(New TField("A", "Orden_Estado"))
            SQL.Selected(New TField("A", "Orden_Consignacion"))
            SQL.Selected(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.ddMMYYYY, "Fecha"))
            SQL.Selected(New TField("A", "Orden_Usuario_Crea"))
            SQL.Selected(New TField("A", "Orden_Fecha_Aplica"))
            SQL.Selected(New TField("A", "Orden_Usuario_Aplica"))
            SQL.Selected(New TField("A", "Orden_Fecha_Anula"))
            SQL.Selected(New TField("A", "Orden_Usuario_Anula"))
            SQL.Selected(New TField("A", "Prov_distribuye"))
            SQL.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada"))
            SQL.Selected(New TField("A", "Orden_Descuento_Financiero"))
            SQL.Selected(New TField("A", "Orden_Dias_Descuento_Financiero"))
            SQL.Selected(New TIsNull(New TField("E", "Conteos"), New TValue(0), "Conteos"))

            SQL.From(New TFrom("Orden_Local_Encabezado", "A", True))
            SQL.From(JoinNumConteo)
            SQL.From(New TFrom("Bodega", "B", True))
            SQL.From(New TFrom("Proveedor", "C", True))

            ' Company and branch come from _Cols, not from parameters, so the caller must set them
            ' first.
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If pProveedor_Id <> 0 Then
                SQL.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TValue(pProveedor_Id))
            End If
            SQL.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(pEstado))

            ' Bodega and Proveedor are joined through WHERE equalities. An order with no matching
            ' warehouse row, or no provider row in the same company, is left out of the list. The
            ' provider is matched by company only, not by branch.
            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            SQL.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            SQL.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            SQL.OrdenBy("A", "Orden_Id", TipoOrden.Descendente)

            ' Clear runs before the new table is added. That way whatever Clear does to _Data
            ' happens before this result is attached, and _Eof keeps the emptiness of this result.
            If (SQL.Open()) Then
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' A failed Open is logged under this fixed label. Exceptions below are logged with
                ' ex.Source instead.
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ListXProveedorEstado")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists headers of the current company and branch created between two dates, each with the
    ''' creating user's name. pProveedor and pOrden_Id narrow the list only when non-zero; passing 0
    ''' for both returns every order in the range.
    ''' </summary>
    Public Function ListXFechasProveedor(pFecha_Inicial As Date, pFecha_Final As Date, pProveedor As Integer, pOrden_Id As Integer) As Boolean
        Try


            ' Unlike ListaXProveedorEstado, this query includes Orden_Compra_Dirigida_Id. It
            ' leaves Orden_Fecha_Crea unformatted and has no count-entry subquery.
            Dim SQL As New TQuery(Me._Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "Orden_Id"))
            SQL.Selected(New TField("A", "Bodega_Id"))
            SQL.Selected(New TField("B", "Bodega_Nombre"))
            SQL.Selected(New TField("A", "Prov_Id"))
            SQL.Selected(New TField("C", "Prov_Nombre"))
            SQL.Selected(New TField("A", "Agencia_Id"))
            SQL.Selected(New TField("A", "Orden_Descuento_Global"))
            SQL.Selected(New TField("A", "Orden_Observacion"))
            SQL.Selected(New TField("A", "Orden_Costo_Bruto"))
            SQL.Selected(New TField("A", "Orden_Descuento"))
            SQL.Selected(New TField("A", "Orden_ProntoPago"))
            SQL.Selected(New TField("A", "Orden_Impuesto"))
            SQL.Selected(New TField("A", "Orden_Gasto"))
            SQL.Selected(New TField("A", "Orden_Bonificacion_Monto"))
            SQL.Selected(New TField("A", "Orden_Costo_Neto"))
            SQL.Selected(New TField("A", "Orden_Estado"))
            SQL.Selected(New TField("A", "Orden_Consignacion"))
            SQL.Selected(New TField("A", "Orden_Fecha_Crea"))
            SQL.Selected(New TField("A", "Orden_Usuario_Crea"))
            SQL.Selected(New TField("D", "Usuario_Nombre"))
            SQL.Selected(New TField("A", "Orden_Fecha_Aplica"))
            SQL.Selected(New TField("A", "Orden_Usuario_Aplica"))
            SQL.Selected(New TField("A", "Orden_Fecha_Anula"))
            SQL.Selected(New TField("A", "Orden_Usuario_Anula"))
            SQL.Selected(New TField("A", "Prov_distribuye"))
            SQL.Selected(New TField("A", "Orden_Fecha_Entrada_Estimada"))
            SQL.Selected(New TField("A", "Orden_Descuento_Financiero"))
            SQL.Selected(New TField("A", "Orden_Dias_Descuento_Financiero"))
            SQL.Selected(New TField("A", "Orden_Compra_Dirigida_Id"))

            SQL.From(New TFrom("Orden_Local_Encabezado", "A", True))
            SQL.From(New TFrom("Bodega", "B", True))
            SQL.From(New TFrom("Proveedor", "C", True))
            SQL.From(New TFrom("Seg_Usuario", "D", True))

            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' The creation date is turned into YYYYMMdd text so the comparison ignores time of
            ' day. An order created late on the final date still satisfies the upper bound.
            SQL.Where(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))


            ' The state filter comes from _Cols.Estado, not from a parameter, so the caller sets
            ' it before calling.
            SQL.Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))

            SQL.Where(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            ' Both bounds are inclusive. A range from the 1st to the 31st of a month keeps orders
            ' created on the 1st and on the 31st.
            SQL.Where(New TDateTOString(New TField("A", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))

            If pProveedor <> 0 Then
                SQL.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProveedor))
            End If
            If pOrden_Id <> 0 Then
                SQL.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            End If


            ' Seg_Usuario is joined by the creating user id. An order whose creator has no user
            ' row is dropped from the list.
            SQL.Where(New TField("A", "Orden_Usuario_Crea"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))


            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            SQL.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            SQL.Where(New TField("A", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Prov_id"))
            SQL.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))

            SQL.OrdenBy("A", "Orden_Id", TipoOrden.Descendente)

            If (SQL.Open()) Then
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ListXFechasProveedor")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the current order. When pSoloAplicar is False, Modify must succeed first, and a
    ''' False from Modify returns False before the procedure runs. When pSoloAplicar is True, the
    ''' stored procedure runs on the values already in _Cols.
    ''' </summary>
    Public Function Aplicar(Optional pSoloAplicar As Boolean = False) As Boolean

        Try

            If Not pSoloAplicar Then
                If Not Modify() Then
                    Return False
                End If
            End If

            ' The parameters are positional, so this order of company, branch, warehouse, order
            ' and applying user must match the procedure's parameter list.
            Dim SQL As New TStoreProcedure(Me._Transaccion.Conexion) With {.SpName = "Inv_Orden_Local_Aplicar"}
            SQL.Param(New TValue(_Cols.Emp_Id))
            SQL.Param(New TValue(_Cols.Suc_Id))
            SQL.Param(New TValue(_Cols.Bodega_Id))
            SQL.Param(New TValue(_Cols.Orden_Id))
            SQL.Param(New TValue(_Cols.Usuario_Aplica))
            If Not SQL.Execute() Then
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Aplicar")
                _MsgError = SQL.MSG_Error
                Return False
            End If
            'Cambio del estado de compra dirigida a RECEPCION si corresponde
            If Not IsNothing(_ParamEmpresa) Then
                ' Sets the directed purchase named by _Cols.Numero_Compra_Dirigida to "RE" in the
                ' current company and branch. This branch returns here and never reaches the
                ' Maestro_Compra_Dirigida case below.
                If _ParamEmpresa.Compra_Dirigida_Crea_Orden_Local Then
                    Dim SQLU As New TUpdate(Me._Transaccion.Conexion) With {.Table = "Inv_Compra_Dirigida_Encabezado"}
                    SQLU.SetValue("CDirigida_Estado", New TValue("RE"))
                    SQLU.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    SQLU.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    SQLU.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero_Compra_Dirigida))
                    If SQLU.Execute Then
                        Return True
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, SQLU.MSG_Error, "Modificar_Encabezado_Compra_Dirigida")
                        _MsgError = SQLU.MSG_Error
                        Return False
                    End If
                ElseIf _ParamEmpresa.Maestro_Compra_Dirigida Then 'Aplica para modificar la orden de compra dirigida
                    ' Reads row 0 of the "Encabezado" table in _Data, so that table must hold at
                    ' least one row. If it is missing or empty, the exception is caught and the
                    ' method returns False. The values read overwrite Emp_Id, Suc_Id and
                    ' Numero_Compra_Dirigida in _Cols before Modificar_Compra_Dirigida is called.
                    Dim Dr As DataRow = _Data.Tables("Encabezado").Rows(0)
                    _Cols.Emp_Id = CInt(Dr("Emp_Id"))
                    _Cols.Suc_Id = CInt(Dr("Suc_Id"))
                    _Cols.Numero_Compra_Dirigida = CInt(Dr("Orden_Numero_Compra_Dirigida"))
                    ' A stored number of 0 means no directed purchase is linked, so nothing is
                    ' modified and the method still returns True.
                    If Dr("Orden_Numero_Compra_Dirigida") <> 0 Then
                        If Not Modificar_Compra_Dirigida() Then
                            ' Throwing moves the failure into the Catch below. The Catch logs the
                            ' message again with ex.Source and puts the same text back in
                            ' _MsgError.
                            Throw New Exception(_MsgError)
                        End If
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            ' Any exception in the steps above ends here as False. That includes a row read from
            ' an empty table or a failed conversion of a stored value to Integer.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

End Class
