' Copies an order's child rows (line-item taxes, payments, services, service taxes and delivery
' locations) from in-memory DataTables into their database tables, and looks up the sale taxes for
' an article at a branch. Every writer and the lookup use the connection of the shared
' _Transaccion. Each writer loops over its DataTable, reuses one builder that it clears per row,
' and maps source columns to destination fields. On the first failed Execute, each insert-only
' writer throws, and its Catch returns False with _MsgError prefixed by the child name. This code
' does not itself remove rows written before that failure.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports System

Partial Public Class TExpOrden
    Inherits TManagerTable
    '***** Variables


    Private Function Insertar_Detalle_Impuesto() As Boolean
        ' Inserts one Exp_SubOrden_Detalle_Impuesto_Par row per _Impuesto row; an empty table
        ' inserts nothing and still returns True.
        Try
            Dim LD_Insert_Impuesto As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            For Each row As DataRow In _Impuesto.Rows
                With LD_Insert_Impuesto
                    ' The builder is shared by all rows, so it is cleared before each row's fields
                    ' are added.
                    .Clear()
                    .Table = "Exp_SubOrden_Detalle_Impuesto_Par"
                    .Into("Emp_Id", New TValue(row("Emp_Id")))
                    .Into("Suc_Id", New TValue(row("Suc_Id")))
                    .Into("Orden_Id", New TValue(row("Orden_Id")))
                    .Into("CC_Id", New TValue(row("CC_Id")))
                    .Into("Articulo_Id", New TValue(row("Articulo_Id")))
                    .Into("Impuesto_Id", New TValue(row("Impuesto_Id")))
                    .Into("Impuesto_Porc", New TValue(row("Impuesto_Porc")))
                    ' Source and destination names differ here (Cantidad goes to
                    ' Impuesto_Cantidad), so renaming a DataTable column means editing this
                    ' mapping, not just the table.
                    .Into("Impuesto_Cantidad", New TValue(row("Cantidad")))
                    .Into("Impuesto_Precio", New TValue(row("Impuesto_Precio")))
                    .Into("Impuesto_Porc_Original", New TValue(row("Impuesto_Porc_Original")))
                    If .Execute() = False Then
                        ' Throwing stops the loop at the first rejected row and sends the
                        ' builder's message to the Catch, which adds the "Impuesto " prefix.
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next

            Return True
        Catch ex As Exception
            Me._MsgError = "Impuesto " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every _Pago row to Exp_Orden_Pago_Par, with the same stop-at-first-failure handling
    ''' as the tax writer.
    ''' </summary>
    Private Function Insertar_Forma_Pago() As Boolean
        Try
            Dim LD_Insert_Pago As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            For Each row As DataRow In Me._Pago.Rows
                With LD_Insert_Pago
                    .Clear()
                    .Table = "Exp_Orden_Pago_Par"
                    .Into("Emp_Id", New TValue(row("Emp_Id")))
                    .Into("CC_Id", New TValue(row("CC_Id")))
                    .Into("Orden_Id", New TValue(row("Orden_Id")))
                    .Into("Tipo_Id", New TValue(row("Tipo_Id")))
                    .Into("Pago_Id", New TValue(row("Pago_Id")))
                    .Into("Suc_Id", New TValue(row("Suc_Id")))
                    ' Several payment columns are renamed on the way: Fecha, Numero, Descripcion,
                    ' Aprobacion, Total, Total_Moneda and Total_TC each gain a Pago_ prefix in the
                    ' table, and Total_TC goes to Pago_Total_Tipo_Cambio.
                    .Into("Pago_Fecha", New TValue(row("Fecha")))
                    .Into("Pago_Numero", New TValue(row("Numero")))
                    .Into("Pago_Descripcion", New TValue(row("Descripcion")))
                    .Into("Pago_Aprovacion", New TValue(row("Aprobacion")))
                    .Into("Moneda_Id", New TValue(row("Moneda_Id")))
                    ' MonederoTarj_Id is not read from the row; every payment gets the constant
                    ' string "0".
                    .Into("MonederoTarj_Id", New TValue("0"))
                    .Into("Tarjeta_Id", New TValue(row("Tarjeta_Id")))
                    .Into("Pago_Total", New TValue(row("Total")))
                    .Into("Pago_Total_Moneda", New TValue(row("Total_Moneda")))
                    .Into("Pago_Total_Tipo_Cambio", New TValue(row("Total_TC")))
                    If .Execute() = False Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next

            Return True
        Catch ex As Exception
            ' The "Pago " prefix tells the caller which child table failed, since all writers
            ' share _MsgError.
            Me._MsgError = "Pago " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every _Servicio row to Exp_Orden_Servicio_Par, mapping Monto, Impuesto and Total to
    ''' Servicio_-prefixed fields.
    ''' </summary>
    Private Function Insertar_Servicio() As Boolean
        Try
            Dim LD_Insert_Serv As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            For Each row As DataRow In Me._Servicio.Rows
                With LD_Insert_Serv
                    .Clear()
                    .Table = "Exp_Orden_Servicio_Par"
                    .Into("Emp_Id", New TValue(row("Emp_Id")))
                    .Into("CC_Id", New TValue(row("CC_Id")))
                    .Into("Orden_Id", New TValue(row("Orden_Id")))
                    .Into("Servicio_id", New TValue(row("Servicio_Id")))
                    .Into("Servicio_Monto", New TValue(row("Monto")))
                    .Into("Servicio_Impuesto", New TValue(row("Impuesto")))
                    .Into("Servicio_Total", New TValue(row("Total")))
                    If .Execute() = False Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            ' An empty _Servicio table never reaches this path; it returns True.
            Me._MsgError = "Servicio " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the taxes of each service from _Servicio_Impuesto; the source columns Porc and Monto
    ''' become Impuesto_Porc and Impuesto_Monto.
    ''' </summary>
    Private Function Insertar_Servicio_Impuesto() As Boolean
        Try
            Dim LD_Insert_Serv_I As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            For Each row As DataRow In Me._Servicio_Impuesto.Rows
                With LD_Insert_Serv_I
                    .Clear()
                    .Table = "Exp_Orden_Servicio_Impuesto_Par"
                    .Into("Emp_Id", New TValue(row("Emp_Id")))
                    .Into("CC_Id", New TValue(row("CC_Id")))
                    .Into("Orden_Id", New TValue(row("Orden_Id")))
                    .Into("Servicio_Id", New TValue(row("Servicio_Id")))
                    .Into("Impuesto_Id", New TValue(row("Impuesto_Id")))
                    .Into("Impuesto_Porc", New TValue(row("Porc")))
                    .Into("Impuesto_Monto", New TValue(row("Monto")))
                    If .Execute() = False Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            Me._MsgError = "Servicio_Impuesto " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts each _ExpUbicacion row into Exp_Ubicacion: it first tries an UPDATE keyed by Emp_Id
    ''' and Ubicacion_Id, and inserts only when that update matched no row.
    ''' </summary>
    Private Function Insertar_Ubicacion() As Boolean

        Try
            Dim LD_Insert_Ubicacion As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim LD_update_Ubicacacion As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            For Each row As DataRow In Me._ExpUbicacion.Rows
                ' Both builders are reused across rows, so each is cleared right before it is
                ' refilled.
                LD_update_Ubicacacion.Clear()
                With LD_update_Ubicacacion
                    .Table = "Exp_Ubicacion"
                    .SetValue("Ubicacion_Nombre", New TValue(row("Nombre")))
                    .SetValue("Ubicacion_Localidad", New TValue(row("Localidad")))
                    .SetValue("Ubicacion_Num_Localidad", New TValue(row("Num_Localidad")))
                    .SetValue("Nivel1_Id", New TValue(row("Nivel1_Id")))
                    .SetValue("Nivel2_Id", New TValue(row("Nivel2_Id")))
                    .SetValue("Nivel3_Id", New TValue(row("Nivel3_Id")))
                    .SetValue("Nivel4_Id", New TValue(row("Nivel4_Id")))
                    .SetValue("Ubicacion_Barrio", New TValue(row("Barrio")))
                    .SetValue("Color_Id", New TValue(row("Color_Id")))
                    .SetValue("Ubicacion_Lado", New TValue(row("Lado")))
                    .SetValue("Ubicacion_Senas", New TValue(row("Senas")))
                    .SetValue("CC_Id", New TValue(row("CC_Id")))
                    .SetValue("Zona_Id", New TValue(row("Zona_Id")))
                    .SetValue("Ubicacion_Observaciones", New TValue(row("Observaciones")))
                    .SetValue("Ubicacion_Ultima_Orden", New TValue(row("Fec_Ultima_Orden")))

                    ' These two conditions are the location's key; the INSERT below writes the
                    ' same two values, so a row that updates nothing is added under exactly that
                    ' key.
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(row("Emp_Id")))
                    .Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(row("Ubicacion_Id")))
                    'Actualiza la tabla
                    If .Execute Then
                        ' Zero affected rows means no stored location matched. Only this insert
                        ' sets Ubicacion_Ecommerce to True; the UPDATE never writes that field, so
                        ' a location that already exists keeps its stored value.
                        If .RowAfected = 0 Then 'Insertamos el registro
                            LD_Insert_Ubicacion.Clear()
                            With LD_Insert_Ubicacion
                                .Table = "Exp_Ubicacion"
                                .Into("Emp_Id", New TValue(row("Emp_Id")))
                                .Into("Ubicacion_Id", New TValue(row("Ubicacion_Id")))
                                .Into("Ubicacion_Nombre", New TValue(row("Nombre")))
                                .Into("Ubicacion_Localidad", New TValue(row("Localidad")))
                                .Into("Ubicacion_Num_Localidad", New TValue(row("Num_Localidad")))
                                .Into("Nivel1_Id", New TValue(row("Nivel1_Id")))
                                .Into("Nivel2_Id", New TValue(row("Nivel2_Id")))
                                .Into("Nivel3_Id", New TValue(row("Nivel3_Id")))
                                .Into("Nivel4_Id", New TValue(row("Nivel4_Id")))
                                .Into("Ubicacion_Barrio", New TValue(row("Barrio")))
                                .Into("Color_Id", New TValue(row("Color_Id")))
                                .Into("Ubicacion_Lado", New TValue(row("Lado")))
                                .Into("Ubicacion_Senas", New TValue(row("Senas")))
                                .Into("CC_Id", New TValue(row("CC_Id")))
                                .Into("Zona_Id", New TValue(row("Zona_Id")))
                                .Into("Ubicacion_Observaciones", New TValue(row("Observaciones")))
                                .Into("Ubicacion_Ultima_Orden", New TValue(row("Fec_Ultima_Orden")))
                                .Into("Ubicacion_Ecommerce", New TValue(True))
                                ' A failed insert throws, so its message reaches the Catch and
                                ' gains the "Ubicacion " prefix.
                                If .Execute = False Then
                                    Throw New Exception(.MSG_Error)
                                End If

                            End With
                        End If
                        ' After a successful update, or an update followed by an insert, control
                        ' moves straight to the next row.
                        Continue For
                    Else
                        ' A failed UPDATE takes a different path from every other failure here: it
                        ' is logged through Save_Msg, and _MsgError gets the raw message without
                        ' the prefix. The method returns at once rather than going through the
                        ' Catch.
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, LD_update_Ubicacacion.MSG_Error, "Update")
                        Me._MsgError = LD_update_Ubicacacion.MSG_Error
                        Return False
                    End If
                End With

            Next
            Return True
        Catch ex As Exception
            Me._MsgError = "Ubicacion " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the sale taxes that apply to one article at one branch, as a table named Impuestos
    ''' with Impuesto_Id from the article table and Impuesto_Porcentaje from the branch table.
    ''' </summary>
    Protected Function Determina_Impuestos(pEmp_id As Integer, pSuc_id As Integer, pArt_id As String) As DataTable
        Dim LD_Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        Call LD_Query.Selected(New TField("A", "Impuesto_Id"))
        Call LD_Query.Selected(New TField("B", "Impuesto_Porcentaje"))

        ' Listing both tables in From, with no explicit join, makes the field-to-field Where
        ' clauses below act as the join.
        Call LD_Query.From(New TFrom("Impuesto_Articulo", "A", True))
        Call LD_Query.From(New TFrom("Impuesto_Sucursal", "B", True))

        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_id))
        ' Rows with Impuesto_Id of zero or less are excluded, so only real tax ids come back.
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Mayor, New WELVAVEX.AccesoDatos.TValue(0))
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArt_id))

        ' Comparing against a TField instead of a TValue makes this a column-to-column join
        ' condition; together with the Impuesto_id comparison, it pairs each article tax with the
        ' same tax's branch setting.
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pSuc_id))
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id"))
        ' Only branch taxes flagged with Impuesto_Aplica_Venta equal to 1 are returned; a tax
        ' assigned to the article but not enabled for sale at this branch is dropped.
        Call LD_Query.Where(New WELVAVEX.AccesoDatos.TField("B", "Impuesto_Aplica_Venta"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))

        ' AndAlso means RowCount is read only after Open has succeeded.
        If LD_Query.Open AndAlso LD_Query.RowCount > 0 Then
            LD_Query.Data.TableName = "Impuestos"
            Return LD_Query.Data
        End If

        ' Nothing is returned both when the query fails and when the article has no applicable
        ' taxes, so callers cannot tell these apart and must check for Nothing before using the
        ' result.
        Return Nothing
    End Function

End Class
