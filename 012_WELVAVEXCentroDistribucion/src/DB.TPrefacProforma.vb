' Loads and deletes the child rows of one prefactura or proforma document, using the open
' connection in _Transaccion and the company, branch, document id and Tipo held in _Cols. Every
' table name is built as "PV_" plus the text of _Cols.Tipo plus a suffix, so the same methods
' reach either document type's tables. The Borrar_ methods return True when the delete runs and
' False otherwise. The Determinar_ methods return a DataTable, or Nothing on failure. Every method
' reports a failure, whether it comes back from the query object or is thrown as an exception, by
' putting its text in _MsgError rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TPrefacProforma
    Inherits TManagerTable

    ''' <summary>
    ''' Deletes every tax row of the current document. When Tipo is PREFACTURA the key column is
    ''' Prefactura_Id; for any other Tipo it is Proforma_Id. _Cols.Prefactura_Id supplies the id
    ''' value in both cases.
    ''' </summary>
    Protected Function Borrar_Impuestos() As Boolean
        Try
            ' The enum name becomes part of the table name, so a PREFACTURA document targets
            ' "PV_PREFACTURA_Detalle_Impuestos".
            Dim _Qry As New TDelete(_Transaccion.Conexion) With {.Table = "PV_" + _Cols.Tipo.ToString + "_Detalle_Impuestos"}
            With _Qry
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                If _Cols.Tipo = tipoFactura.PREFACTURA Then
                    .Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
                Else
                    .Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
                End If
                ' A False result from Execute is not thrown as an error, so its text is copied
                ' from the query object before returning.
                If .Execute Then Return True
                _MsgError = _Qry.MSG_Error
                Return False
            End With
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the promotion rows of the current document, choosing the key column from Tipo the
    ''' same way as Borrar_Impuestos.
    ''' </summary>
    Protected Function Borrar_Promociones() As Boolean
        Try
            Dim _Qry As New TDelete(_Transaccion.Conexion) With {.Table = "PV_" + _Cols.Tipo.ToString + "_Detalle_Promocion"}
            With _Qry
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                If _Cols.Tipo = tipoFactura.PREFACTURA Then
                    .Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
                Else
                    .Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
                End If
                If .Execute Then Return True
                _MsgError = _Qry.MSG_Error
                Return False
            End With
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the service rows of the current document, matched on company, branch and the
    ''' Prefactura_Id column, which receives _Cols.Prefactura_Id.
    ''' </summary>
    Protected Function Borrar_Servicios() As Boolean
        Try
            Dim _Qry As New TDelete(_Transaccion.Conexion) With {.Table = "PV_" + _Cols.Tipo.ToString + "_Detalle_Servicio"}
            With _Qry
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
                If .Execute Then Return True
                _MsgError = _Qry.MSG_Error
                Return False
            End With
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the tax rows attached to services, filtered on the same company, branch and
    ''' Prefactura_Id columns as Borrar_Servicios.
    ''' </summary>
    Protected Function Borrar_Servicio_Impuesto() As Boolean
        Try
            Dim _Qry As New TDelete(_Transaccion.Conexion) With {.Table = "PV_" + _Cols.Tipo.ToString + "_Detalle_Servicio_Impuesto"}
            With _Qry
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
                If .Execute Then Return True
                _MsgError = _Qry.MSG_Error
                Return False
            End With
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the document's detail lines joined with Articulo_Info to add each article's main code
    ''' and name. The join condition matches the article table's Emp_Id and Articulo_Id to the
    ''' detail row's. Unlike the other Determinar_ methods, it also returns Nothing when the query
    ''' succeeds but finds no rows. In that case _MsgError is left unchanged, so Nothing alone does
    ''' not tell an empty document from a failed query.
    ''' </summary>
    Protected Function Determinar_Detalle() As DataTable
        Try

            ' Computed column Detalle_Empaques is Detalle_Cantidad times Detalle_Factor_Unidades.
            ' For example, a quantity of 3 with a factor of 12 gives 36.
            Dim _Cantidad As New TExpOperation(New TField("A", "Detalle_Cantidad", "Cantidad"), OperacionExp.Mult, New TField("A", "Detalle_Factor_Unidades", "Factor"), "Detalle_Empaques")
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            ' The key column name comes from Tipo plus "_Id", so it is PREFACTURA_Id or
            ' PROFORMA_Id depending on the document type.
            _Qry.Selected(New TField("A", _Cols.Tipo.ToString + "_Id"))
            _Qry.Selected(New TField("A", "Detalle_Id"))
            _Qry.Selected(New TField("B", "Articulo_Id"))
            _Qry.Selected(New TField("B", "Articulo_Codigo_Principal"))
            _Qry.Selected(New TField("B", "Articulo_Nombre"))

            _Qry.Selected(New TField("A", "Detalle_Cantidad"))
            _Qry.Selected(New TField("A", "Detalle_Costo_Unitario"))
            _Qry.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _Qry.Selected(New TField("A", "Detalle_Descuento_Monto"))
            _Qry.Selected(New TField("A", "Detalle_Descuento_Porc"))
            _Qry.Selected(New TField("A", "Detalle_Gasto_Monto"))
            _Qry.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            _Qry.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            _Qry.Selected(New TField("A", "Detalle_Total"))
            _Qry.Selected(New TField("A", "Detalle_Tipo_Linea"))
            _Qry.Selected(New TField("A", "Detalle_Articulo_Principal"))
            ' Read under the alias Detalle_Porc_Precio_Sugerido, so consumers of the table must
            ' use that longer name.
            _Qry.Selected(New TField("A", "Detalle_Porc_Precio_Sug", "Detalle_Porc_Precio_Sugerido"))
            '20210910 se agrega CantxEmp
            _Qry.Selected(New TField("A", "Detalle_Factor_Unidades", "Detalle_CantXEmp"))
            ' Adds the product expression built above as the Detalle_Empaques column of the
            ' result.
            _Qry.Selected(_Cantidad)
            _Qry.Selected(New TField("A", "Detalle_Precio_Original"))

            _Qry.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle", "A", True))
            _Qry.From(New TFrom("Articulo_Info", "B", True))
            ' The first three conditions pick out the document. The last two act as the join
            ' between A and B, since both tables are simply listed in the From clause.
            _Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", _Cols.Tipo.ToString + "_Id"), , New TValue(_Cols.Prefactura_Id))
            _Qry.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            _Qry.Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    ' Named "Detalle" so callers can find this table by name among the others this
                    ' class returns.
                    _Qry.Data.TableName = "Detalle"
                    Return _Qry.Data
                Else
                    Return Nothing
                End If
            Else
                _MsgError = _Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the bonus rows of the current document. Each row gives the invoiced quantity, the
    ''' Bonificacion_id and the bonus article with its quantity. The result is returned as
    ''' "Bonificaciones" even when it has no rows.
    ''' </summary>
    Protected Function Determinar_Bonificaciones() As DataTable
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", _Cols.Tipo.ToString + "_Id"))
            _Qry.Selected(New TField("A", "Detalle_Id"))
            _Qry.Selected(New TField("A", "Articulo_Id"))

            _Qry.Selected(New TField("A", "Detalle_Cant_Facturado"))
            '20210126 se añade Bonificación
            _Qry.Selected(New TField("A", "Bonificacion_id"))

            _Qry.Selected(New TField("A", "Articulo_bono"))
            _Qry.Selected(New TField("A", "Detalle_Cant_bono"))
            ' Only one table is read here, so the unqualified key column in the filter below can
            ' only refer to alias A.
            _Qry.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Bono", "A", True))
            _Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = TipoFactura.PREFACTURA Then
                _Qry.Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
            Else
                _Qry.Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
            End If

            ' A successful query with zero rows still returns the empty table, not Nothing.
            If _Qry.Open Then
                _Qry.Data.TableName = "Bonificaciones"
                Return _Qry.Data
            Else
                _MsgError = _Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads each article's discounts for the current document as "Descuentos", renaming the name,
    ''' percentage and amount columns to Nombre, Porcentaje and Monto.
    ''' </summary>
    Protected Function Determinar_Descuentos() As DataTable
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Articulo_Id"))
            _Qry.Selected(New TField("A", "Descuento_Id"))
            _Qry.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            _Qry.Selected(New TField("A", "Descuento_Porcentaje", "Porcentaje"))
            _Qry.Selected(New TField("A", "Descuento_Monto", "Monto"))

            _Qry.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Descuento", "A", True))

            _Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = TipoFactura.PREFACTURA Then
                _Qry.Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
            Else
                _Qry.Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
            End If

            If _Qry.Open Then
                _Qry.Data.TableName = "Descuentos"
                Return _Qry.Data
            Else
                _MsgError = _Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads each article's taxes as "Impuestos". The applied, original and exemption percentages
    ''' come back as Porc, Porc_Original and Porc_Exoneracion.
    ''' </summary>
    Protected Function Determinar_Impuestos() As DataTable
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Articulo_Id"))
            _Qry.Selected(New TField("A", "Impuesto_Id"))
            _Qry.Selected(New TField("A", "Impuesto_Porc", "Porc"))
            _Qry.Selected(New TField("A", "Impuesto_Porc_Original", "Porc_Original"))
            _Qry.Selected(New TField("A", "Impuesto_Porc_Exoneracion", "Porc_Exoneracion"))
            _Qry.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Impuestos", "A", True))

            _Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = TipoFactura.PREFACTURA Then
                _Qry.Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
            Else
                _Qry.Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
            End If

            If _Qry.Open Then
                _Qry.Data.TableName = "Impuestos"
                Return _Qry.Data
            Else
                _MsgError = _Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the expense rows of the document's PV_&lt;Tipo&gt;_Gasto table as "Gasto", with value,
    ''' amount, tax and total columns renamed Valor, Monto, Impuesto and Total. Rows are keyed by
    ''' article, and the key column is chosen from Tipo as in the other methods.
    ''' </summary>
    Protected Function Determinar_Gasto() As DataTable
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            _Qry.Selected(New TField("A", "Articulo_Id"))
            _Qry.Selected(New TField("A", "Gasto_Id"))
            _Qry.Selected(New TField("A", "Gasto_Valor", "Valor"))
            _Qry.Selected(New TField("A", "Gasto_Monto", "Monto"))
            _Qry.Selected(New TField("A", "Gasto_Impuesto", "Impuesto"))
            _Qry.Selected(New TField("A", "Gasto_Total", "Total"))

            _Qry.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Gasto", "A", True))

            _Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = TipoFactura.PREFACTURA Then
                _Qry.Where(New TField("Prefactura_Id"), , New TValue(_Cols.Prefactura_Id))
            Else
                _Qry.Where(New TField("Proforma_Id"), , New TValue(_Cols.Prefactura_Id))
            End If

            ' As with the other non-detail reads, Nothing here means only that the query failed,
            ' and the reason is left in _MsgError.
            If _Qry.Open Then
                _Qry.Data.TableName = "Gasto"
                Return _Qry.Data
            Else
                _MsgError = _Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As System.Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
