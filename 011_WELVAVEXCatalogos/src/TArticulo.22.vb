' Copies the dependent rows of the article held in _Cols (matched by company and article id) onto
' a new article id, in the same table each time. Each routine builds an insert-from-select over
' the source table aliased "A", replaces Articulo_Id with the new id, keeps the other columns, and
' stamps update dates with Now. CopiarSucursales is the only one that opens and ends a
' transaction. It copies the branch rows, overwrites their cost and price columns from the new
' article's own row, runs CopiarBodegas, then commits or rolls back. The other routines run on
' _Transaccion's connection without beginning, committing or rolling back anything. All of them
' return a Boolean and log failures through Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Copies the source article's branch rows to pNuevo_Art_Id and then re-prices them from the
    ''' new article's Articulo row. It returns True only when the insert, the update and
    ''' CopiarBodegas all succeed and the transaction is committed. On any failure it rolls back,
    ''' leaves the message in _MsgError and returns False.
    ''' </summary>
    Private Function CopiarSucursales(ByVal pNuevo_Art_Id As String) As Boolean
        Try
            ' The transaction starts before either statement runs. The insert, the update and the
            ' CopiarBodegas call all happen inside it, so a failure at any step undoes the branch
            ' rows already inserted.
            _Transaccion.BeginTransaction()
            ' Both builders are bound to the transaction's connection, so their statements run
            ' under the transaction opened above.
            Dim oQr As New TInsert(_Transaccion.Conexion)
            Dim oQu As New TUpdate(_Transaccion.Conexion)
            ' Insert-from-select with one output row per selected source row. If the source
            ' article has rows for branches 1 and 2, the result is two new rows with the same
            ' Suc_Id values and Articulo_Id set to pNuevo_Art_Id. Every other column is carried
            ' over unchanged, except the two date columns.
            With oQr
                .Table = "Articulo_x_Sucursal"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Suc_Id", New TField("A", "Suc_Id"))
                .Into("AxS_Costo_Bruto", New TField("A", "AxS_Costo_Bruto"))
                .Into("AxS_Costo_Neto", New TField("A", "AxS_Costo_Neto"))
                .Into("Prov_id", New TField("A", "Prov_id"))
                .Into("AxS_Costo_Actual", New TField("A", "AxS_Costo_Actual"))
                .Into("AxS_Ultimo_Costo", New TField("A", "AxS_Ultimo_Costo"))
                .Into("AxS_Precio_Fijo", New TField("A", "AxS_Precio_Fijo"))
                .Into("AxS_Margen1", New TField("A", "AxS_Margen1"))
                .Into("AxS_Margen2", New TField("A", "AxS_Margen2"))
                .Into("AxS_Margen3", New TField("A", "AxS_Margen3"))
                .Into("AxS_Margen4", New TField("A", "AxS_Margen4"))
                .Into("AxS_Margen5", New TField("A", "AxS_Margen5"))
                .Into("AxS_Margen6", New TField("A", "AxS_Margen6"))
                .Into("AxS_Precio1", New TField("A", "AxS_Precio1"))
                .Into("AxS_Precio2", New TField("A", "AxS_Precio2"))
                .Into("AxS_Precio3", New TField("A", "AxS_Precio3"))
                .Into("AxS_Precio4", New TField("A", "AxS_Precio4"))
                .Into("AxS_Precio5", New TField("A", "AxS_Precio5"))
                .Into("AxS_Precio6", New TField("A", "AxS_Precio6"))
                .Into("AxS_Activo", New TField("A", "AxS_Activo"))
                .Into("AxS_Activo_Venta", New TField("A", "AxS_Activo_Venta"))
                ' Each Now call is evaluated on its own, so the two timestamps can differ by a few
                ' ticks.
                .Into("AxS_Fec_Actualizacion", New TValue(Now))
                .Into("AxS_Fecha_Act_UC", New TValue(Now))
                .Into("AxS_ABC", New TField("A", "AxS_ABC"))
                .Into("AxS_ABC_Auto", New TField("A", "AxS_ABC_Auto"))
                .Into("AxS_Costo_Actual_Dolar", New TField("A", "AxS_Costo_Actual_Dolar"))
                .Into("AxS_Ultimo_Costo_Dolar", New TField("A", "AxS_Ultimo_Costo_Dolar"))
                .Into("AxS_Tipo_Cambio", New TField("A", "AxS_Tipo_Cambio"))
                .Into("AxS_Limite_Desc", New TField("A", "AxS_Limite_Desc"))

                ' The source is the same table, filtered below to the article currently loaded in
                ' _Cols, not to the new id.
                .From(New TFrom("Articulo_x_Sucursal", "A", True))


                ' Both the company and the article id come from _Cols, so _Cols must still
                ' describe the source article when this runs.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            End With

            ' A failed Execute is turned into an exception so the Catch block performs the
            ' rollback and records the message.
            If Not oQr.Execute Then
                Throw New Exception(oQr.MSG_Error)
            End If

            ' Overwrites the values just copied from the source article. It uses the new article's
            ' header row in Articulo (alias A), joined to its branch rows (alias B). The costs,
            ' margins, prices, ABC class, dollar costs, exchange rate and discount limit therefore
            ' come from the new article, while Suc_Id and Prov_id stay as copied. The values are
            ' read from Articulo for pNuevo_Art_Id, so that row has to exist already for the new
            ' article's data to be applied.
            With oQu
                .Table = "Articulo_x_Sucursal"
                .SetValue("Emp_Id", New TField("A", "Emp_Id"))
                .SetValue("AxS_Costo_Bruto", New TField("A", "Articulo_Costo_Actual"))
                .SetValue("AxS_Costo_Neto", New TField("A", "Articulo_Costo_Actual"))
                .SetValue("AxS_Costo_Actual", New TField("A", "Articulo_Costo_Actual"))
                .SetValue("AxS_Ultimo_Costo", New TField("A", "Articulo_Ultimo_Costo"))
                .SetValue("AxS_Precio_Fijo", New TField("A", "Articulo_Precio_Fijo"))
                .SetValue("AxS_Margen1", New TField("A", "Articulo_Margen1"))
                .SetValue("AxS_Margen2", New TField("A", "Articulo_Margen2"))
                .SetValue("AxS_Margen3", New TField("A", "Articulo_Margen3"))
                .SetValue("AxS_Margen4", New TField("A", "Articulo_Margen4"))
                .SetValue("AxS_Margen5", New TField("A", "Articulo_Margen5"))
                .SetValue("AxS_Margen6", New TField("A", "Articulo_Margen6"))
                .SetValue("AxS_Precio1", New TField("A", "Articulo_Precio1"))
                .SetValue("AxS_Precio2", New TField("A", "Articulo_Precio2"))
                .SetValue("AxS_Precio3", New TField("A", "Articulo_Precio3"))
                .SetValue("AxS_Precio4", New TField("A", "Articulo_Precio4"))
                .SetValue("AxS_Precio5", New TField("A", "Articulo_Precio5"))
                .SetValue("AxS_Precio6", New TField("A", "Articulo_Precio6"))
                .SetValue("AxS_Activo", New TField("A", "Articulo_Activo"))
                .SetValue("AxS_Activo_Venta", New TField("A", "Articulo_Activo_Venta"))
                .SetValue("AxS_Fec_Actualizacion", New TValue(Now))
                .SetValue("AxS_Fecha_Act_UC", New TValue(Now))
                .SetValue("AxS_ABC", New TField("A", "Articulo_ABC"))
                .SetValue("AxS_ABC_Auto", New TField("A", "Articulo_ABC_Auto"))
                .SetValue("AxS_Costo_Actual_Dolar", New TField("A", "Articulo_Costo_Actual_Dolar"))
                .SetValue("AxS_Ultimo_Costo_Dolar", New TField("A", "Articulo_Ultimo_Costo_Dolar"))
                .SetValue("AxS_Tipo_Cambio", New TField("A", "Articulo_Tipo_Cambio"))
                .SetValue("AxS_Limite_Desc", New TField("A", "Articulo_Limite_Desc"))
                .From(New TFrom("Articulo", "A", True))
                .From(New TFrom("Articulo_x_Sucursal", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pNuevo_Art_Id))
                ' The join limits the update to branch rows whose company and article id match the
                ' new article's row. Rows belonging to the source article are left untouched.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            End With

            If Not oQu.Execute Then
                Throw New Exception(oQu.MSG_Error)
            End If
            ' CopiarBodegas runs inside the still-open transaction. Its failure is reported with
            ' whatever _MsgError holds at that moment.
            If Not CopiarBodegas(pNuevo_Art_Id) Then
                Throw New Exception(_MsgError)
            End If

            ' Commit happens only after all three steps have succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The error is logged first, then the transaction is rolled back, and only then is the
            ' message stored in _MsgError for the caller.
            Save_Msg(Me, ex.Message, ex.Source)
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Duplicates the source article's supplier-and-agency rows under pNuevo_Art_Id and stamps
    ''' AxPA_Fec_Actualizacion with Now. No transaction is opened here, so the statement commits or
    ''' rolls back with whatever transaction _Transaccion holds when this is called.
    ''' </summary>
    Private Function CopiarProveedores_Agencia(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim oQr As New TInsert(_Transaccion.Conexion)
            With oQr
                .Table = "Articulo_x_Proveedor_Agencia"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Prov_Id", New TField("A", "Prov_Id"))
                .Into("Agencia_Id", New TField("A", "Agencia_Id"))
                .Into("AxPA_Parte", New TField("A", "AxPA_Parte"))
                .Into("AxPA_Costo", New TField("A", "AxPA_Costo"))
                .Into("AxPA_Desc_Financiero", New TField("A", "AxPA_Desc_Financiero"))
                .Into("AxPA_Desc_Comercial", New TField("A", "AxPA_Desc_Comercial"))
                .Into("AxPA_Disponible", New TField("A", "AxPA_Disponible"))
                .Into("AxPA_Factor_Empaque", New TField("A", "AxPA_Factor_Empaque"))
                .Into("AxPA_Impuesto_Especifico", New TField("A", "AxPA_Impuesto_Especifico"))
                .Into("AxPA_Monto_Estiba", New TField("A", "AxPA_Monto_Estiba"))
                .Into("AxPA_Bonificacion_Monto", New TField("A", "AxPA_Bonificacion_Monto"))
                .Into("AxPa_Precio_Maximo", New TField("A", "AxPa_Precio_Maximo"))
                .Into("AxPA_Fec_Actualizacion", New TValue(Now))
                .From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' A False from Execute is only logged through Save_Msg under this method's name.
            ' _MsgError is set only on the exception path below.
            If oQr.Execute Then
                Return True
            Else
                Save_Msg(Me, oQr.MSG_Error, "CopiarProveedores_Agencia")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for the article's supplier rows, including Prov_Principal. Every source row
    ''' keeps its principal flag, so the new article gets the same principal supplier as the source.
    ''' </summary>
    Private Function CopiarProveedores(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim oQr As New TInsert(_Transaccion.Conexion)
            With oQr
                .Table = "Articulo_x_Proveedor"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Prov_Id", New TField("A", "Prov_Id"))
                .Into("Prov_Parte", New TField("A", "Prov_Parte"))
                .Into("Prov_Principal", New TField("A", "Prov_Principal"))
                .Into("Prov_costo", New TField("A", "Prov_costo"))
                .Into("Prov_Desc_Financiero", New TField("A", "Prov_Desc_Financiero"))
                .Into("Prov_Desc_Comercial", New TField("A", "Prov_Desc_Comercial"))
                .Into("Prov_Disponible", New TField("A", "Prov_Disponible"))
                .Into("Prov_Factor_Empaque", New TField("A", "Prov_Factor_Empaque"))
                .Into("Prov_Impuesto_Especifico", New TField("A", "Prov_Impuesto_Especifico"))
                .Into("Prov_Monto_Estiba", New TField("A", "Prov_Monto_Estiba"))
                .Into("Prov_Bonificacion_Monto", New TField("A", "Prov_Bonificacion_Monto"))
                .Into("Prov_Precio_Maximo", New TField("A", "Prov_Precio_Maximo"))
                .Into("Prov_Fec_Actualizacion", New TValue(Now))
                .From(New TFrom("Articulo_x_Proveedor", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' Success means Execute returned True. When the source article has no supplier rows,
            ' the select feeds nothing into the insert.
            If oQr.Execute Then
                Return True
            Else
                Save_Msg(Me, oQr.MSG_Error, "CopiarProveedores")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the composition rows: each Primario_Id with its Composicion_Cantidad becomes a
    ''' component of the new article with the same quantity. No date column is written here.
    ''' </summary>
    Private Function CopiarComposicion(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim oQr As New TInsert(_Transaccion.Conexion)
            With oQr
                .Table = "Articulo_Composicion"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Primario_Id", New TField("A", "Primario_Id"))
                .Into("Composicion_Cantidad", New TField("A", "Composicion_Cantidad"))
                .From(New TFrom("Articulo_Composicion", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            If oQr.Execute Then
                Return True
            Else
                Save_Msg(Me, oQr.MSG_Error, "CopiarComposicion")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies every tax assigned to the source article, with its Impuesto_Monto, onto the new
    ''' article, stamping Impuesto_Fec_Actualizacion with Now.
    ''' </summary>
    Private Function CopiarImpuestos(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim oQr As New TInsert(_Transaccion.Conexion)
            With oQr
                .Table = "Impuesto_Articulo"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Impuesto_Id", New TField("A", "Impuesto_Id"))
                .Into("Impuesto_Monto", New TField("A", "Impuesto_Monto"))
                .Into("Impuesto_Fec_Actualizacion", New TValue(Now))
                .From(New TFrom("Impuesto_Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' As in the other copy routines, an Execute failure is logged under this method's name
            ' but does not change _MsgError.
            If oQr.Execute Then
                Return True
            Else
                Save_Msg(Me, oQr.MSG_Error, "CopiarImpuestos")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the source article's suggested substitutes (Sustituto_Id) to the new article, so the
    ''' new one points at the same substitutes.
    ''' </summary>
    Private Function CopiarSugeridos(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim oQr As New TInsert(_Transaccion.Conexion)
            With oQr
                .Table = "Articulo_Sugerido"
                .Into("Emp_Id", New TField("A", "Emp_Id"))
                .Into("Articulo_Id", New TValue(pNuevo_Art_Id))
                .Into("Sustituto_Id", New TField("A", "Sustituto_Id"))
                ' In this table the timestamp column is Articulo_Fec_Actualizacion, and it
                ' receives Now rather than the source row's value.
                .Into("Articulo_Fec_Actualizacion", New TValue(Now))
                .From(New TFrom("Articulo_Sugerido", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            If oQr.Execute Then
                Return True
            Else
                ' The log entry for an Execute failure here is tagged "Insert", not with the
                ' method name as in the other routines.
                Save_Msg(Me, oQr.MSG_Error, "Insert")
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source and copied to _MsgError, and False is returned
            ' without any rollback here.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
