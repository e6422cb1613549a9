' These routines rewrite a stored exterior order inside the caller's transaction, all on
' _Transaccion.Conexion. Modificar_Encabezado reads the first row of the "Encabezado" table in
' _Data, copies its key columns into _Cols, loads company currency settings and updates the header
' row. The delete helpers and the next-line lookup all filter on whatever _Cols holds at call
' time. The Modificar_* methods for taxes, discounts and detail each delete every child row for
' the order and then reinsert. Each failure is logged through Save_Msg, copied into _MsgError and
' reported by returning False (or "" / 1), so callers check results rather than catch exceptions.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BaseDatosComunicacion
Imports WELVAVEX.BaseDatosSeguridad
Imports Welvavex.Parametros
Imports WELVAVEX.Mensajes

Partial Public Class TOrdenExterior
    Inherits TManagerTable

#Region " Procedimientos Privados "
#Region "Insert"
#Region "Insert"

#End Region

#End Region

#Region "Update"
#Region "Update"

#End Region



#End Region

#Region "Delete"
#Region "Delete"

#End Region




#End Region

#Region "Metodos Personalizados"
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim Nuevo As New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
            Dim Drow As DataRow
            Dim ActualizaEncabezado As TUpdate
            ' Only row 0 is read, so extra header rows are ignored. An empty table throws here,
            ' which the Catch turns into a logged False.
            Drow = _Data.Tables("Encabezado").Rows(0)
            ' The keys go into _Cols before anything else because Cargar_Moneda and the WHERE
            ' clauses below read them from there rather than from Drow.
            _Cols.Emp_Id = Drow.Item("Emp_Id")
            _Cols.Suc_Id = Drow.Item("Suc_Id")
            _Cols.Bodega_Id = Drow.Item("Bodega_Id")
            _Cols.Orden_Id = Drow.Item("Orden_Id")

            ' Cargar_Moneda has to run before the update is built, because Orden_Costo_Neto_Dolar
            ' below needs the _ParamEmpresa and _Moneda_Tipo_Cambio it sets. If it fails, it has
            ' already recorded the message.
            If Not Cargar_Moneda() Then
                Return False
            End If

            ActualizaEncabezado = New TUpdate(_Transaccion.Conexion)
            With ActualizaEncabezado
                .Table = "Orden_Exterior_Encabezado"
                ' Bodega_Id is written as a value but is not part of the WHERE filter, so the
                ' warehouse on an existing order can change through this update.
                .SetValue("Bodega_Id", New TValue(Drow!Bodega_Id))
                .SetValue("Aduana_Id", New TValue(Drow!Aduana_Id))
                .SetValue("Incoterm_Id", New TValue(Drow!Incoterm_Id))
                .SetValue("Moneda_Id", New TValue(Drow!Moneda_Id))
                .SetValue("Pais_Id", New TValue(Drow!Pais_Id))
                .SetValue("Transporte_Id", New TValue(Drow!Transporte_Id))
                .SetValue("Orden_Fecha_Entrega", New TValue(Drow!Fecha_Entrega))
                .SetValue("Orden_Descuento_Global", New TValue(Drow!Descuento_Global))
                .SetValue("Orden_Costo_Bruto", New TValue(Drow!Costo_Bruto))
                .SetValue("Orden_Descuento", New TValue(Drow!Descuento))
                .SetValue("Orden_Impuesto", New TValue(Drow!Impuesto))
                .SetValue("Orden_Costo_Neto", New TValue(Drow!Costo_Neto))
                .SetValue("Orden_Estado", New TValue(Drow!Estado))
                .SetValue("Orden_Consignacion", New TValue(Drow!Consignacion))
                .SetValue("Orden_Fecha_Crea", New TValue(Drow!Fecha_Crea))
                .SetValue("Orden_Fecha_Confirmacion", New TValue(Drow!Fecha_Confirmacion))
                .SetValue("Orden_Fecha_Embarque", New TValue(Drow!Fecha_Embarque))
                .SetValue("Orden_Fecha_Arribo", New TValue(Drow!Fecha_Arribo))
                .SetValue("Orden_Tipo_Transito", New TValue(Drow!Tipo_Transito))
                .SetValue("Orden_Comentario", New TValue(Drow!Comentario))
                ' A creator id of 0 or less leaves Orden_Usuario_Crea out of the SET list, so the
                ' stored creator is kept instead of being overwritten.
                If (Drow!Usuario_Crea > 0) Then
                    .SetValue("Orden_Usuario_Crea", New TValue(Drow!Usuario_Crea))
                End If
                .SetValue("Orden_Fecha_Aplica", New TValue(Drow!Fecha_Aplica))
                .SetValue("Orden_Usuario_Aplica", New TValue(Drow!Usuario_Aplica))
                .SetValue("Orden_Fecha_Anula", New TValue(Drow!Fecha_Anula))
                .SetValue("Orden_Usuario_Anula", New TValue(Drow!Usuario_Anula))
                .SetValue("Orden_Fecha_Fiscal", New TValue(Drow!Fecha_Fiscal))
                .SetValue("Orden_Usuario_Fiscal", New TValue(Drow!Usuario_Fiscal))
                ' The dollar net cost is derived here, not taken from the row. Aplica_Cambio
                ' receives the company, the local and dollar currency ids from _ParamEmpresa, the
                ' literal 1, the Monto rate loaded by Cargar_Moneda, and Costo_Neto.
                .SetValue("Orden_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, Drow!Costo_Neto)))
                ' The three filters pin the update to a single order, keyed by company, branch and
                ' order id.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                If .Execute Then
                    ' Assigning to the function name instead of returning leaves the With and Try
                    ' blocks normally, so True is the result.
                    Modificar_Encabezado = True
                Else
                    Save_Msg(Me, ActualizaEncabezado.MSG_Error, "Modificar_Encabezado")
                    _MsgError = ActualizaEncabezado.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The taxes are replaced as a whole. If the delete fails, Insertar_Impuestos is never called,
    ''' and the result is whatever the insert returns.
    ''' </summary>
    Private Function Modificar_Impuestos() As Boolean
        Try

            If Borrar_Impuestos() Then
                Return Insertar_Impuestos()
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every tax row of the order is removed, whatever line it belongs to, so the later insert has
    ''' to rebuild the full set.
    ''' </summary>
    Private Function Borrar_Impuestos() As Boolean
        Try
            Dim Borrar As New TDelete(_Transaccion.Conexion)
            With Borrar
                .Table = "Orden_Exterior_Detalle_Imp"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                If .Execute Then
                    Borrar_Impuestos = True
                Else
                    Save_Msg(Me, Borrar.MSG_Error, "Borrar_Impuestos")
                    _MsgError = Borrar.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This follows the same delete-then-reinsert pattern as the taxes, for discount rows.
    ''' </summary>
    Private Function Modificar_Descuentos() As Boolean
        Try

            If Borrar_Descuentos() Then
                Return Insertar_Descuentos()
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The flag is not used here; it is passed straight to Insertar_Detalle after all detail lines
    ''' of the order are deleted.
    ''' </summary>
    Private Function Modificar_Detalle(ByVal pCambiar_Transitos As Boolean) As Boolean
        Try

            If Borrar_Detalle() Then
                Return Insertar_Detalle(pCambiar_Transitos)
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The method queues one negative transit movement for a detail row, sized by the quantity not
    ''' yet fiscalized. For example, Detalle_Cantidad 10 with Detalle_Cantidad_Fiscal 4 inserts a
    ''' Cola_Cantidad of -6. Warehouse and order come from _Cols, the article from pDr.
    ''' </summary>
    Private Function Cambiar_Transitos(ByVal pDr As DataRow) As Boolean
        Try
            Dim Tran As New TInsert(_Transaccion.Conexion)
            With Tran
                .Table = "Inv_Cola_Transito"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                .Into("Articulo_Id", New TValue(pDr("Articulo_Id")))
                ' The queue date is the local machine's clock at insert time, not any date from
                ' the order.
                .Into("Cola_Fecha", New TValue(Now))
                .Into("Cola_Cantidad", New TValue(-1 * (pDr("Detalle_Cantidad") - pDr("Detalle_Cantidad_Fiscal"))))
                ' "OAF" plus the order id tie the queued movement back to this document.
                .Into("Documento_Tipo", New TValue("OAF"))
                .Into("Documento_Id", New TValue(_Cols.Orden_Id))

                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, Tran.MSG_Error, "Cambiar_Transitos")
                    _MsgError = Tran.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function Borrar_Descuentos() As Boolean
        Try
            Dim Borrar As New TDelete(_Transaccion.Conexion)
            With Borrar
                ' This deletes all discount rows for the order key, with the same filters as the
                ' tax and detail deletes.
                .Table = "orden_Exterior_detalle_Desc"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                If .Execute Then
                    Borrar_Descuentos = True
                Else
                    Save_Msg(Me, Borrar.MSG_Error, "Borrar_Descuentos")
                    _MsgError = Borrar.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Detail lines are removed before Insertar_Detalle runs, so new Detalle_Id values from
    ''' SiguienteRegDetalle start counting again from the rows that the insert writes.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim Borrar As New TDelete(_Transaccion.Conexion)
            With Borrar
                .Table = "Orden_Exterior_Detalle"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                If .Execute Then
                    Borrar_Detalle = True
                Else
                    Save_Msg(Me, Borrar.MSG_Error, "Borrar_Detalle")
                    _MsgError = Borrar.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Function SiguienteRegDetalle() As Long
        Dim Max As New TQuery(_Transaccion.Conexion)
        With Max
            .Selected(New TMax(New TField("A", "Detalle_Id"), "Maximo"))
            .From(New TFrom("Orden_Exterior_Detalle", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If .Open Then
                If IsDBNull(Max.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return Max.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Return 1
            End If
        End With
    End Function
    Private Function Cargar_Moneda() As Boolean
        ' No Try here. Exceptions propagate to the caller, which for Modificar_Encabezado means
        ' its Catch handles them.
        Dim Emp As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
        ' _ParamEmpresa is only replaced when Load succeeds; otherwise the error is recorded
        ' and False is returned.
        If Emp.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = Emp.Param
        Else
            _MsgError = "No se pudieron cargar los parametros de la empresa " & _Cols.Emp_Id.ToString()
            Save_Msg(Me, _MsgError, "Cargar_Moneda")
            Return False
        End If
        ' A new rate object replaces any earlier one. It is loaded for the company, the current
        ' moment and the dollar currency, and the method then returns True.
        _Moneda_Tipo_Cambio = New WELVAVEX.Catalogos.TMonedaCambio(_Transaccion.Conexion)
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
        Return True
    End Function
    ''' <summary>
    ''' The method returns the stored Orden_Estado for the order in _Cols. An order that is not
    ''' found, a query that fails and an exception all return "", so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Private Function ValidaEstado_Orden() As String
        Try
            Dim Y As New TQuery(_Transaccion.Conexion)
            With Y
                .Selected(New TField("A", "Orden_Estado"))
                .From(New TFrom("Orden_Exterior_Encabezado", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Only the first matching row's state is returned; the key filters are
                        ' expected to match at most one header.
                        Return .Data.Rows(0).Item("Orden_Estado")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

#End Region
#End Region
End Class
