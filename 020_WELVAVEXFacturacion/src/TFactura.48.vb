' Settles a batch of delivery orders from the DetalleOrden table of _Data inside one transaction
' on _Transaccion. Express_Liquidar_Orden opens the transaction and first calls
' Actualizar_Fecha_Ruta_Promedio, which spreads estimated route times evenly over the batch. It
' then checks each order, passes it to Express_Pasa_Orden_Estado_Liquidado and
' Express_Pasa_Orden_Historia_Cola, and releases the previous driver once that driver has no
' orders left in status R. Errors travel through _MsgError or exceptions, and any failure rolls
' back the whole batch.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TFactura : Inherits TManagerTable

#Region "Recepcion de Ordenes"

    ''' <summary>
    ''' Finds the earliest route time among the driver's orders in status R whose
    ''' Orden_Fec_Ruta_Prom still equals 19000101. It divides the seconds elapsed since then by the
    ''' order count plus one and writes successive timestamps onto the batch. It returns True when
    ''' no start time exists and False with _MsgError set on any failure.
    ''' </summary>
    Private Function Actualizar_Fecha_Ruta_Promedio() As Boolean
        Try
            Dim QConsulta As TQuery = New TQuery(_Transaccion.Conexion)
            ' The first detail row supplies company, cost center and driver for the search, so
            ' every row in the batch is assumed to share them. An empty table makes Rows(0) throw,
            ' which the Catch turns into False.
            Dim Orden_remi As DataRow = _Data.Tables("DetalleOrden").Rows(0)
            Dim Update_Caja As New TUpdate(_Transaccion.Conexion)
            Dim Hora_Inicio As Date = Now
            Dim Hora_Fin As Date = Now
            ' Example: with 3 orders the divisor is 4, so 4000 elapsed seconds give 1000-second
            ' steps and the orders get start+1000, start+2000 and start+3000.
            Dim cantidad_ordenes = _Data.Tables(0).Rows.Count + 1 'la posición 1 corresponde a la ubicacion
            Dim Segundos_Totales As Double = 0
            Dim Segundos_Promedio As Double = 0
            Dim Hora_Evaluar As Date = Now

            ' The _Par table is searched first, and the same query runs against
            ' Exp_Orden_Encabezado only when the first returns no rows.
            QConsulta.Selected(New TMin(New TField("Orden_Fec_Ruta"), "Fecha_Ruta"))
            QConsulta.From(New TFrom("Exp_Orden_Encabezado_Par", True))
            QConsulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("Emp_Id")))
            QConsulta.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("CC_Id")))
            QConsulta.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("Repartidor_Id")))
            QConsulta.Where(New TField("Estatus_Id"), OperadoresFiltros.Igual, New TValue("R"))
            QConsulta.Where(New TField("Orden_Fec_Ruta_Prom"), OperadoresFiltros.Igual, New TValue("19000101"))

            If Not QConsulta.Open Then Throw New Exception(QConsulta.MSG_Error)

            If QConsulta.RowCount = 0 Then
                QConsulta.Clear()

                QConsulta.Selected(New TMin(New TField("Orden_Fec_Ruta"), "Fecha_Ruta"))
                QConsulta.From(New TFrom("Exp_Orden_Encabezado", True))
                QConsulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("Emp_Id")))
                QConsulta.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("CC_Id")))
                QConsulta.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(Orden_remi("Repartidor_Id")))
                QConsulta.Where(New TField("Estatus_Id"), OperadoresFiltros.Igual, New TValue("R"))
                QConsulta.Where(New TField("Orden_Fec_Ruta_Prom"), OperadoresFiltros.Igual, New TValue("19000101"))

                If Not QConsulta.Open Then Throw New Exception(QConsulta.MSG_Error)
            End If

            ' A NULL minimum means no matching order is still pending, so the method succeeds
            ' without writing anything.
            If QConsulta.RowCount > 0 Then
                If IsDBNull(QConsulta.Data.Rows(0)("Fecha_Ruta")) Then Return True
            End If

            ' Hora_Fin was captured when the method started, so the span runs from the earliest
            ' route time to that moment.
            Hora_Inicio = CDate(QConsulta.Data.Rows(0)("Fecha_Ruta"))
            Segundos_Totales = (Hora_Fin - Hora_Inicio).TotalSeconds
            Segundos_Promedio = Segundos_Totales / cantidad_ordenes
            Hora_Evaluar = Hora_Inicio

            ' Each update also requires Orden_Fec_Ruta_Prom to equal 19000101, so an order that
            ' already has an averaged time keeps it. Hora_Evaluar still advances for that order,
            ' which keeps the later orders' slots unchanged.
            For Each FT As DataRow In _Data.Tables("DetalleOrden").Rows
                Hora_Evaluar = Hora_Evaluar.AddSeconds(Segundos_Promedio)
                Update_Caja.Clear()
                Update_Caja.Table = "Exp_Orden_Encabezado_Par"
                Update_Caja.SetValue("Orden_Fec_Ruta_Prom", New TValue(Hora_Evaluar))
                Update_Caja.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                Update_Caja.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                Update_Caja.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(FT("Orden_Id")))
                Update_Caja.Where(New TField("Orden_Fec_Ruta_Prom"), OperadoresFiltros.Igual, New TValue("19000101"))
                If Not Update_Caja.Execute Then Throw New Exception(Update_Caja.MSG_Error)
                ' No affected row in the _Par table means the order lives in the base table, so
                ' the same update is repeated there.
                If Update_Caja.RowAfected = 0 Then
                    Update_Caja.Clear()
                    Update_Caja.Table = "Exp_Orden_Encabezado"
                    Update_Caja.SetValue("Orden_Fec_Ruta_Prom", New TValue(Hora_Evaluar))
                    Update_Caja.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                    Update_Caja.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                    Update_Caja.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(FT("Orden_Id")))
                    Update_Caja.Where(New TField("Orden_Fec_Ruta_Prom"), OperadoresFiltros.Igual, New TValue("19000101"))
                    If Not Update_Caja.Execute Then Throw New Exception(Update_Caja.MSG_Error)
                End If
            Next

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string on success, or the error message after rolling back every change
    ''' made in this call.
    ''' </summary>
    Public Function Express_Liquidar_Orden() As String

        Try
            _Transaccion.BeginTransaction()
            Dim QConsulta As TQuery = New TQuery(_Transaccion.Conexion)
            Dim Update_Caja As New TUpdate(_Transaccion.Conexion)
            Dim Repartidor_anterior As Integer = 0
            Dim Estado_Orden As Boolean = False

            ' The averaging runs inside the transaction already opened, so its timestamps are also
            ' undone if any later order fails.
            If Not Actualizar_Fecha_Ruta_Promedio() Then Throw New Exception(_MsgError)

            For Each FT As DataRow In _Data.Tables("DetalleOrden").Rows
                QConsulta.Clear()
                QConsulta.Selected(New TField("Ubicacion_Id"))
                QConsulta.Selected(New TField("Repartidor_Id"))
                QConsulta.Selected(New TField("Estatus_Id"))
                QConsulta.Selected(New TField("Orden_Liquidada"))
                QConsulta.From(New TFrom("Exp_Orden_Encabezado_Par", True))
                QConsulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                QConsulta.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                QConsulta.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(FT("Orden_Id")))

                If QConsulta.Open Then
                    If QConsulta.RowCount > 0 Then

                        ' Both values are converted directly, so a NULL in Repartidor_Id or
                        ' Orden_Liquidada raises an exception and aborts the batch.
                        Repartidor_anterior = QConsulta.Data.Rows(0)("Repartidor_Id")
                        Estado_Orden = QConsulta.Data.Rows(0)("Orden_Liquidada")

                        ' A single order that is already settled rejects the whole batch, not just
                        ' that order.
                        If Estado_Orden Then Throw New Exception(String.Format("La Orden con número {0}, ya se encuentra liquidada, favor validar.", FT("Orden_Id")))

                        If Not Express_Pasa_Orden_Estado_Liquidado(FT("Emp_Id"), FT("CC_Id"), FT("Orden_Id"), QConsulta.Data.Rows(0)("Ubicacion_Id"), QConsulta.Data.Rows(0)("Estatus_Id"), FT("Orden_Usuario_Liquida")) Then Throw New Exception(_MsgError)

                        ' Only when the order's stored driver equals the driver in the detail row
                        ' is the averaged route time overwritten. The new value is the row's own
                        ' Orden_Fec_Terminada, passed as a column rather than a literal.
                        If Repartidor_anterior = FT("Repartidor_Id") Then
                            Update_Caja.Clear()
                            Update_Caja.Table = "Exp_Orden_Encabezado_Par"
                            Update_Caja.SetValue("Orden_Fec_Ruta_Prom", New TField("Orden_Fec_Terminada"))
                            Update_Caja.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                            Update_Caja.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                            Update_Caja.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(FT("Orden_Id")))
                            If Not Update_Caja.Execute Then Throw New Exception(Update_Caja.MSG_Error)
                        End If

                        ' This runs for every order found, whether or not the driver matched
                        ' above.
                        If Not Express_Pasa_Orden_Historia_Cola(FT("Emp_Id"), FT("CC_Id"), FT("Orden_Id"), FT("Orden_Usuario_Liquida")) Then Throw New Exception(_MsgError)

                        ' Driver 0 has no availability record to update, so the loop jumps
                        ' straight to the next order.
                        If Repartidor_anterior = 0 Then GoTo Siguiente_PT 'solo se puede presentar esta condicion cuando la orden sale ruta desde el punto de remision
                        ' Reuses QConsulta after clearing it, to count the previous driver's
                        ' orders still in status R once this one has been processed.
                        QConsulta.Clear()
                        QConsulta.Selected(New TField("Repartidor_Id"))
                        QConsulta.From(New TFrom("Exp_Orden_Encabezado_Par", True))
                        QConsulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                        QConsulta.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                        QConsulta.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(Repartidor_anterior))
                        QConsulta.Where(New TField("Estatus_Id"), OperadoresFiltros.Igual, New TValue("R"))

                        If QConsulta.Open Then
                            ' With no orders left on route the driver is set to status D, and both
                            ' timestamps take the server's getdate() rather than the client clock.
                            If QConsulta.RowCount = 0 Then
                                Update_Caja.Clear()
                                Update_Caja.Table = "Exp_Repartidor"
                                Update_Caja.SetValue("Repartidor_Estatus", New TValue("D"))
                                Update_Caja.SetValue("Repartidor_Fec_Actualizacion", New TField("getdate()"))
                                Update_Caja.SetValue("Repartidor_Ultima_Orden", New TField("getdate()"))
                                Update_Caja.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(FT("Emp_Id")))
                                Update_Caja.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(FT("CC_Id")))
                                Update_Caja.Where(New TField("Repartidor_Id"), OperadoresFiltros.Igual, New TValue(Repartidor_anterior))
                                If Not Update_Caja.Execute Then Throw New Exception(Update_Caja.MSG_Error)
                            End If
                        Else
                            Throw New Exception(QConsulta.MSG_Error)
                        End If
                    Else
                        ' An order missing from Exp_Orden_Encabezado_Par aborts the batch. The
                        ' averaging step may have fallen back to the base table, but this lookup
                        ' does not.
                        Throw New Exception("No se encontró la orden")
                    End If
                Else
                    Throw New Exception(QConsulta.MSG_Error)
                End If
Siguiente_PT:
            Next

            ' Commit is reached only after every detail row succeeds, because any failure throws
            ' to the Catch.
            _Transaccion.Commit()

            Return ""
        Catch ex As Exception
            ' Rollback discards the averaged times and every settlement already done in this
            ' batch.
            _Transaccion.RollBack()
            Return ex.Message
        End Try

    End Function

#End Region

End Class
