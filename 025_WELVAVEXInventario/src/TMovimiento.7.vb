' Reads and writes inventory movement records through query and insert builders bound to the
' connection of the shared _Transaccion. The three listing methods filter by the branch, warehouse
' and movement keys held in _Cols, so those keys must be set before they are called.
' Insertar_Encabezado works the other way: it fills _Cols from the first row of the "Encabezado"
' table in _Data, assigns a new Mov_Id and writes that id back into the row. Results come back as
' DataTables named "Detalle" or "DetalleLotes", either returned or added to _Data. Failures are
' logged through Save_Msg, and most paths also copy the text into _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Partial Public Class TMovimiento
    Inherits TManagerTable


    ''' <summary>
    ''' Returns the movement's detail lines joined to their article data, or Nothing when there are
    ''' no rows or the query fails. When the query fails to open, the error is logged but _MsgError
    ''' and _Eof are left as they were.
    ''' </summary>
    Private Function ListarDetalle() As DataTable
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Bodega_Id"))
            Qry.Selected(New TField("A", "Mov_Id"))
            Qry.Selected(New TField("A", "Detalle_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("B", "Articulo_Codigo_Principal"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            Qry.Selected(New TField("A", "Detalle_Fecha"))
            Qry.Selected(New TField("A", "Detalle_Bulto"))
            Qry.Selected(New TField("A", "Detalle_Cantidad"))
            Qry.Selected(New TField("A", "Detalle_Cantidad_Consignacion"))
            Qry.Selected(New TField("A", "Detalle_Cantidad_Firme"))
            Qry.Selected(New TField("A", "Detalle_Costo_Bruto_Unitario"))
            Qry.Selected(New TField("A", "Detalle_Costo_Unitario"))
            Qry.Selected(New TField("A", "Detalle_Precio_Unitario"))
            Qry.Selected(New TField("A", "Detalle_SubTotal"))
            Qry.Selected(New TField("A", "Detalle_Costo_Unitario_Ant"))
            Qry.Selected(New TField("A", "Detalle_Costo_Bruto_Anterior"))
            Qry.Selected(New TField("A", "Detalle_Estado"))
            Qry.Selected(New TField("A", "Detalle_Cantidad_Recibida"))
            Qry.Selected(New TField("B", "Articulo_Decimales"))
            Qry.Selected(New TField("A", "Detalle_Exceso"))
            Qry.Selected(New TField("B", "Articulo_Aplica_Lote"))
            Qry.Selected(New TField("B", "Articulo_Vence"))
            Qry.Selected(New TField("B", "Articulo_Dias_Vence"))

            Qry.From(New TFrom("Mov_Inventario_Detalle", "A", True))
            Qry.From(New TFrom("Articulo_Info", "B", True))


            ' The company filter is applied to B, and the next line ties A to B, so both tables
            ' are restricted to _Cols.Emp_Id.
            Qry.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))

            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Qry.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

            ' This join condition drops any detail line whose article has no Articulo_Info row for
            ' the same company.
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    ' Naming the table lets callers find it by name once it is placed in a
                    ' DataSet.
                    Qry.Data.TableName = "Detalle"
                    Return Qry.Data
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    ' Initialize clears the keys in _Cols, so a caller that wants to run another
                    ' query on the same movement must set them again.
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListarDetalle")
            End If
            Return Nothing
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike ListarDetalle, this method has no company filter and does not join article data. When
    ''' no rows are found it returns an empty table named "DetalleLotes" instead of Nothing, and it
    ''' leaves _Eof and _Cols untouched.
    ''' </summary>
    Private Function ListarDetalleLotes() As System.Data.DataTable
        Try
            Dim Tabla As New DataTable
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Mov_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("A", "Lote_Numero"))
            Qry.Selected(New TField("A", "Lote_Cantidad"))
            Qry.Selected(New TField("A", "Lote_Fecha_Vencimiento"))

            Qry.From(New TFrom("Mov_Inventario_Detalle_Lote", "A", True))

            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Qry.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Qry.Data.TableName = "DetalleLotes"
                    Return Qry.Data
                Else
                    ' Tabla has no columns, so a caller that reads columns by name must check the
                    ' row count first.
                    Tabla.TableName = "DetalleLotes"
                    Return Tabla
                End If
            Else
                ' This path logs the query error but does not set _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the lots of one movement with article data and adds them to _Data instead of returning
    ''' them. It returns True only when rows were found and added.
    ''' </summary>
    Public Function Listar_DetalleLotes_Enviados() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Mov_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            ' The aliases expose the lot number and quantity as "Lote" and "Cantidad", so
            ' consumers of this table use those names rather than the stored column names.
            Qry.Selected(New TField("A", "Lote_Numero", "Lote"))
            Qry.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            Qry.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
            Qry.Selected(New TField("B", "Articulo_Decimales"))
            Qry.Selected(New TField("B", "Articulo_Vence"))
            Qry.Selected(New TField("B", "Articulo_Dias_Vence"))
            Qry.Selected(New TField("B", "Articulo_Aplica_Lote"))
            Qry.Selected(New TField("B", "Articulo_Codigo_Principal"))

            Qry.From(New TFrom("Mov_Inventario_Detalle_Lote", "A", True))
            Qry.From(New TFrom("Articulo_Info", "B", True))

            ' The lot rows are keyed here by company as well, which ListarDetalleLotes does not
            ' do.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Qry.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))

            ' These two join conditions match each lot to the Articulo_Info row of the same
            ' company and article.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Qry.Data.TableName = "DetalleLotes"
                    ' DataTableCollection.Add throws if _Data already holds a table named
                    ' "DetalleLotes". The Catch below turns that into False with the message
                    ' stored, so calling this method twice on the same _Data fails the second
                    ' time.
                    _Data.Tables.Add(Qry.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    ' As in ListarDetalle, an empty result clears the keys in _Cols.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListarDetalleLotes")
            End If
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts a movement header built from only the first row of _Data's "Encabezado" table. If
    ''' that table is absent, the lookup yields Nothing and the resulting exception is caught, so
    ''' the method returns False.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try

            Dim SqlInst As New TInsert(_Transaccion.Conexion)
            If _Data.Tables("Encabezado").Rows.Count > 0 Then
                With _Data.Tables("Encabezado").Rows(0)
                    ' CInt on a DBNull throws, so these key columns must hold values or the whole
                    ' insert is abandoned through the outer Catch.
                    _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                    _Cols.Suc_Id = CInt(.Item("Suc_Id"))
                    _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
                    _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
                    ' _Cols.Tipo_Ajuste takes the row's Tipo_Id, not its Mov_Tipo_Ajuste column.
                    _Cols.Tipo_Ajuste = CInt(.Item("Tipo_Id"))
                    _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
                    ' The new id is obtained before the insert runs. If the insert fails, the row
                    ' and _Cols still carry the id that was drawn.
                    _Cols.Mov_Id = GetNext_Identity()
                    ' Cargar_Moneda runs before the conversion on the next line, which relies on
                    ' _Moneda_Tipo_Cambio and _ParamEmpresa.
                    Cargar_Moneda()
                    ' Converts Mov_Subtotal from the company's local currency to its dollar
                    ' currency. The same result is stored as both the current and the previous
                    ' dollar subtotal.
                    Dim Subtotal_Cambiado As Double = _Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(.Item("Mov_Subtotal")))
                    ' Writing the id back lets later code that reads this row use the assigned
                    ' Mov_Id.
                    .Item("Mov_Id") = _Cols.Mov_Id
                    SqlInst.Table = "Mov_Inventario_Encabezado"
                    ' Apart from Mov_Id, the inserted values come straight from the row, not from
                    ' _Cols.
                    SqlInst.Into("Emp_Id", New TValue(CInt(.Item("Emp_Id"))))
                    SqlInst.Into("Suc_Id", New TValue(CInt(.Item("Suc_Id"))))
                    SqlInst.Into("Bodega_Id", New TValue(CInt(.Item("Bodega_Id"))))
                    SqlInst.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    SqlInst.Into("Tipo_Id", New TValue(CInt(.Item("Tipo_Id"))))
                    SqlInst.Into("Usuario_Id", New TValue(CInt(.Item("Usuario_Id"))))
                    SqlInst.Into("Suc_Destino", New TValue(CInt(.Item("Suc_Destino"))))
                    SqlInst.Into("Bodega_Destino", New TValue(CInt(.Item("Bodega_Destino"))))
                    SqlInst.Into("Mov_Tipo_Ajuste", New TValue(CInt(.Item("Mov_Tipo_Ajuste"))))
                    ' These columns pass through without conversion, so a DBNull or whatever type
                    ' the row holds reaches TValue unchanged.
                    SqlInst.Into("Mov_Fecha", New TValue((.Item("Mov_Fecha"))))
                    SqlInst.Into("Mov_Fecha_Aplicado", New TValue((.Item("Mov_Fecha_Aplicado"))))
                    SqlInst.Into("Mov_Fecha_Anulado", New TValue((.Item("Mov_Fecha_Anulado"))))
                    SqlInst.Into("Mov_Fecha_Despachado", New TValue((.Item("Mov_Fecha_Despachado"))))
                    SqlInst.Into("Mov_Fecha_Impreso", New TValue((.Item("Mov_Fecha_Impreso"))))
                    SqlInst.Into("Mov_Fecha_Ingreso", New TValue((.Item("Mov_Fecha_Ingreso"))))
                    SqlInst.Into("Mov_Fecha_Recibido", New TValue((.Item("Mov_Fecha_Recibido"))))
                    SqlInst.Into("Mov_Subtotal", New TValue((.Item("Mov_Subtotal"))))
                    SqlInst.Into("Mov_Total", New TValue((.Item("Mov_Total"))))
                    SqlInst.Into("Mov_Precio_Total", New TValue((.Item("Mov_Precio_Total"))))
                    SqlInst.Into("Mov_Comentario", New TValue((.Item("Mov_Comentario"))))
                    SqlInst.Into("Mov_Estado", New TValue((.Item("Mov_Estado"))))
                    SqlInst.Into("Mov_Utilizado", New TValue((.Item("Mov_Utilizado"))))
                    SqlInst.Into("Mov_Interbodega", New TValue((.Item("Mov_Interbodega"))))
                    SqlInst.Into("Mov_Aplicar_Consignacion", New TValue((.Item("Mov_Aplicar_Consignacion"))))
                    SqlInst.Into("Mov_Usuario_Aplica", New TValue((.Item("Mov_Usuario_Aplica"))))
                    SqlInst.Into("Mov_Usuario_Anula", New TValue((.Item("Mov_Usuario_Anula"))))
                    SqlInst.Into("Mov_Usuario_Recibe", New TValue((.Item("Mov_Usuario_Recibe"))))
                    SqlInst.Into("Mov_Subtotal_Dolar", New TValue(Subtotal_Cambiado))
                    SqlInst.Into("Mov_Subtotal_Ant_Dolar", New TValue(Subtotal_Cambiado))
                    ' Each optional column has its own Try because DataRow.Item throws when a
                    ' column is missing. A missing or null column is simply left out of the
                    ' insert, and the remaining columns are still added.
                    Try
                        If Not IsDBNull(.Item("Mov_Calc_Costo_Promedio")) Then SqlInst.Into("Mov_Calc_Costo_Promedio", New TValue(.Item("Mov_Calc_Costo_Promedio")))
                    Catch ex As Exception

                    End Try
                    Try
                        If Not IsDBNull(.Item("Mov_Origen")) Then SqlInst.Into("Mov_Origen", New TValue(.Item("Mov_Origen")))
                    Catch ex As Exception

                    End Try
                    Try
                        If Not IsDBNull(.Item("Orden_Id")) Then SqlInst.Into("Orden_Id", New TValue(.Item("Orden_Id")))
                    Catch ex As Exception

                    End Try
                    Try
                        If Not IsDBNull(.Item("Transporte_Id")) Then SqlInst.Into("Transporte_Id", New TValue(.Item("Transporte_Id")))
                    Catch ex As Exception

                    End Try
                    ' Success clears _MsgError so that an older message does not linger.
                    If SqlInst.Execute Then
                        _MsgError = ""
                        Return True
                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SqlInst.MSG_Error, "Insertar_Encabezado")
                        _MsgError = SqlInst.MSG_Error
                        Return False
                    End If
                End With
            Else

                ' An empty "Encabezado" table is reported, and nothing is inserted.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, "No hay Encabezado", "Insertar_Encabezado")
                _MsgError = "No hay Encabezado"
                Return False
            End If
        Catch ex As Exception
            ' This also catches failed CInt casts and a missing "Encabezado" table, and reports
            ' them as False with the exception text.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
