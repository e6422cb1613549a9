' Moves express orders through their billing states and logs electronic invoice results, all on
' the connection of the inherited _Transaccion. Express_Pasa_Orden_Estado_Facturada reads an order
' header and picks a path by its status and delivery type. It either marks the header and its
' suborders as invoiced, or stamps the invoice data and then calls
' Express_Pasa_Orden_Estado_Liquidado and Express_Pasa_Orden_Historia_Cola. BitacoraFE_Insert
' copies the rows of the first table in _Data into Factura_Electronica, inside a transaction it
' opens and closes itself. Every method reports failure by returning False with the reason in
' _MsgError, and a caller of a failed helper rethrows that same text.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES
Imports System.Math


Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True both when the order was updated and when nothing applied: a missing row, a
    ''' status other than D or F, or a delivery type other than EX or PU all reach Return True with
    ''' no writes. It returns False only when the query, an update or a helper fails. It neither
    ''' begins nor commits a transaction on _Transaccion, so its writes run under whatever
    ''' transaction state the caller set.
    ''' </summary>
    Public Function Express_Pasa_Orden_Estado_Facturada(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Int64, ByVal pUsuario As Integer) As Boolean
        Try
            Dim qOrden As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion())
            ' One TUpdate is reused for every write below, so each block first calls Clear() to
            ' drop the previous table, values and filters.
            Dim UpdateSql As New TUpdate(_Transaccion.Conexion())
            ' Estatus_Id and Orden_Tipo_Entrega choose the branch, and Ubicacion_Id and Estatus_Id
            ' are also passed on to Express_Pasa_Orden_Estado_Liquidado in the PU branch.
            qOrden.Selected(New TField("Ubicacion_Id"))
            qOrden.Selected(New TField("Estatus_Id"))
            qOrden.Selected(New TField("Orden_Tipo_Entrega"))
            qOrden.From(New TFrom("Exp_Orden_Encabezado_Par", True))
            ' The three filters form the order key, and only the first returned row is examined.
            qOrden.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            qOrden.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            qOrden.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            If qOrden.Open() Then
                If qOrden.RowCount > 0 Then
                    ' Status F is accepted as well as D, so calling this again on an EX order that
                    ' is already invoiced rewrites its invoice date, user and courier.
                    If qOrden.Data.Rows(0)("Estatus_Id") = "D" Or qOrden.Data.Rows(0)("Estatus_Id") = "F" Then
                        ' For EX delivery the header becomes F, the invoice date comes from
                        ' _Cols.Fecha rather than the server clock, and Repartidor_Id is reset to
                        ' 0.
                        If qOrden.Data.Rows(0)("Orden_Tipo_Entrega") = "EX" Then
                            UpdateSql.Clear()
                            UpdateSql.Table = "Exp_Orden_Encabezado_Par"
                            UpdateSql.SetValue("Estatus_Id", New TValue(("F")))
                            UpdateSql.SetValue("Orden_Fec_Factura", New TValue(_Cols.Fecha))
                            UpdateSql.SetValue("Orden_Usuario_Factura", New TValue(pUsuario))
                            UpdateSql.SetValue("Repartidor_Id", New TValue(0))
                            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            UpdateSql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                            UpdateSql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
                            If Not UpdateSql.Execute() Then
                                Throw New Exception(UpdateSql.MSG_Error)
                            End If

                            ' Suborders share the order key, so all of them for this order are set
                            ' to F in one statement, matching the header.
                            UpdateSql.Clear()
                            UpdateSql.Table = "Exp_Suborden_Encabezado_Par"
                            UpdateSql.SetValue("Estatus_Id", New TValue(("F")))
                            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            UpdateSql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                            UpdateSql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
                            If Not UpdateSql.Execute() Then
                                Throw New Exception(UpdateSql.MSG_Error)
                            End If
                        ElseIf qOrden.Data.Rows(0)("Orden_Tipo_Entrega") = "PU" Then
                            UpdateSql.Clear()
                            UpdateSql.Table = "Exp_Orden_Encabezado_Par"
                            UpdateSql.SetValue("Orden_Fec_Factura", New TValue(_Cols.Fecha))
                            UpdateSql.SetValue("Orden_Usuario_Factura", New TValue(pUsuario))
                            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                            UpdateSql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                            UpdateSql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
                            If Not UpdateSql.Execute() Then
                                Throw New Exception(UpdateSql.MSG_Error)
                            End If

                            ' The status passed on is the one read before the update above, which
                            ' is D or F because of the guard, so the liquidation step also marks
                            ' the order terminated. Example: an order read as D reaches
                            ' Express_Pasa_Orden_Estado_Liquidado with pEstado "D", which is not
                            ' "T", so Estatus_Id, Orden_Fec_Terminada and Orden_Usuario_Terminada
                            ' are all set.
                            If Not Express_Pasa_Orden_Estado_Liquidado(pEmp_Id, pCC_Id, pOrden_Id, qOrden.Data.Rows(0)("Ubicacion_Id"), qOrden.Data.Rows(0)("Estatus_Id"), pUsuario) Then
                                ' The helper has already stored its reason in _MsgError;
                                ' rethrowing it sends control to the Catch, which writes the same
                                ' text back for the caller.
                                Throw New Exception(_MsgError)
                            End If

                            ' Reached only after liquidation succeeded, because a failed
                            ' liquidation throws first.
                            If Not Express_Pasa_Orden_Historia_Cola(pEmp_Id, pCC_Id, pOrden_Id, pUsuario) Then
                                Throw New Exception(_MsgError)
                            End If
                        End If
                    End If
                End If
            Else
                ' A failed open is an error, unlike an empty result, which returns True.
                Throw New Exception(qOrden.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the rows as one batch: either every insert commits or, at the first failing row, the
    ''' whole batch is rolled back. An empty table still opens and commits a transaction with no
    ''' inserts and returns True. A row that lacks one of the columns read below makes the lookup
    ''' throw, which also rolls the batch back.
    ''' </summary>
    Public Function BitacoraFE_Insert() As Boolean
        ' Created before Try on the same connection the transaction is begun on, and reused for
        ' each row through Clear().
        Dim qInsert As New TInsert(_Transaccion.Conexion())
        Try
            _Transaccion.BeginTransaction()
            For Each rwit As DataRow In _Data.Tables(0).Rows
                With qInsert
                    .Clear()
                    .Table = "Factura_Electronica"
                    ' Each value goes straight from the row into a TValue, with no conversion or
                    ' checks here.
                    .Into("Emp_id", New TValue(rwit("Emp_Id")))
                    .Into("Suc_Id", New TValue(rwit("Suc_Id")))
                    .Into("Caja_Id", New TValue(rwit("Caja_Id")))
                    .Into("TipoDoc_Id", New TValue(rwit("TipoDoc_Id")))
                    .Into("SubDoc_Id", New TValue(rwit("SubDoc_Id")))
                    .Into("Factura_Id", New TValue(rwit("Factura_Id")))

                    .Into("Factura_Identificador_FE", New TValue(rwit("Factura_Identificador_FE")))
                    .Into("Factura_Peticion_Infile", New TValue(rwit("Factura_Peticion_Infile")))
                    .Into("Factura_Respuesta_Infile", New TValue(rwit("Factura_Respuesta_Infile")))
                    .Into("Factura_XML_Respuesta", New TValue(rwit("Factura_XML_Respuesta")))
                    .Into("Factura_Fecha", New TValue(rwit("Factura_Fecha")))
                    .Into("Factura_Error", New TValue(rwit("Factura_Error")))
                    .Into("Factura_FE_Exitosa", New TValue(rwit("Factura_FE_Exitosa")))
                End With
                ' A failed insert is logged through Save_Msg and throws, so the batch is rolled
                ' back and the method returns False.
                If Not qInsert.Execute() Then
                    Save_Msg(Me, qInsert.MSG_Error, "BitacoraFE_Insert")
                    Throw New Exception(qInsert.MSG_Error)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The rollback covers every row inserted in this call, because BeginTransaction ran
            ' before the loop.
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks an order liquidated, and terminated too unless it already is. It then marks its
    ''' suborders terminated and stamps the location's last-order time. The three updates run in
    ''' this order, and the first failure stops the chain and returns False with the reason in
    ''' _MsgError.
    ''' </summary>
    Private Function Express_Pasa_Orden_Estado_Liquidado(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Int64, ByVal pUbicacion_Id As String, ByVal pEstado As String, ByVal pUsuario As Integer) As Boolean
        Try
            Dim UpdateSql As New TUpdate(_Transaccion.Conexion())
            UpdateSql.Table = "Exp_Orden_Encabezado_Par"
            ' The status is trimmed and upper-cased, so " t " counts as terminated and keeps its
            ' existing termination date and user, while any other value, such as "D", gets all
            ' three termination columns set.
            If pEstado.Trim().ToUpper() <> "T" Then
                UpdateSql.SetValue("Estatus_Id", New TValue("T"))
                UpdateSql.SetValue("Orden_Fec_Terminada", New TField("getdate()"))
                UpdateSql.SetValue("Orden_Usuario_Terminada", New TValue(pUsuario))
            End If
            ' The liquidation columns are set whatever the previous status, so a repeated call
            ' overwrites the liquidating user and date.
            UpdateSql.SetValue("Orden_Liquidada", New TValue(1))
            UpdateSql.SetValue("Orden_Usuario_Liquida", New TValue(pUsuario))
            UpdateSql.SetValue("Orden_Fec_Liquidada", New TGetDate())

            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            UpdateSql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            UpdateSql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            If Not UpdateSql.Execute() Then
                Throw New Exception(UpdateSql.MSG_Error)
            End If

            UpdateSql.Clear()
            UpdateSql.Table = "Exp_Suborden_Encabezado_Par"
            ' Suborders are set to T unconditionally, even when the header was already T.
            UpdateSql.SetValue("Estatus_Id", New TValue("T"))
            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            UpdateSql.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            UpdateSql.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            If Not UpdateSql.Execute() Then
                Throw New Exception(UpdateSql.MSG_Error)
            End If

            UpdateSql.Clear()
            ' The location is keyed by Emp_Id and Ubicacion_Id only, so CC_Id does not narrow this
            ' update.
            UpdateSql.Table = "Exp_Ubicacion"
            UpdateSql.SetValue("Ubicacion_Ultima_Orden", New TField("getdate()"))
            UpdateSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            UpdateSql.Where(New TField("Ubicacion_Id"), OperadoresFiltros.Igual, New TValue(pUbicacion_Id))
            If Not UpdateSql.Execute() Then
                Throw New Exception(UpdateSql.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies an order into history by calling fifteen helpers in a fixed order, from the header
    ''' and payments through to laboratory discounts. The first helper that returns False stops the
    ''' chain, later helpers are not called, and that helper's _MsgError text is returned through
    ''' the Catch. No transaction is begun here.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Int64) As Boolean
        Try
            If Not Express_Pasa_Orden_Historia_Encabezado(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Pago(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Servicio(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_SubOrdenEncabezado(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_SubOrdenDetalle(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_SubOrdenDetalleImpuesto(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Descuento(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Promociones(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Cupon(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Aseguradora(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Aseguradora_FP(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Observacion(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Convenio(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Convenio_FP(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If
            If Not Express_Pasa_Orden_Historia_Detalle_Laboratorio_Descuento(pEmp_Id, pCC_Id, pOrden_Id) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
